Imports System.IO
Imports System.Net

Namespace FTP

    ''' <summary>
    ''' A small FTP client for the data transfer jobs: Hostname (a host name or address, with or
    ''' without "ftp://"), Port (0: the address's own, else 21), Username and Password are set
    ''' first, then each call opens its own
    ''' request. Remote paths are taken from the login folder and written with "/". A call returns
    ''' False when the server refuses it; GetFTPResponse then tells why (the server's last answer,
    ''' or the error).
    ''' </summary>
    Public Class FTPclient

        Public Property Hostname As String = ""
        Public Property Port As Integer
        Public Property Username As String = ""
        Public Property Password As String = ""

        Private _sLastResponse As String = ""

        ''' <summary>Writes a trace line to the attached debugger's output.</summary>
        Public Shared Sub DebugWriteline(ByVal sMessage As String)
            Debug.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & sMessage)
        End Sub

        ''' <summary>The server's answer to the last call, or the error that ended it.</summary>
        Public Function GetFTPResponse() As String
            Return If(_sLastResponse, "").Trim
        End Function

#Region " Files "
        ''' <summary>Sends the local file sLocalFile to sRemoteFile (replacing it).</summary>
        Public Function Upload(ByVal sLocalFile As String, ByVal sRemoteFile As String) As Boolean
            Try
                If Not File.Exists(sLocalFile) Then
                    _sLastResponse = "File not found: " & sLocalFile
                    Return False
                End If
                Dim ftpRequest As FtpWebRequest = CreateRequest(sRemoteFile, WebRequestMethods.Ftp.UploadFile)
                Using stmSource As FileStream = File.OpenRead(sLocalFile), stmTarget As Stream = ftpRequest.GetRequestStream()
                    stmSource.CopyTo(stmTarget)
                End Using
                Return GetResponse(ftpRequest)
            Catch ex As Exception
                Return Failed(ex)
            End Try
        End Function

        ''' <summary>
        ''' Fetches sRemoteFile into the local file sLocalFile; an existing local file is replaced
        ''' only when bPermitOverwrite is True.
        ''' </summary>
        Public Function Download(ByVal sRemoteFile As String, ByVal sLocalFile As String, ByVal bPermitOverwrite As Boolean) As Boolean
            Dim sTempFile As String = sLocalFile & ".download"
            Try
                If File.Exists(sLocalFile) AndAlso Not bPermitOverwrite Then
                    _sLastResponse = "File exists: " & sLocalFile
                    Return False
                End If
                Dim ftpRequest As FtpWebRequest = CreateRequest(sRemoteFile, WebRequestMethods.Ftp.DownloadFile)
                Using ftpResponse As FtpWebResponse = CType(ftpRequest.GetResponse(), FtpWebResponse)
                    Using stmSource As Stream = ftpResponse.GetResponseStream(), stmTarget As FileStream = File.Create(sTempFile)
                        stmSource.CopyTo(stmTarget)
                    End Using
                    _sLastResponse = ftpResponse.StatusDescription
                End Using
                ' Written aside first, so a broken transfer leaves no partial file under the name.
                If File.Exists(sLocalFile) Then File.Delete(sLocalFile)
                File.Move(sTempFile, sLocalFile)
                Return True
            Catch ex As Exception
                If File.Exists(sTempFile) Then File.Delete(sTempFile)
                Return Failed(ex)
            End Try
        End Function

        Public Function FtpDelete(ByVal sRemoteFile As String) As Boolean
            Return Run(sRemoteFile, WebRequestMethods.Ftp.DeleteFile)
        End Function

        ''' <summary>Renames or moves sSourceFile to sTargetFile (both from the login folder).</summary>
        Public Function FtpFileRename(ByVal sSourceFile As String, ByVal sTargetFile As String) As Boolean
            Return Rename(sSourceFile, sTargetFile)
        End Function
#End Region

#Region " Folders "
        ''' <summary>True when sPath is a folder the server lists.</summary>
        Public Function FtpDirectoryExists(ByVal sPath As String) As Boolean
            Return Run(FolderPath(sPath), WebRequestMethods.Ftp.ListDirectory)
        End Function

        Public Function FtpCreateDirectory(ByVal sPath As String) As Boolean
            Return Run(If(sPath, "").Replace("\", "/").TrimEnd("/"c), WebRequestMethods.Ftp.MakeDirectory)
        End Function

        Public Function FtpDeleteDirectory(ByVal sPath As String) As Boolean
            Return Run(If(sPath, "").Replace("\", "/").TrimEnd("/"c), WebRequestMethods.Ftp.RemoveDirectory)
        End Function

        Public Function FtpDirectoryRename(ByVal sSourcePath As String, ByVal sTargetPath As String) As Boolean
            Return Rename(If(sSourcePath, "").Replace("\", "/").TrimEnd("/"c), If(sTargetPath, "").Replace("\", "/").TrimEnd("/"c))
        End Function

        ''' <summary>
        ''' The names in folder sPath (without their folder). An error raises it, with the
        ''' server's answer kept for GetFTPResponse.
        ''' </summary>
        Public Function ListDirectory(ByVal sPath As String) As List(Of String)
            Dim lstNames As New List(Of String)
            Try
                Dim ftpRequest As FtpWebRequest = CreateRequest(FolderPath(sPath), WebRequestMethods.Ftp.ListDirectory)
                Using ftpResponse As FtpWebResponse = CType(ftpRequest.GetResponse(), FtpWebResponse)
                    Using srdNames As New StreamReader(ftpResponse.GetResponseStream())
                        Do
                            Dim sLine As String = srdNames.ReadLine()
                            If sLine Is Nothing Then Exit Do
                            sLine = sLine.Trim
                            If sLine <> "" Then lstNames.Add(sLine.Substring(sLine.LastIndexOf("/"c) + 1))
                        Loop
                    End Using
                    _sLastResponse = ftpResponse.StatusDescription
                End Using
            Catch ex As Exception
                Failed(ex)
                Throw
            End Try
            Return lstNames
        End Function
#End Region

#Region " Requests "
        Private Function CreateRequest(ByVal sRemotePath As String, ByVal sMethod As String) As FtpWebRequest
            Dim sHost As String = If(Hostname, "").Trim.TrimEnd("/"c)
            If Not sHost.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase) Then sHost = "ftp://" & sHost
            If Port > 0 Then sHost = New UriBuilder(sHost) With {.Port = Port}.Uri.GetLeftPart(UriPartial.Authority)
            Dim ftpRequest As FtpWebRequest = CType(WebRequest.Create(sHost & "/" & If(sRemotePath, "").Replace("\", "/").TrimStart("/"c)), FtpWebRequest)
            ftpRequest.Method = sMethod
            ftpRequest.Credentials = New NetworkCredential(Username, Password)
            ftpRequest.UseBinary = True
            ftpRequest.KeepAlive = False
            Return ftpRequest
        End Function

        ''' <summary>A folder's path as a list request needs it (ending with "/").</summary>
        Private Shared Function FolderPath(ByVal sPath As String) As String
            Dim sFolder As String = If(sPath, "").Replace("\", "/")
            If Not sFolder.EndsWith("/") Then sFolder &= "/"
            Return sFolder
        End Function

        Private Function Run(ByVal sRemotePath As String, ByVal sMethod As String) As Boolean
            Try
                Return GetResponse(CreateRequest(sRemotePath, sMethod))
            Catch ex As Exception
                Return Failed(ex)
            End Try
        End Function

        ''' <summary>
        ''' The server renames within the source's folder, so a target that does not start at the
        ''' root is given relative to it.
        ''' </summary>
        Private Function Rename(ByVal sSource As String, ByVal sTarget As String) As Boolean
            Try
                Dim sSourcePath As String = If(sSource, "").Replace("\", "/").TrimStart("/"c)
                Dim sTargetPath As String = If(sTarget, "").Replace("\", "/")
                If Not sTargetPath.StartsWith("/") Then
                    Dim iDepth As Integer = sSourcePath.Split("/"c).Length - 1
                    sTargetPath = String.Concat(Enumerable.Repeat("../", iDepth)) & sTargetPath
                End If
                Dim ftpRequest As FtpWebRequest = CreateRequest(sSourcePath, WebRequestMethods.Ftp.Rename)
                ftpRequest.RenameTo = sTargetPath
                Return GetResponse(ftpRequest)
            Catch ex As Exception
                Return Failed(ex)
            End Try
        End Function

        Private Function GetResponse(ByVal ftpRequest As FtpWebRequest) As Boolean
            Using ftpResponse As FtpWebResponse = CType(ftpRequest.GetResponse(), FtpWebResponse)
                _sLastResponse = ftpResponse.StatusDescription
            End Using
            Return True
        End Function

        ''' <summary>Keeps the server's answer (or the error's message) and returns False.</summary>
        Private Function Failed(ByVal ex As Exception) As Boolean
            Dim webError As WebException = TryCast(ex, WebException)
            Dim ftpResponse As FtpWebResponse = If(webError IsNot Nothing, TryCast(webError.Response, FtpWebResponse), Nothing)
            _sLastResponse = If(ftpResponse IsNot Nothing AndAlso ftpResponse.StatusDescription IsNot Nothing, ftpResponse.StatusDescription, ex.Message)
            Return False
        End Function
#End Region

    End Class

End Namespace
