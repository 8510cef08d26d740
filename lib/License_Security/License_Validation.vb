Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Keeps the licence keys of this machine's servers in the key file, License.dat, in the
''' program's folder (one SERVERNAME=LICENSEKEY line per server), and asks the licence server
''' whether a key holds. Nothing here decides that a key is valid: only the licence server's
''' answer does.
''' </summary>
Public Class License_Validation

    Private Const cKEYFile_Filename As String = "License.dat"

    Private _sValidationKey As String

    ''' <summary>
    ''' sValidationKey is the product's key that goes with every question to the licence server.
    ''' </summary>
    Public Sub New(ByVal sValidationKey As String)
        _sValidationKey = sValidationKey
    End Sub

    ''' <summary>
    ''' The code that identifies this installation (machine and server name) to the licence
    ''' issuer, who answers it with a licence key. The same machine and name always give the same
    ''' code.
    ''' </summary>
    Public Function GetActivationKey(ByVal sServerName As String) As String
        Dim sSource As String = Environment.MachineName.ToUpper & "|" & NormaliseServerName(sServerName)
        Dim bytHash() As Byte

        Using shaHash As SHA256 = SHA256.Create()
            bytHash = shaHash.ComputeHash(Encoding.UTF8.GetBytes(sSource))
        End Using

        Dim sbKey As New StringBuilder
        For iCount As Integer = 0 To 9
            If iCount > 0 And iCount Mod 2 = 0 Then sbKey.Append("-")
            sbKey.Append(bytHash(iCount).ToString("X2"))
        Next
        Return sbKey.ToString
    End Function

    ''' <summary>
    ''' The licence key stored for the server, or "" when none is stored.
    ''' </summary>
    Public Function GetLicenseKey(ByVal sServerName As String) As String
        Dim sLicenseKey As String = ""

        If ReadKeyFile().TryGetValue(NormaliseServerName(sServerName), sLicenseKey) Then
            Return sLicenseKey
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Stores sLicenseKey for the server, replacing its earlier key; an empty key removes it.
    ''' The key is stored as given, not checked.
    ''' </summary>
    Public Function UpdateLicenseKey(ByVal sLicenseKey As String, ByVal sServerName As String) As Boolean
        Dim dicKeys As Dictionary(Of String, String) = ReadKeyFile()
        Dim sServer As String = NormaliseServerName(sServerName)

        If sLicenseKey.Trim = "" Then
            dicKeys.Remove(sServer)
        Else
            dicKeys(sServer) = sLicenseKey.Trim
        End If

        Dim sbKeyFile As New StringBuilder
        For Each kvpKey As KeyValuePair(Of String, String) In dicKeys
            sbKeyFile.Append(kvpKey.Key & "=" & kvpKey.Value & vbCrLf)
        Next
        File.WriteAllText(GetKeyFilePathName(), sbKeyFile.ToString, New UTF8Encoding(False))
        Return True
    End Function

    ''' <summary>
    ''' Asks the licence server whether sLicenseKey holds for this server; a blank sLicenseKey
    ''' means the key stored in the key file. typLicenseInfo gets the key and the number of users
    ''' the server grants; sMessage gets the server's reason when it refuses. With no key at all
    ''' the licence is refused without asking.
    ''' </summary>
    Public Function ValidateLicense(ByVal sLicenseKey As String, ByVal sServerName As String, ByVal typLicenseInfo As LicenseInfoType,
                                    Optional ByRef sMessage As String = "") As Boolean
        Dim lNoOfUsers As Long = 0
        Dim bValid As Boolean = False

        If sLicenseKey Is Nothing OrElse sLicenseKey.Trim = "" Then sLicenseKey = GetLicenseKey(sServerName)
        typLicenseInfo.LicenseKey = sLicenseKey
        typLicenseInfo.NoOfUsers = 0

        If sLicenseKey = "" Then
            sMessage = "No licence key is stored for server " & sServerName & "."
            Return False
        End If

        bValid = LicenseServer.Server.ValidateLicense(_sValidationKey, GetActivationKey(sServerName), sLicenseKey.Trim, sServerName, lNoOfUsers, sMessage)
        If bValid Then typLicenseInfo.NoOfUsers = lNoOfUsers
        Return bValid
    End Function

    Private Function NormaliseServerName(ByVal sServerName As String) As String
        If sServerName Is Nothing Then Return ""
        Return sServerName.Trim.ToUpper
    End Function

    Private Function GetKeyFilePathName() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, cKEYFile_Filename)
    End Function

    Private Function ReadKeyFile() As Dictionary(Of String, String)
        Dim dicKeys As New Dictionary(Of String, String)
        Dim sFileName As String = GetKeyFilePathName()

        If File.Exists(sFileName) Then
            For Each sLine As String In File.ReadAllLines(sFileName, Encoding.UTF8)
                Dim iPos As Integer = InStr(sLine, "=")
                If iPos > 0 Then dicKeys(Left(sLine, iPos - 1).Trim) = Mid(sLine, iPos + 1).Trim
            Next
        End If
        Return dicKeys
    End Function

End Class
