' STAND-IN for ConfigureWebHostDefaults (ASP.NET Core 3.0 and later), which no package that loads
' on .NET Framework 4.8 holds: the served ASP.NET Core for net48 is 2.3, whose web host is not yet
' part of the generic Host. It hands on to ASP.NET Core 2.3's own web host: the caller configures a
' WebHost.CreateDefaultBuilder(), which runs as a hosted service of the generic host, so the
' host's Start and StopAsync start and stop the web host too. Compiled into TalleRel.
Imports System.Threading
Imports Microsoft.AspNetCore
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.Extensions.DependencyInjection

Namespace Global.Microsoft.Extensions.Hosting

    Public Module GenericHostBuilderExtensions

        ''' <summary>
        ''' Adds a web host, configured by configure, to the generic host that builder builds.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ConfigureWebHostDefaults(ByVal builder As IHostBuilder, ByVal configure As Action(Of IWebHostBuilder)) As IHostBuilder
            Return builder.ConfigureServices(Sub(context As HostBuilderContext, services As IServiceCollection)
                                                 services.AddSingleton(Of IHostedService)(New WebHostService(configure))
                                             End Sub)
        End Function

    End Module

    ''' <summary>
    ''' Builds the configured web host when the generic host starts, and stops it with the host.
    ''' </summary>
    Friend Class WebHostService
        Implements IHostedService

        Private ReadOnly _actConfigure As Action(Of IWebHostBuilder)
        Private _whWebHost As IWebHost

        Public Sub New(ByVal actConfigure As Action(Of IWebHostBuilder))
            _actConfigure = actConfigure
        End Sub

        Public Function StartAsync(ByVal cancellationToken As CancellationToken) As Task Implements IHostedService.StartAsync
            Dim webBuilder As IWebHostBuilder = WebHost.CreateDefaultBuilder()
            _actConfigure(webBuilder)
            _whWebHost = webBuilder.Build()
            Return _whWebHost.StartAsync(cancellationToken)
        End Function

        Public Async Function StopAsync(ByVal cancellationToken As CancellationToken) As Task Implements IHostedService.StopAsync
            If _whWebHost Is Nothing Then Return
            Await _whWebHost.StopAsync(cancellationToken)
            _whWebHost.Dispose()
            _whWebHost = Nothing
        End Function

    End Class

End Namespace
