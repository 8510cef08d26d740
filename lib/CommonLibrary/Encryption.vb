Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Reversible encryption of a string in place (passwords, the ini file), and the one-way hash
''' of passwords. AES with a key and IV derived from the fixed secret below and the name given
''' to the constructor, so the same text always encrypts to the same Base64 text (callers compare
''' encrypted user names in SQL).
''' </summary>
Public Class Encryption
    Private Const SECRET As String = "LANTAVIA-CommonLibrary-7c1e5a2f"
    ' The separator between the lower-cased user name and the password in the hashed text.
    Private Const USER_SEPARATOR As String = "ý"

    Private ReadOnly _bytKey() As Byte
    Private ReadOnly _bytIV() As Byte
    Private _sErrorMessage As String = ""

    Public Sub New(ByVal sKeyName As String)
        Using drvBytes As New Rfc2898DeriveBytes(SECRET & sKeyName, Encoding.UTF8.GetBytes("CommonLibrary.Salt"), 1000)
            _bytKey = drvBytes.GetBytes(32)
            _bytIV = drvBytes.GetBytes(16)
        End Using
    End Sub

    ''' <summary>Replaces sText with its encrypted Base64 form. False (sText unchanged) on failure.</summary>
    Public Function Encrypt(ByRef sText As String) As Boolean
        Try
            sText = Convert.ToBase64String(Transform(Encoding.UTF8.GetBytes(If(sText, "")), True))
            Return True
        Catch ex As Exception
            _sErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces sText with the text it was encrypted from. False (sText unchanged) when sText is
    ''' not text that Encrypt made.
    ''' </summary>
    Public Function Decrypt(ByRef sText As String) As Boolean
        Try
            sText = Encoding.UTF8.GetString(Transform(Convert.FromBase64String(If(sText, "")), False))
            Return True
        Catch ex As Exception
            _sErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>bytInput through the cipher's encryptor (bEncrypt) or its decryptor.</summary>
    Private Function Transform(ByVal bytInput() As Byte, ByVal bEncrypt As Boolean) As Byte()
        Using aesCipher As Aes = Aes.Create()
            Using ctfTransform As ICryptoTransform = If(bEncrypt, aesCipher.CreateEncryptor(_bytKey, _bytIV), aesCipher.CreateDecryptor(_bytKey, _bytIV))
                Return ctfTransform.TransformFinalBlock(bytInput, 0, bytInput.Length)
            End Using
        End Using
    End Function

    ''' <summary>Replaces sText with its SHA-256 hash as lower-case hex.</summary>
    Public Function HashText(ByRef sText As String) As Boolean
        Try
            Using shaHash As SHA256 = SHA256.Create()
                Dim sbHex As New StringBuilder
                For Each bytValue As Byte In shaHash.ComputeHash(Encoding.UTF8.GetBytes(If(sText, "")))
                    sbHex.Append(bytValue.ToString("x2"))
                Next
                sText = sbHex.ToString
            End Using
            Return True
        Catch ex As Exception
            _sErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Why the last Encrypt, Decrypt or HashText that returned False failed.</summary>
    Public Function GetErrorMessage() As String
        Return _sErrorMessage
    End Function

    ''' <summary>
    ''' True when sHash is the hash of the lower-cased user name, the separator and sPassword, the
    ''' form in which passwords are stored.
    ''' </summary>
    Public Function VerifyPassword(ByVal sPassword As String, ByVal sUsername As String, ByVal sHash As String) As Boolean
        Dim sText As String = If(sUsername, "").ToLower & USER_SEPARATOR & sPassword
        If HashText(sText) = False Then Return False
        Return String.Equals(sText, If(sHash, "").Trim, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
