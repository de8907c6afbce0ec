Imports HomeSeerAPI

Namespace Classes
    ''' <summary>
    ''' A device of the configuration database: its value, status pairs and graphic pairs.
    ''' </summary>
    Public Class DeviceClass
        Public Name As String = ""
        Public Version As Double
        Public HSdevValue As Double
        Public HSdevString As String = ""
        Public InvalidValue As Boolean
        Public MISC As Enums.dvMISC
        Public HSScaleText As String = ""
        Public HSAdditionalDisplayData As String()
        Public HSInterface As String
        Public VSPairs As New VSPairList
        Public VGPairs As New VGPairList

        Public Function dvMISC_Check(flag As Enums.dvMISC) As Boolean
            Return (MISC And flag) <> 0
        End Function
    End Class

    ''' <summary>
    ''' A device's value-status pairs.
    ''' </summary>
    Public Class VSPairList
        Inherits List(Of VSVGPairs.VSPair)

        Public ReadOnly Property CountStatus As Integer
            Get
                Return Count
            End Get
        End Property

        Public Function GetStatusPairs() As VSVGPairs.VSPair()
            Return ToArray()
        End Function

        Private Function PairFor(value As Double) As VSVGPairs.VSPair
            Return Find(Function(p) If(p.PairType = VSVGPairs.VSVGPairType.Range, value >= p.RangeStart AndAlso value <= p.RangeEnd, value = p.Value))
        End Function

        ''' <summary>
        ''' The status text of a value: its pair's status, or a range's label; "" without a pair.
        ''' </summary>
        Public Function GetString(value As Double, scaleText As String, additionalData As String()) As String
            Dim p As VSVGPairs.VSPair = PairFor(value)
            If p Is Nothing Then Return ""
            Return Util.Devices.Converters.ToStatusGraphic(p).GetLabelForValue(value, additionalData)
        End Function

        Public Function GetControlUse(value As Double) As ePairControlUse
            Dim p As VSVGPairs.VSPair = PairFor(value)
            Return If(p Is Nothing, ePairControlUse.Not_Specified, p.ControlUse)
        End Function
    End Class

    ''' <summary>
    ''' A device's value-graphic pairs.
    ''' </summary>
    Public Class VGPairList
        Inherits List(Of VSVGPairs.VGPair)

        ''' <summary>
        ''' The image of a value, or "".
        ''' </summary>
        Public Function GetGraphic(value As Double) As String
            Dim p As VSVGPairs.VGPair = Find(Function(g) If(g.PairType = VSVGPairs.VSVGPairType.Range, value >= g.RangeStart AndAlso value <= g.RangeEnd, value = g.Set_Value))
            Return If(p Is Nothing, "", p.Graphic)
        End Function
    End Class
End Namespace
