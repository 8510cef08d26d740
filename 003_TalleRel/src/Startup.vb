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
''' the file at filePath with its name and folder, or 404 when there is none.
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

    ''' <summary>
    ''' The clients write Windows paths; this machine's separator stands for their backslashes.
    ''' </summary>
    Private Shared Function LocalPath(ByVal sPath As String) As String
        If sPath Is Nothing Then Return ""
        Return sPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

End Class
