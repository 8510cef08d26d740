Imports System.Configuration.Install
Imports System.ComponentModel
Imports IniFile

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        ' An installer tool creates this class without running Main, so the globals it reads are set here.
        If _IniFileProcessor Is Nothing Then Initialise()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'Required by the Component Designer
    'Do not modify the following code. You may modify it using the Component Designer. 
    'Do not modify it using the code editor.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        Me.ServiceInstaller1.DisplayName = GetServiceName()
        Me.ServiceInstaller1.ServiceName = GetServiceName()
        Me.ServiceInstaller1.ServicesDependedOn = clsDependency.GetDependency()
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    Private Function GetServiceName() As String
        Dim Result As String = ""

        Try
            Dim objServer As New cls_ServerInfo

            With objServer
                If _IniFileProcessor.LoadIniFile(objServer, False, False) = True Then
                    ' Trimmed so spaces around the INI value do not become part of the service
                    ' name.
                    .ServerName = .ServerName.Trim
                    Result = .ServerName
                Else
                    Throw New InvalidOperationException("The service name could not be read from the INI file.")
                End If
            End With

        Catch ex As Exception
            _Log.WriteSystemLog(LogSystem.Mod_Global.eLogType.Critical,
                                System.Reflection.MethodBase.GetCurrentMethod().Name, ex.ToString, "")
            Throw
        End Try

        GetServiceName = Result
    End Function
End Class
