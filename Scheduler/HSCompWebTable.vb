Imports System.Security.Cryptography

''' <summary>
''' Encrypts stored data with AES: "HSENC2" and then the Base64 of the encrypted UTF-8 text. The key
''' comes from the password and salt, the init vector from its phrase; the forms without a password
''' use the program's own password.
''' </summary>
Public Class HSCompWebTable
    Private Const PREFIX As String = "HSENC2"
    Private Const OWN_PASSWORD As String = "Scheduler stored data"

    Public Shared Function Encrypt_Real(data As String) As String
        Return Encrypt(data, OWN_PASSWORD, "", "")
    End Function

    Public Shared Function Decrypt_Real(data As String) As String
        Return Decrypt(data, OWN_PASSWORD, "", "")
    End Function

    Public Shared Function Encrypt(data As String, password As String, saltPhrase As String, initVector As String) As String
        Dim plain() As Byte = Text.Encoding.UTF8.GetBytes(data)
        Using cipher As Aes = MakeAes(password, saltPhrase, initVector), encryptor As ICryptoTransform = cipher.CreateEncryptor()
            Return PREFIX & Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length))
        End Using
    End Function

    ''' <summary>
    ''' The plain text, or "" where the data does not decrypt with these keys.
    ''' </summary>
    Public Shared Function Decrypt(data As String, password As String, saltPhrase As String, initVector As String) As String
        Try
            Dim encrypted() As Byte = Convert.FromBase64String(data.Substring(PREFIX.Length))
            Using cipher As Aes = MakeAes(password, saltPhrase, initVector), decryptor As ICryptoTransform = cipher.CreateDecryptor()
                Return Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(encrypted, 0, encrypted.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function MakeAes(password As String, saltPhrase As String, initVector As String) As Aes
        Dim cipher As Aes = Aes.Create()
        Using hash As MD5 = MD5.Create(), keys As New Rfc2898DeriveBytes(password, hash.ComputeHash(Text.Encoding.UTF8.GetBytes(saltPhrase)), 1000)
            cipher.Key = keys.GetBytes(32)
            cipher.IV = hash.ComputeHash(Text.Encoding.UTF8.GetBytes(initVector))
        End Using
        Return cipher
    End Function
End Class
