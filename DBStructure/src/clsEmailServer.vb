' Supplies mail settings (an SMTP server, a time limit and a send limit) from shared fields. These
' are loaded from SYS_PREFERENCES parameters, with application config settings used when a value
' is blank or zero. Each getter calls Initialise first, and it reloads only when forced, when
' nothing has loaded yet, or when the last load is over an hour old. Because the fields are
' Shared, one load serves every instance and caller in the process. Failures go to the
' connection's error handler instead of propagating.
Imports LANTAVIA.Interfaces

Public Class clsEmailServer
    Implements IDisposable

    ''' <summary>
    ''' Set with the timestamp only after all three reads succeed, so a load that throws part way
    ''' leaves both unchanged and a later call tries again.
    ''' </summary>
    Private Shared _bInitialised As Boolean
    Private Shared _dteLastInitialised As Date
    Private Shared _sSMTPServer As String
    Private Shared _iTimeLimit As Integer
    Private Shared _iSendLimit As Integer

    ''' <summary>
    '''     Class Constructor, Read EmailServer once from DB
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(typConnection As IConnectionVars)
        MyBase.New()
        Try
            ' Constructing an instance only triggers the shared load; the instance itself holds no
            ' settings.
            Initialise(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub Initialise(typConnection As IConnectionVars, Optional bOverride As Boolean = False)
        'since eventlog could trigger error which send an email, this could be looping 
        'since eventlog will read _sSMTPSERVER as it is null and thus re-read it from DB
        Try

            ' Reloads when forced, never loaded, or stamped over an hour ago: a load 59 minutes
            ' old is kept, one 61 minutes old is read again.
            If Not (bOverride = True _
                Or (_dteLastInitialised < Now.AddHours(-1)) _
                Or (_bInitialised = False)) Then Exit Sub

            _sSMTPServer = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", LANTAVIA.Enums.SearchParam_SortByTypes.Category, "SMTP_SERVER").TextField1
            ' GetConfig returns "" for a missing key, so a blank parameter and a missing
            ' SMTPSERVER setting leave the server empty.
            If _sSMTPServer = "" Then _sSMTPServer = GetConfig("SMTPSERVER", typConnection).Trim

            _iTimeLimit = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", LANTAVIA.Enums.SearchParam_SortByTypes.Category, "EMAIL_TIMELIMIT").NumField1
            ' Zero counts as unset; Val gives 0 for "" or "abc" and 30 for "30", so a bad config
            ' value also stays 0.
            If _iTimeLimit = 0 Then _iTimeLimit = Val(GetConfig("EMAIL_TIMELIMIT", typConnection).Trim)

            _iSendLimit = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", LANTAVIA.Enums.SearchParam_SortByTypes.Category, "EMAIL_SENDLIMIT").NumField1
            If _iSendLimit = 0 Then _iSendLimit = Val(GetConfig("EMAIL_SENDLIMIT", typConnection).Trim)

            _bInitialised = True
            _dteLastInitialised = Now()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function GetConfig(sName As String, typConnection As IConnectionVars) As String
        GetConfig = "" ' Initializing function to empty string
        Try
            If Not IsNothing(System.Configuration.ConfigurationManager.AppSettings.Get(sName)) Then
                GetConfig = System.Configuration.ConfigurationManager.AppSettings.Get(sName).ToString()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSMTPServer(typConnection As IConnectionVars) As String
        Try
            Initialise(typConnection)
            ' An empty server is reported with message MailServer_1, but the empty value is still
            ' returned.
            If _sSMTPServer = "" Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("MailServer_1", New String() {})), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSMTPServer = _sSMTPServer
    End Function


    Public Shared Function GetEmailTimeLimit(typConnection As IConnectionVars) As Integer
        Try
            Initialise(typConnection)
            ' If an exception is caught, the function returns Integer's default 0, the same value
            ' as an unset limit.
            GetEmailTimeLimit = _iTimeLimit
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function

    Public Shared Function GetEmailSendLimit(typConnection As IConnectionVars) As Integer
        Try
            Initialise(typConnection)
            GetEmailSendLimit = _iSendLimit
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The instance holds no resources, so disposing only records that it happened.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
