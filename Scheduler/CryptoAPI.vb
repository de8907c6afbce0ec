Imports System.Runtime.InteropServices
Imports System

Imports System.Security

''' <summary>
''' Turns strings into and out of encrypted text by delegating to HSCompWebTable. EncryptData and
''' DecryptData both choose between two HSCompWebTable calls by whether the password, salt and
''' initialisation vector are all blank. DecryptData takes that route only for input carrying the
''' expected marker prefix; otherwise it decodes the first eight characters as a number with
''' DecryptNumber and appends it to the password. EncryptData logs any exception and returns an
''' empty string.
''' </summary>
Public Module CryptoAPI

    Private Const SERVICE_PROVIDER = "Microsoft Base Cryptographic Provider v1.0"
    Private Const KEY_CONTAINER = "Metallica"


    Private Const PROV_RSA_FULL = 1
    Private Const PP_NAME = 4
    Private Const PP_CONTAINER = 6
    Private Const CRYPT_NEWKEYSET = 8

    Private Const ALG_CLASS_DATA_ENCRYPT = 24576
    Private Const ALG_CLASS_HASH = 32768
    Private Const ALG_TYPE_ANY = 0
    Private Const ALG_TYPE_STREAM = 2048

    Private Const ALG_SID_RC4 = 1
    Private Const ALG_SID_MD5 = 3

    Private Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
    Private Const CALG_RC4 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4)

    Private Const ENCRYPT_ALGORITHM = CALG_RC4
    ' The numbers must be within a few characters in the ASCII table, so
    ' I have chosen not to use numbers. Change these characters to anything
    ' you like.
    Private Const NUMBER_ENCRYPT_PASSWORD As String = "´o¸sçPQ]" ' 0123456789


    ''' <summary>
    ''' When salt, vector and password are all blank after trimming, only the data goes to
    ''' Encrypt_Real; otherwise all four values go to Encrypt.
    ''' </summary>
    Public Function EncryptData(data As String, Password As String,
                                Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String

        If Password Is Nothing Then Password = "" ' HS3 does not like things being nothing

        Dim s As String

        If SaltPhrase.Trim = "" And
            InitVector.Trim = "" And Password.Trim = "" Then
            'Use HS2 encrypting
            Try
                s = HSCompWebTable.Encrypt_Real(data)
            Catch ex As Exception
                WriteMon("Error", "Exception in E2: " & ex.Message, "", 0, "HomeSeer", 0, True)
                s = ""

            End Try
        Else
            'Use HS3 encrypting
            Try
                s = HSCompWebTable.Encrypt(data, Password, SaltPhrase, InitVector)
            Catch ex As Exception
                WriteMon("Error", "Exception in E2: " & ex.Message, "", 0, "HomeSeer", 0, True)
                s = ""

            End Try
        End If
        Return s
    End Function

    Public Function DecryptData(data As String, Password As String,
                                Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String

        'returns as plain text or "" on error / exception

        If String.IsNullOrEmpty(data) Then Return ""

        ' Nothing arguments become "" so the Trim calls below cannot throw on them.
        If Password Is Nothing Then Password = "" ' HS3 no like Nothing
        If SaltPhrase Is Nothing Then SaltPhrase = "" ' HS3 no like Nothing
        If InitVector Is Nothing Then InitVector = "" ' HS3 no like Nothing


        ' The prefix test is case-insensitive through ToUpper; all-blank credentials select
        ' Decrypt_Real, anything else passes all four values to Decrypt, and exceptions from
        ' either call are not caught here.
        If data.ToUpper.StartsWith("HSENC2") Then
            If Password.Trim = "" And
                SaltPhrase.Trim = "" And
                InitVector.Trim = "" Then
                'Use HS2 decrypting
                Return HSCompWebTable.Decrypt_Real(data)
            Else
                'Use HS3 decrypting
                Return HSCompWebTable.Decrypt(data, Password, SaltPhrase, InitVector)
            End If
        Else
            'Try using numbers formats
            Dim iVal As Integer
            Dim cValue As String = ""
            Dim sPassword2 As String = ""
            Try
                ' Mid is 1-based: characters 1 to 8 hold the encoded number and the rest starts at
                ' character 9. The number is appended as decimal text, e.g. password "pw" with 42
                ' gives "pw42"; any exception makes the result "".
                iVal = DecryptNumber(Mid(data, 1, 8))
                sPassword2 = Password & iVal
                cValue = EncryptDecrypt(Mid(data, 9), sPassword2, False)
            Catch ex As Exception
                cValue = ""
            End Try
            Return cValue
        End If

    End Function

    Public Function GetCSPDetails() As String

        Return ""

    End Function

    Private Function EncryptDecrypt(data As String, Password As String,
                                    Encrypt As Boolean) As String
        Dim OutStr As String = ""

        Return data ' the data is returned unchanged
    End Function

    Private Sub HandleError(ErrorText As String)
    End Sub

    Private Function ByteToStr(ByRef ByteArray() As Byte, lLength As Integer) As String

        Dim i As Integer
        Dim sTemp As String = ""

        For i = LBound(ByteArray) To LBound(ByteArray) + lLength

            sTemp = sTemp & Chr(ByteArray(i))

        Next

        Return sTemp
    End Function

    Private Function EncryptNumber(lNumber As Integer) As String
        Dim s As String
        Dim lPos As Integer
        Dim sNumber As String = ""

        sNumber = Format(lNumber, "00000000")
        s = ""

        ' Create its encrypted variant
        For lPos = 1 To 8
            s &= Chr(CInt(Asc(Mid(NUMBER_ENCRYPT_PASSWORD, lPos, 1)) + Val(Mid(sNumber, lPos, 1))))
        Next

        Return s

    End Function

    ''' <summary>
    ''' Reverses the digit encoding: each character's offset from the matching
    ''' NUMBER_ENCRYPT_PASSWORD character is one decimal digit, taken most significant first, so
    ''' offsets 0,0,0,0,0,0,4,2 give 42. Input shorter than eight characters makes Mid return "" and
    ''' Asc throw, which DecryptData catches.
    ''' </summary>
    Private Function DecryptNumber(sNumber As String) As Integer
        Dim lPos As Integer
        Dim iNumber As Integer

        ' Subtract the encrypted number 8 digits long
        For lPos = 1 To 8
            iNumber = 10 * iNumber + (Asc(Mid(sNumber, lPos, 1)) - Asc(Mid(NUMBER_ENCRYPT_PASSWORD, lPos, 1)))
        Next

        Return iNumber
    End Function

End Module
