''' <summary>
''' Holds the objects the whole server process shares. The error handler and the parameter manager
''' are created as soon as the module is first used. Initialise creates the rest, which is why the
''' installer runs it before it reads the INI processor or the log. GetConfig reads one appSettings
''' value.
''' </summary>
Module Mod_Global
    Friend gchlHandler As New CentralHandlerLibrary.Handler("LANTAVIA.NET SERVER", True, 15000, True, "Log.dat", System.Windows.Forms.Application.ProductVersion)
    Friend ServerInfo As ServerInfoType
    Friend _Log As LogSystem.Processor
    Friend _IniFileProcessor As IniFile.Processor
    Friend ucsServer As UserControlServer
    Friend gEncryption As CommonLibrary.Encryption
    Friend glscLicenseSecurity As License_Security.License_Validation
    Friend gprmParam As New ManageParameters.clsManageParameters
    Public Function Initialise() As Boolean
        ServerInfo = New ServerInfoType
        _Log = New LogSystem.Processor("Log.dat")
        _IniFileProcessor = New IniFile.Processor(gchlHandler)
        ucsServer = New UserControlServer
        gEncryption = New CommonLibrary.Encryption("CommonLibrary.Encryption")
        glscLicenseSecurity = New License_Security.License_Validation("YOUR_LICENSE_VALIDATION_KEY")
        ' Replaces the parameter manager made when the module was first used, so after each call
        ' to Initialise every shared object except gchlHandler is newly created.
        gprmParam = New ManageParameters.clsManageParameters
        Return True
    End Function
    Public Function GetConfig(ByVal sName As String) As String
        ' A missing key, or any failure while reading the settings, returns the empty string, and
        ' a failure is also reported to gchlHandler.
        GetConfig = ""

        Try
            If System.Configuration.ConfigurationManager.AppSettings.Get(sName) Is Nothing = False Then
                GetConfig = System.Configuration.ConfigurationManager.AppSettings.Get(sName).ToString
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Friend Enum EnumDatabaseType
        MS_Sql_Server = 2
    End Enum
    ''' <summary>
    ''' The kinds of entry the user control server writes to the system log, stored as the log's types.
    ''' </summary>
    Friend Enum LogType
        [Event] = LogSystem.Mod_Global.eLogType.InformationLog
        Message = LogSystem.Mod_Global.eLogType.WarningLog
        [Error] = LogSystem.Mod_Global.eLogType.ErrorLog
    End Enum

End Module
