' Stand-in for the licence server: it always refuses, never LICENSED and no trial days left.
Public Class clsRegister
    Public Enum editions
        None
        Basic
    End Enum

    Public Shared ReadOnly Property GetRegistrationStatus(app As String, flag1 As Boolean, flag2 As Boolean, flag3 As Boolean, key As String) As HomeSeerAPI.Enums.REGISTRATION_MODES
        Get
            Return HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED
        End Get
    End Property

    Public Shared ReadOnly Property GetLicenseID(app As String) As Integer
        Get
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property DaysLeftOnTrial(app As String) As Integer
        Get
            Return 0
        End Get
    End Property

    Public Shared Function GetHSEdition() As editions
        Return editions.None
    End Function

    Public Shared Function GetHSEditionString() As String
        Return ""
    End Function
End Class
