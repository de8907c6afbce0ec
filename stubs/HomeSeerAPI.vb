' Stand-in for the outside library HomeSeerAPI, which may not be used here: only the members that
' this program calls.
Namespace HomeSeerAPI
    Public Class CAPI
        ''' <summary>A device's status as the web pages show it.</summary>
        Public Class CAPIStatus
            Public Value As Double
            Public Status As String
            Public StatusHTML As String
            Public ImageFile As String
            Public ClassName As String
        End Class
    End Class

    Public Class Enums
        ''' <summary>Flags of a device's MISC setting.</summary>
        <Flags> Public Enum dvMISC
            NO_STATUS = 1
            NO_STATUS_GRAPHIC = 2
        End Enum

        Public Enum REGISTRATION_MODES
            NOT_REGISTERED
            LICENSED
        End Enum
    End Class

    Public Enum ePairControlUse
        Not_Specified
        _On
        _Off
        _Dim
        _On_Alternate
    End Enum

    ''' <summary>A name and value of a posted form.</summary>
    Public Class Pair
    End Class

    Public Class VSVGPairs
        Public Enum VSVGPairType
            SingleValue
            Range
        End Enum

        ''' <summary>A value-status pair: the status text of one value, or of a range of values.</summary>
        Public Class VSPair
            Public PairType As VSVGPairType
            Public Value As Double
            Public Status As String = ""
            Public ControlUse As ePairControlUse
            Public RangeStart As Double
            Public RangeEnd As Double
            Public ValueOffset As Double
            Public RangeStatusDivisor As Double
            Public RangeStatusDecimals As Integer
            Public RangeStatusPrefix As String = ""
            Public RangeStatusSuffix As String = ""
        End Class

        ''' <summary>A value-graphic pair: the image of one value, or of a range of values.</summary>
        Public Class VGPair
            Public PairType As VSVGPairType
            Public Set_Value As Double
            Public RangeStart As Double
            Public RangeEnd As Double
            Public Graphic As String = ""
        End Class
    End Class
End Namespace
