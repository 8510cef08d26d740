Imports System.IO
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.Extensions.DependencyInjection
Imports LANTAVIA.Entities

''' <summary>
''' The web host's start-up (clsService.OnStart): MVC with this program's API controllers.
''' </summary>
Public Class Startup

    Public Sub ConfigureServices(ByVal services As IServiceCollection)
        services.AddMvc()
    End Sub

    Public Sub Configure(ByVal app As IApplicationBuilder)
        app.UseMvc()
    End Sub

End Class

''' <summary>
''' Files the clients keep on the server (POD images and PDFs, documentation, scan files):
''' SaveFile writes a posted file to its folder and name, replacing an older one; GetFile returns
''' the file at filePath with its name and folder, or 404 when there is none; DeleteFile removes it.
''' Document storage records (clsDocumentStorage) keep their file under the program's
''' DocumentStorage folder, one folder per database code and record ID; an empty database code
''' stands for the settings file's first database, as the clients' GetDocumentStorage sends none.
''' </summary>
<Route("api/[controller]")>
Public Class DocumentStorageController
    Inherits Controller

    <HttpPost("SaveFile")>
    Public Function SaveFile(<FromBody> ByVal request As PostFileRequest) As IActionResult
        Try
            If request Is Nothing OrElse request.Data Is Nothing OrElse request.Data.Filename = "" Then Return BadRequest()
            With request.Data
                Dim sFolder As String = LocalPath(.DirectoryFullPath)
                If sFolder <> "" Then Directory.CreateDirectory(sFolder)
                IO.File.WriteAllBytes(Path.Combine(sFolder, LocalPath(.Filename)), If(.FileContent, New Byte() {}))
            End With
            Return Ok()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return StatusCode(500, ex.Message)
        End Try
    End Function

    <HttpGet("GetFile")>
    Public Function GetFile(ByVal filePath As String) As IActionResult
        Try
            Dim sFilePath As String = LocalPath(filePath)
            If sFilePath = "" OrElse Not IO.File.Exists(sFilePath) Then Return NotFound()
            Return Ok(New cls_FileStructure With {
                .FileContent = IO.File.ReadAllBytes(sFilePath),
                .Filename = Path.GetFileName(sFilePath),
                .DirectoryFullPath = Path.GetDirectoryName(sFilePath)
            })
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return StatusCode(500, ex.Message)
        End Try
    End Function

    <HttpDelete("DeleteFile")>
    Public Function DeleteFile(ByVal filePath As String) As IActionResult
        Try
            Dim sFilePath As String = LocalPath(filePath)
            If sFilePath = "" OrElse Not IO.File.Exists(sFilePath) Then Return NotFound()
            IO.File.Delete(sFilePath)
            Return Ok()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return StatusCode(500, ex.Message)
        End Try
    End Function

    <HttpPost("SaveDocumentStorage/{databaseCode?}")>
    Public Function SaveDocumentStorage(ByVal databaseCode As String, <FromBody> ByVal request As DocumentStorageRequest) As IActionResult
        Try
            If request Is Nothing OrElse request.DocumentStorage Is Nothing OrElse request.DocumentStorage.Filename = "" Then Return BadRequest()
            Dim sFolder As String = DocumentStorageFolder(databaseCode, request.DocumentStorage.ID)
            If sFolder = "" Then Return BadRequest()
            ' A new version replaces the record's earlier file, whatever its name.
            If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
            Directory.CreateDirectory(sFolder)
            IO.File.WriteAllBytes(Path.Combine(sFolder, Path.GetFileName(LocalPath(request.DocumentStorage.Filename))), If(request.DocumentStorage._FileContent, New Byte() {}))
            Return Ok()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return StatusCode(500, ex.Message)
        End Try
    End Function

    <HttpGet("GetDocumentStorage")>
    Public Function GetDocumentStorage(ByVal id As Long, ByVal databaseCode As String) As IActionResult
        Try
            Dim sFolder As String = DocumentStorageFolder(databaseCode, id)
            If sFolder = "" OrElse Not Directory.Exists(sFolder) OrElse Directory.GetFiles(sFolder).Length = 0 Then Return NotFound()
            Return GetFile(Directory.GetFiles(sFolder)(0))
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return StatusCode(500, ex.Message)
        End Try
    End Function

    <HttpGet("RemoveDocumentStorage")>
    Public Function RemoveDocumentStorage(ByVal id As Long, ByVal databaseCode As String) As IActionResult
        Try
            Dim sFolder As String = DocumentStorageFolder(databaseCode, id)
            If sFolder = "" OrElse Not Directory.Exists(sFolder) Then Return NotFound()
            Directory.Delete(sFolder, True)
            Return Ok()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return StatusCode(500, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The folder of one record's file, or "" when the database code is not in the settings file.
    ''' </summary>
    Private Shared Function DocumentStorageFolder(ByVal sDatabaseCode As String, ByVal lID As Long) As String
        Dim typServerInfo As New IniFile.cls_ServerInfo
        If Not _IniFileProcessor.LoadIniFile(typServerInfo, True, False) OrElse typServerInfo.Databases.Count = 0 Then Return ""
        Dim typDatabase As IniFile.cls_Database = typServerInfo.Databases(0)
        If sDatabaseCode <> "" Then typDatabase = typServerInfo.Databases.FirstOrDefault(Function(typX) typX.DatabaseCode.ToUpper = sDatabaseCode.ToUpper)
        If typDatabase Is Nothing Then Return ""
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DocumentStorage", typDatabase.DatabaseCode, CStr(lID))
    End Function

    ''' <summary>
    ''' The clients write Windows paths; this machine's separator stands for their backslashes.
    ''' </summary>
    Private Shared Function LocalPath(ByVal sPath As String) As String
        If sPath Is Nothing Then Return ""
        Return sPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

End Class

''' <summary>
''' The body the clients post to SaveDocumentStorage: the record with its file content.
''' </summary>
Public Class DocumentStorageRequest
    Public Property DocumentStorage As cls_DocumentStorage
End Class
