' Stand-in for the outside library HomeSeer.PluginSdk, which may not be used here: only the members
' that this program calls.
Namespace HomeSeer.PluginSdk.Logging
    Public Enum ELogType
        Info
        Warning
        [Error]
    End Enum
End Namespace

Namespace HomeSeer.PluginSdk.Devices
    ''' <summary>The values of a range status and how its label shows them.</summary>
    Public Class ValueRange
        Public Min As Double
        Public Max As Double
        Public Offset As Double
        Public Divisor As Double
        Public DecimalPlaces As Integer
        Public Prefix As String = ""
        Public Suffix As String = ""
    End Class

    ''' <summary>The status of one value, or of a range of values.</summary>
    Public Class StatusGraphic
        Public Value As Double
        Public Label As String = ""
        Public IsRange As Boolean
        Public TargetRange As ValueRange

        Public Function Matches(value As Double) As Boolean
            Return If(IsRange, value >= TargetRange.Min AndAlso value <= TargetRange.Max, value = Me.Value)
        End Function

        ''' <summary>The label, or for a range: prefix, the value less the offset over the divisor to
        ''' its decimal places, and suffix.</summary>
        Public Function GetLabelForValue(value As Double, additionalData As String()) As String
            If Not IsRange Then Return Label
            value -= TargetRange.Offset
            If TargetRange.Divisor <> 0 Then value /= TargetRange.Divisor
            Return TargetRange.Prefix & value.ToString("F" & TargetRange.DecimalPlaces) & TargetRange.Suffix
        End Function

        Public Function TryGetLabelForValue(ByRef label As String, value As Double, additionalData As String()) As Boolean
            If Not Matches(value) Then Return False
            label = GetLabelForValue(value, additionalData)
            Return True
        End Function
    End Class

    Public Class StatusGraphicCollection
        Public ReadOnly Values As New List(Of StatusGraphic)

        ''' <summary>The status of a value, or Nothing.</summary>
        Default Public ReadOnly Property Item(featureValue As Double) As StatusGraphic
            Get
                Return Values.Find(Function(sg) sg.Matches(featureValue))
            End Get
        End Property

        Public Function ContainsValue(value As Double) As Boolean
            Return Item(value) IsNot Nothing
        End Function
    End Class

    ''' <summary>A device's feature: its value and the statuses of its values.</summary>
    Public Class HsFeature
        Public Value As Double
        Public AdditionalStatusData As List(Of String)
        Public ReadOnly StatusGraphics As New StatusGraphicCollection

        Public Function HasGraphicForValue(value As Double) As Boolean
            Return StatusGraphics.ContainsValue(value)
        End Function

        ''' <summary>The label of the current value, or "".</summary>
        Public ReadOnly Property DisplayedStatus As String
            Get
                Dim label As String = ""
                StatusGraphics(Value)?.TryGetLabelForValue(label, Value, AdditionalStatusData?.ToArray())
                Return label
            End Get
        End Property
    End Class
End Namespace
