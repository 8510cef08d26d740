<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Client.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BrataTec.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DBStructure.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("TalleRel.Tests")>

''' <summary>
''' The client's start: reads Server.dat, opens the first database at its client address, sets up
''' the handler, multilingual processor, parameters, language and connection vars, logs a user in
''' through BrataTec.SecurityClass, then runs the menu (frmMenu, the handler's application object).
''' </summary>
Friend Module Mod_Start

    Friend gchlHandler As CentralHandlerLibrary.Handler
    Friend gtypConnection As LANTAVIA.Interfaces.IConnectionVars
    Friend gprmParam As ManageParameters.clsManageParameters
    Friend gcmlFunction As New CommonLibrary.CommonFunctions
    Friend gsecSecurity As BrataTec.SecurityClass

    Friend Sub Main()
        Try
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            If Not Initialise() Then Exit Sub
            If Not Login() Then Exit Sub

            Dim frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            Application.Run(frmMain)

            gchlHandler.DatabaseObject.CloseDatabase()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Everything before the login: True once the database is open and the security object set.
    ''' </summary>
    Friend Function Initialise() As Boolean
        gchlHandler = New CentralHandlerLibrary.Handler("LANTAVIA", False, 15000, True, "Log.dat", Application.ProductVersion)
        ' The handler logs errors only into a Log.dat that exists: opened as the log viewer opens it, a new one is made.
        LogSystem.clsGlobal.ConnectToLogFile("Log.dat")

        Dim typServerInfo As New IniFile.cls_ServerInfo
        If Not New IniFile.Processor(gchlHandler).LoadIniFile(typServerInfo, True, False) Then Return False
        ' The server's web host (document storage) and the code of the database opened below.
        DBStructure.Mod_GlobalVariables.sysInfo.ServerIP = typServerInfo.ServerIP
        DBStructure.Mod_GlobalVariables.sysInfo.ServerPortNo = typServerInfo.ServerPort
        DBStructure.Mod_GlobalVariables.sysInfo.DatabaseCode = typServerInfo.Databases(0).DatabaseCode

        Dim sconMain As New DBConnector.SQLServer
        With typServerInfo.Databases(0)
            If Not sconMain.OpenConnection(.ClientIPAddress, .PortNo, .DatabaseName, .UserName, .Password, "") Then
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, sconMain.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If
        End With

        gchlHandler.DatabaseObject = sconMain
        gchlHandler.MultiLingualObject = New Multilingual.Processor(Multilingual.Processor.DataSourceType.DataBase, gchlHandler)
        gprmParam = New ManageParameters.clsManageParameters With {
            .CentralHandler = gchlHandler
        }
        gtypConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(gchlHandler, gchlHandler.DatabaseObject, gchlHandler.MultiLingualObject, gprmParam)
        DBStructure.Mod_GlobalVariables.Initialise(New ClientSpecificInterface.Library(gtypConnection), gtypConnection)

        gsecSecurity = New BrataTec.SecurityClass(gchlHandler)
        gchlHandler.SecurityObject = gsecSecurity
        Return True
    End Function

    ''' <summary>
    ''' Asks for a username and password until SecurityClass.Login accepts them for an active
    ''' user; False when the user cancels.
    ''' </summary>
    Friend Function Login() As Boolean
        Using frmLogin As New frmLogin
            Do While frmLogin.ShowDialog() = DialogResult.OK
                If Not gsecSecurity.Login(frmLogin.txtUsername.Text, frmLogin.txtPassword.Text, False) Then
                    gchlHandler.Msg_Handler("The username or password is not correct.", MsgBoxStyle.Exclamation)
                ElseIf Not gsecSecurity.CheckUserIsActive(gsecSecurity.UserID) Then
                    gchlHandler.Msg_Handler("This user is not active.", MsgBoxStyle.Exclamation)
                Else
                    gchlHandler.UserName = frmLogin.txtUsername.Text
                    Return True
                End If
                frmLogin.txtPassword.Text = ""
                frmLogin.ActiveControl = frmLogin.txtPassword
            Loop
        End Using
        Return False
    End Function

End Module
