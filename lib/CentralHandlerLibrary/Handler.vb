Imports System.Configuration
Imports System.Data.Common
Imports System.IO
Imports System.Text

''' <summary>
''' The central handler of a program. It reports errors (to the log file and, in an interactive
''' program, in a message box), shows plain and multilingual messages, keeps the history of the
''' messages it reported, and holds the current user, language and the objects of the other
''' libraries (database, multilingual processor, security, application form, server).
''' </summary>
Public Class Handler
    Inherits IHandler

    Private ReadOnly _sApplicationName As String
    Private ReadOnly _bServerMode As Boolean
    Private ReadOnly _iTimeout As Integer
    Private ReadOnly _bLogErrors As Boolean
    Private ReadOnly _sLogFile As String
    Private ReadOnly _sVersion As String
    Private ReadOnly _stbMessageHistory As New StringBuilder
    Private ReadOnly _objLock As New Object

    ''' <summary>
    ''' bServerMode: the handler runs in a server or service, so it never opens a message box.
    ''' iTimeout: milliseconds a log write may take. bLogErrors: every reported error is also
    ''' written to the SystemLog table of sLogFile (an Access file beside the program).
    ''' </summary>
    Public Sub New(ByVal sApplicationName As String, ByVal bServerMode As Boolean, ByVal iTimeout As Integer,
                   ByVal bLogErrors As Boolean, ByVal sLogFile As String, ByVal sApplicationVersion As String)
        _sApplicationName = sApplicationName
        _bServerMode = bServerMode
        _iTimeout = iTimeout
        _bLogErrors = bLogErrors
        _sLogFile = sLogFile
        _sVersion = sApplicationVersion
    End Sub

#Region "Properties"

    Public Overrides Property Language As clsLanguage
    Public Overrides Property DatabaseObject As Object
    Public Overrides Property MultiLingualObject As Object
    Public Overrides Property SecurityObject As Object
    Public Overrides Property ApplicationObject As Object
    Public Overrides Property ServerInterface As Object
    Public Overrides Property UserID As Long
    Public Overrides Property UserName As String = ""
    Public Overrides Property SuppressMessages As Boolean

    Public Overrides ReadOnly Property _sApplicationVersion As String
        Get
            Return _sVersion
        End Get
    End Property

    ''' <summary>
    ''' A box is shown only by a program that is not a server and has not suppressed its messages.
    ''' </summary>
    Private ReadOnly Property CanShowMessages As Boolean
        Get
            Return Not SuppressMessages AndAlso Not _bServerMode
        End Get
    End Property

#End Region

#Region "Errors"

    ''' <summary>
    ''' exception is the Exception that occurred, or the text of the error.
    ''' </summary>
    Public Overrides Sub Err_Handler(ByVal sProcedure As String, ByVal exception As Object, Optional ByVal eMsgBoxStyle As MsgBoxStyle = MsgBoxStyle.Critical)
        Dim exError As Exception = TryCast(exception, Exception)
        If exError IsNot Nothing Then
            ReportError(sProcedure, exError.Message, exError.ToString, eMsgBoxStyle)
        Else
            Dim sMessage As String = If(exception Is Nothing, "Unknown error", exception.ToString)
            ReportError(sProcedure, sMessage, sMessage, eMsgBoxStyle)
        End If
    End Sub

    ''' <summary>
    ''' Writes the error to the log file only; no box is shown.
    ''' </summary>
    Public Overrides Sub LogError(ByVal sProcedure As String, ByVal sMessage As String)
        AddToHistory(sProcedure & ": " & sMessage)
        WriteLog(sProcedure, sMessage)
    End Sub

    Private Sub ReportError(ByVal sProcedure As String, ByVal sMessage As String, ByVal sDetail As String, ByVal eMsgBoxStyle As MsgBoxStyle)
        AddToHistory(sProcedure & ": " & sMessage)
        Trace.WriteLine(_sApplicationName & " - " & sProcedure & ": " & sDetail)
        If _bLogErrors Then WriteLog(sProcedure, sDetail)
        If CanShowMessages Then
            MsgBox(sMessage & vbCrLf & vbCrLf & "(" & sProcedure & ")", eMsgBoxStyle, _sApplicationName)
        End If
    End Sub

    ''' <summary>
    ''' Inserts one error row into [SystemLog] of the log file through the ADO.NET provider named
    ''' by appSettings "DBProviderAccess" (System.Data.OleDb when unset). A failure to log is
    ''' traced and otherwise ignored, so reporting an error never raises another.
    ''' </summary>
    Private Sub WriteLog(ByVal sSource As String, ByVal sDescription As String)
        Try
            Dim sPath As String = _sLogFile
            If Not Path.IsPathRooted(sPath) Then sPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sPath)
            If Not File.Exists(sPath) Then Exit Sub

            Dim sProvider As String = ConfigurationManager.AppSettings("DBProviderAccess")
            If String.IsNullOrEmpty(sProvider) Then sProvider = "System.Data.OleDb"
            Dim dpfFactory As DbProviderFactory = DbProviderFactories.GetFactory(sProvider)
            Dim bPositional As Boolean = sProvider.EndsWith(".OleDb", StringComparison.OrdinalIgnoreCase) OrElse
                                         sProvider.EndsWith(".Odbc", StringComparison.OrdinalIgnoreCase)

            SyncLock _objLock
                Using conLog As DbConnection = dpfFactory.CreateConnection()
                    Dim csbBuilder As New DbConnectionStringBuilder()
                    csbBuilder("Provider") = "Microsoft.ACE.OLEDB.12.0"
                    csbBuilder("Data Source") = sPath
                    conLog.ConnectionString = csbBuilder.ConnectionString
                    conLog.Open()
                    Using cmdInsert As DbCommand = conLog.CreateCommand()
                        Dim oValues() As Object = {_sApplicationName & "." & sSource, sDescription, UserName, Now}
                        Dim sMarkers(oValues.Length - 1) As String
                        For i As Integer = 0 To oValues.Length - 1
                            Dim prmValue As DbParameter = cmdInsert.CreateParameter()
                            prmValue.ParameterName = "@p" & i
                            prmValue.Value = If(oValues(i), DBNull.Value)
                            cmdInsert.Parameters.Add(prmValue)
                            sMarkers(i) = If(bPositional, "?", prmValue.ParameterName)
                        Next
                        cmdInsert.CommandText = "INSERT INTO [SystemLog] ([Source], [Description], [Username], [DateTime], [Archived], [LogType]) " &
                                                "VALUES (" & String.Join(", ", sMarkers) & ", 0, 0)"
                        If _iTimeout > 0 Then cmdInsert.CommandTimeout = Math.Max(1, _iTimeout \ 1000)
                        cmdInsert.ExecuteNonQuery()
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine(_sApplicationName & " - log write failed: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Messages"

    Public Overrides Function Msg_Handler(ByVal sMessage As String, ByVal eMsgBoxStyle As MsgBoxStyle) As MsgBoxResult
        AddToHistory(sMessage)
        If CanShowMessages Then Return MsgBox(sMessage, eMsgBoxStyle, _sApplicationName)
        Return DefaultButtonResult(eMsgBoxStyle)
    End Function

    ''' <summary>
    ''' eUnattendedResult is the answer given when no box can be shown.
    ''' </summary>
    Public Overrides Function Msg_Handler(ByVal sMessage As String, ByVal eMsgBoxStyle As MsgBoxStyle, ByVal eUnattendedResult As DialogResult) As MsgBoxResult
        AddToHistory(sMessage)
        If CanShowMessages Then Return MsgBox(sMessage, eMsgBoxStyle, _sApplicationName)
        Return CType(eUnattendedResult, MsgBoxResult)
    End Function

    Public Overrides Function MLMsg_Handler(ByVal sMessageID As String) As MsgBoxResult
        Return MLMsg_Handler(sMessageID, MsgBoxStyle.OkOnly)
    End Function

    Public Overrides Function MLMsg_Handler(ByVal sMessageID As String, ByVal eMsgBoxStyle As MsgBoxStyle, ByVal ParamArray oValues() As Object) As MsgBoxResult
        Return Msg_Handler(GetMLMessage(sMessageID, oValues), eMsgBoxStyle)
    End Function

    ''' <summary>
    ''' The answer of the box's default button, given when no box can be shown.
    ''' </summary>
    Private Shared Function DefaultButtonResult(ByVal eMsgBoxStyle As MsgBoxStyle) As MsgBoxResult
        Dim eButtons() As MsgBoxResult
        Select Case eMsgBoxStyle And &HF
            Case MsgBoxStyle.OkCancel : eButtons = {MsgBoxResult.Ok, MsgBoxResult.Cancel}
            Case MsgBoxStyle.AbortRetryIgnore : eButtons = {MsgBoxResult.Abort, MsgBoxResult.Retry, MsgBoxResult.Ignore}
            Case MsgBoxStyle.YesNoCancel : eButtons = {MsgBoxResult.Yes, MsgBoxResult.No, MsgBoxResult.Cancel}
            Case MsgBoxStyle.YesNo : eButtons = {MsgBoxResult.Yes, MsgBoxResult.No}
            Case MsgBoxStyle.RetryCancel : eButtons = {MsgBoxResult.Retry, MsgBoxResult.Cancel}
            Case Else : eButtons = {MsgBoxResult.Ok}
        End Select
        Dim iDefault As Integer = (eMsgBoxStyle And &HF00) \ &H100
        Return eButtons(Math.Min(iDefault, eButtons.Length - 1))
    End Function

    ''' <summary>
    ''' The text of message sMessageID ([SysMessage].[Name]) in the current language, falling back
    ''' to the message's own text, with %V1%, %V2%, ... replaced by oValues. An unknown ID gives
    ''' the ID itself, so text passed in place of an ID is shown as it is.
    ''' </summary>
    Public Overrides Function GetMLMessage(ByVal sMessageID As String, ByVal ParamArray oValues() As Object) As String
        Dim sText As String = sMessageID
        Try
            If DatabaseObject IsNot Nothing AndAlso Not String.IsNullOrEmpty(sMessageID) Then
                Dim lLanguageID As Long = If(Language Is Nothing, 1, Language.CurrentLanguageID)
                Dim sSQL As String = "SELECT " & GenerateMLFieldStatement("Description", "SysMessage", "SysMessage_ML", "")
                sSQL = sSQL.Substring(0, sSQL.Length - 4) & " FROM [SysMessage] " &
                       " LEFT JOIN [SysMessage_ML] ON [SysMessage_ML].[SysMessageID] = [SysMessage].[ID] AND [SysMessage_ML].[LanguageID] = @LanguageID " &
                       " WHERE [SysMessage].[Name] = @Name"
                Dim dtbMessage As DataTable = GetDataTable(DatabaseObject, sSQL, "@LanguageID", lLanguageID, "@Name", sMessageID)
                If dtbMessage.Rows.Count > 0 AndAlso Not IsDBNull(dtbMessage.Rows(0)(0)) Then sText = dtbMessage.Rows(0)(0).ToString
            End If
        Catch ex As Exception
            Trace.WriteLine(_sApplicationName & " - message " & sMessageID & " not read: " & ex.Message)
        End Try
        If oValues IsNot Nothing Then
            For i As Integer = 0 To oValues.Length - 1
                sText = sText.Replace("%V" & (i + 1) & "%", If(oValues(i) Is Nothing, "", oValues(i).ToString))
            Next
        End If
        Return sText
    End Function

    ''' <summary>
    ''' Runs a query with its values as parameters, given as name/value pairs, on a new connection of
    ''' oConnector (a handler's DatabaseObject, late-bound).
    ''' </summary>
    Public Shared Function GetDataTable(ByVal oConnector As Object, ByVal sSQL As String, ByVal ParamArray oNamesAndValues() As Object) As DataTable
        Dim conDB As DbConnection = CType(oConnector.GetNewConnection(), DbConnection)
        Try
            If conDB.State <> ConnectionState.Open Then conDB.Open()
            Using cmdQuery As DbCommand = conDB.CreateCommand()
                cmdQuery.CommandText = sSQL
                For i As Integer = 0 To oNamesAndValues.Length - 2 Step 2
                    Dim prmValue As DbParameter = cmdQuery.CreateParameter()
                    prmValue.ParameterName = CStr(oNamesAndValues(i))
                    prmValue.Value = If(oNamesAndValues(i + 1), DBNull.Value)
                    cmdQuery.Parameters.Add(prmValue)
                Next
                Dim dtbResult As New DataTable("Table")
                Using rdrRows As DbDataReader = cmdQuery.ExecuteReader()
                    dtbResult.Load(rdrRows)
                End Using
                Return dtbResult
            End Using
        Finally
            conDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A select-list item giving sFieldName of the current language's row in sMLTable, or of
    ''' sDefaultTable where that row or value is missing, named sFieldAlias (sFieldName when
    ''' empty). It ends with its own separator ", " and a line break (4 characters).
    ''' </summary>
    Public Overrides Function GenerateMLFieldStatement(ByVal sFieldName As String, ByVal sDefaultTable As String, ByVal sMLTable As String, ByVal sFieldAlias As String) As String
        If String.IsNullOrEmpty(sFieldAlias) Then sFieldAlias = sFieldName
        Return "ISNULL([" & sMLTable & "].[" & sFieldName & "], [" & sDefaultTable & "].[" & sFieldName & "]) AS [" & sFieldAlias & "], " & vbCrLf
    End Function

    ''' <summary>
    ''' The messages reported since the last call, each on a new line, and clears them.
    ''' </summary>
    Public Overrides Function GetMessageHistory() As String
        SyncLock _stbMessageHistory
            Dim sHistory As String = _stbMessageHistory.ToString
            _stbMessageHistory.Clear()
            Return sHistory
        End SyncLock
    End Function

    Private Sub AddToHistory(ByVal sMessage As String)
        SyncLock _stbMessageHistory
            _stbMessageHistory.Append(ControlChars.NewLine).Append(sMessage)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shows the message in the first label of the application form's status strip, when there is
    ''' one; it is kept in the message history either way.
    ''' </summary>
    Public Overrides Sub ShowMsgOnStatusBar(ByVal sMessage As String)
        AddToHistory(sMessage)
        Trace.WriteLine(_sApplicationName & " - " & sMessage)
        Dim frmApplication As Form = TryCast(ApplicationObject, Form)
        If frmApplication Is Nothing Then Exit Sub
        Dim stsBar As StatusStrip = frmApplication.Controls.OfType(Of StatusStrip)().FirstOrDefault()
        If stsBar Is Nothing OrElse stsBar.Items.Count = 0 Then Exit Sub
        If frmApplication.InvokeRequired Then
            frmApplication.BeginInvoke(New Action(Sub() stsBar.Items(0).Text = sMessage))
        Else
            stsBar.Items(0).Text = sMessage
        End If
    End Sub

#End Region

End Class
