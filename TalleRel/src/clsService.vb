Imports System.ServiceProcess
Imports IniFile
Imports Microsoft.Extensions.Hosting
Imports Microsoft.AspNetCore.Hosting


Public Class clsService
    Inherits ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer
    Private thrServer As Threading.Thread
    Private typServer As clsServer

    Private bInOnStop As Boolean = False
    Private _host As Microsoft.Extensions.Hosting.IHost

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        _Log.UpdateVersion(Application.ProductVersion)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    <MTAThread()>
    Shared Sub Main()

        Initialise()

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New clsService}
        ' For debugging purpose. Mono's Environment.UserInteractive is always False; there a service
        ' is started by mono-service, so a process started as this program itself is interactive.
        If Environment.UserInteractive OrElse (Type.GetType("Mono.Runtime") IsNot Nothing AndAlso
                IO.Path.GetFileName(Environment.GetCommandLineArgs()(0)) = IO.Path.GetFileName(GetType(clsService).Assembly.Location)) Then
            Dim clsService As New clsService
            clsService.OnStart(Nothing)
            Console.WriteLine("Service started. Press ENTER to stop...")
            Console.ReadLine()
            clsService.OnStop()
        Else
            System.ServiceProcess.ServiceBase.Run(ServicesToRun)
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container

        Me.ServiceName = "LANTAVIA Server"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            typServer = New clsServer
            AddHandler typServer.Server_Stop, AddressOf Server_Stop
            ' The engine runs on its own thread so OnStart can return while the server keeps
            ' working.
            thrServer = New Threading.Thread(AddressOf typServer.StartServer)
            thrServer.Start()

            ' load INI file
            Dim objServer As New cls_ServerInfo
            ' The web host listens on ServerIP and ServerPort of this INI data.
            _IniFileProcessor.LoadIniFile(objServer, False, False)

            ' NEW TECH - sadly, we have to make many changes for this.
            _host = Microsoft.Extensions.Hosting.Host.CreateDefaultBuilder().                ' must be done on Host, even though everything else on WebHost
                ConfigureWebHostDefaults(
                    Sub(webBuilder As Microsoft.AspNetCore.Hosting.IWebHostBuilder)
                        webBuilder.UseStartup(Of Startup)()
                        webBuilder.UseUrls(String.Format("http://{0}:{1}", objServer.ServerIP, objServer.ServerPort))
                    End Sub).                                                                       ' the finish
                Build()


            ' Start rather than Run, so OnStart returns instead of blocking until shutdown.
            _host.Start()
        Catch ex As Exception
            ' Failures are logged and rethrown, so the service does not count as started if the
            ' engine or host did not come up.
            _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.Critical,
                                System.Reflection.MethodBase.GetCurrentMethod().Name, ex.ToString, "")
            Throw
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        Try
            ' Set first so a Server_Stop raised during shutdown does not ask the service manager
            ' to stop this service again.
            bInOnStop = True
            typServer.StopServer()
            Try
                ' On .NET 8 Abort throws PlatformNotSupportedException; catching it lets the host
                ' shutdown below still run.
                thrServer.Abort()
            Catch exAbort As PlatformNotSupportedException
                ' thread abort is not supported on this runtime
            End Try

            ' Wait blocks until the host has stopped, so Dispose never runs on a host that is
            ' still running.
            _host.StopAsync().Wait()
            _host.Dispose()

        Catch ex As Exception
            _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.Critical,
                                System.Reflection.MethodBase.GetCurrentMethod().Name, ex.ToString, "")
        End Try
        ' Cleared even when the shutdown failed, so a later Server_Stop is acted on again.
        bInOnStop = False
    End Sub

    Private Sub Server_Stop(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Ignored while OnStop is already shutting the service down.
            If bInOnStop = True Then Exit Sub
            Dim objServer As New cls_ServerInfo
            Call _IniFileProcessor.LoadIniFile(objServer, False, False)
            With objServer
                If .ServerName = "" Then
                    Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception("Service name is empty.") _
                                            , MsgBoxStyle.Critical)
                    Return ' do not continue...
                End If
                ' Stops through the service manager by the INI ServerName, which the installer
                ' also uses as the service name.
                Using srvcSceController As New ServiceController(.ServerName)
                    srvcSceController.Stop()
                End Using
            End With

        Catch ex As Exception
            _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.Critical,
                                System.Reflection.MethodBase.GetCurrentMethod().Name, ex.ToString, "")
        End Try
    End Sub
End Class
