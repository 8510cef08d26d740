' Reads and writes rows of the EmailLogHeader table by building SQL text through string
' concatenation and running it on the connector carried by an IConnectionVars. Reads go from
' GetEmailLogHeader(ID) to the clause overload, then GetSQL_EmailLogHeader, GetDataSet and
' Populate_EmailLogHeader, which maps the first row into a cls_EmailLogHeader. Writes pair a
' GetSQL_* builder with ExecSQL. The pending insert prepends a generated running number in SQL and
' then reads back the identity. Failures go to chlHandler.Err_Handler, and the caller gets False,
' a default object, or a LogCriticalError statement instead of SQL. GetDetails serves the text-box
' lookup by ID or RunningNo.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Holds no instance data, so GetDetails and Dispose are the only instance members; everything else
''' is Shared and needs the connection passed in.
''' </summary>
Public Class clsEmailLogHeader
    Implements AdvancedTextBox.iGetDetails
    Implements IDisposable

#Region " iGetDetails "
    'Triggers Generic Search screen
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
                                ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, _
                                ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            ' Code searches are wrapped in a subquery limited to TOP 2, which is enough to tell
            ' one match from many without fetching every duplicate. For example, three rows with
            ' the same RunningNo return two rows, and the check below then returns False.
            If eSearch <> AdvancedTextBox.eSearchField.SEARCH_ID Then
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [EmailLogHeader].[ID] "
            sSQL = sSQL & ",  [EmailLogHeader].[RunningNo] "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [EmailLogHeader] "

            If eSearch = AdvancedTextBox.eSearchField.SEARCH_ID Then
                ' An ID search gets no TOP wrapper; if it ever returned several rows, the
                ' Rows.Count check below would still reject it.
                sSQL = sSQL & " WHERE [EmailLogHeader].[ID] = " & lID
            Else
                sSQL = sSQL & " ) As [EmailLogHeader] "
                sSQL = sSQL & " WHERE "

                ' Only a RunningNo search is supported here; any other search field returns False
                ' before a query is run.
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.SEARCH_CODE
                        sSQL = sSQL & " [RunningNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case Else
                        Return False
                End Select
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' DatasetIsEmpty is three-state. Error is reported, True (no rows) quietly fails, and
            ' False means at least one row came back.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Ambiguity counts as failure, so the caller only gets values back for a
                    ' single exact match.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' Both ByRef outputs are overwritten from the row. An ID search hands back
                        ' the stored RunningNo, and a code search hands back the ID.
                        sCode = CStr(dtsDataset.Tables(0).Rows(0).Item("RunningNo"))
                        lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))
                        Return True
                    End If
            End Select
        Catch ex As Exception
            ' After the exception is reported, control falls through to the final Return False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region

#Region " Populate_EmailLogHeader "
    ''' <summary>
    ''' Maps row lRow (default 0) of the first table into a new object. If the dataset is empty or
    ''' in error, the object comes back with its default values instead of Nothing.
    ''' </summary>
    Friend Overloads Shared Function Populate_EmailLogHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, _
                                        Optional ByVal lRow As Long = 0) As cls_EmailLogHeader
        Dim typData As New cls_EmailLogHeader
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    Return typData
                Case TrueFalseErrorType.False
                    ' An lRow past the last row, or one outside the Int32 range for CInt, throws
                    ' and is caught below. Fields assigned before the throw stay set on the
                    ' returned object.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typData.ID = CLng(.Item("ID"))
                        typData.RunningNo = .Item("RunningNo").ToString
                        ' NULL in any CLng column throws here, which leaves the object partly
                        ' filled. The two date columns below are the only ones guarded with
                        ' IsDBNull.
                        typData.RunningTypeID = CLng(.Item("RunningTypeID"))
                        typData.StatusID = CLng(.Item("StatusID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typData.LastUpdated = CDate(.Item("LastUpdated"))
                        typData.LastUserID = CLng(.Item("LastUserID"))
                        typData.CreateByID = CLng(.Item("CreateByID"))
                        If Not IsDBNull(.Item("CreateDate")) Then typData.CreateDate = CDate(.Item("CreateDate"))
                        typData.Note = .Item("Note").ToString
                        typData.EmailMessage = .Item("EmailMessage").ToString
                        ' Converted through ToString first, so a NULL becomes an empty string and
                        ' CInt then throws.
                        typData.EmailAndExportType = CInt(.Item("EmailAndExportType").ToString)
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function

#End Region

#Region " UpdateEmailLogHeader "
    ''' <summary>
    ''' Returns True only when ExecSQL reports success. A builder failure still yields a string,
    ''' either empty or the LogCriticalError call, and that string is what gets executed.
    ''' </summary>
    Friend Shared Function UpdateEmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, _
                                        ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_EmailLogHeader(typEmailLogHeader, typConnection)

            ' ExecSQL signals failure by returning False rather than throwing, so the connector's
            ' last stored exception is reported explicitly.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

#Region " InsertEmailLogHeader "
    ''' <summary>
    ''' Inserts with the RunningNo already on the object and does not read back the new identity,
    ''' unlike InsertEmailLogHeaderForPending.
    ''' </summary>
    Public Shared Function InsertEmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, _
                                        ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_EmailLogHeader(typEmailLogHeader, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

#Region " SQLs "
    ''' <summary>
    ''' The column list and VALUES list must stay in the same order, since values are matched by
    ''' position. LastUpdated and CreateDate always come from the server's getdate(), so the
    ''' object's own dates are ignored on insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_EmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, _
                                            ByVal typConnection As IConnectionVars, Optional sSQLRunningNo As String = "") As String
        Dim sSQL As String = ""
        Try
            With typEmailLogHeader
                sSQL = " INSERT INTO [EmailLogHeader] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [RunningNo] "
                sSQL = sSQL & ", [RunningTypeID] "
                sSQL = sSQL & ", [StatusID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [LastUserID] "
                sSQL = sSQL & ", [CreateByID] "
                sSQL = sSQL & ", [CreateDate] "
                sSQL = sSQL & ", [Note] "
                sSQL = sSQL & ", [EmailMessage] "
                sSQL = sSQL & ", [EmailAndExportType] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                ' A non-empty sSQLRunningNo is inserted unquoted as a SQL expression, for example
                ' the variable " @RunningNo ". Otherwise the object's RunningNo is quoted through
                ' Str2SQL.
                If sSQLRunningNo <> "" Then sSQL = sSQL & "  " & sSQLRunningNo Else sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.RunningNo)
                sSQL = sSQL & ", " & .RunningTypeID
                sSQL = sSQL & ", " & .StatusID
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .LastUserID
                sSQL = sSQL & ", " & .CreateByID
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Note)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.EmailMessage)
                sSQL = sSQL & ", " & .EmailAndExportType
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError with this method's name,
            ' so a caller that executes it logs the problem instead of running a partial INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Refuses an empty RunningNo by reporting it and returning an empty string. Unlike the insert,
    ''' it writes CreateDate from the object via Date2SQL, while LastUpdated is still taken from the
    ''' server clock.
    ''' </summary>
    Friend Shared Function GetSQL_Update_EmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, _
                                    ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typEmailLogHeader
                If .RunningNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[RunningNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [EmailLogHeader] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [RunningNo] = " & typConnection.dbcConnector.Str2SQL(.RunningNo)
                sSQL = sSQL & ", [RunningTypeID] = " & .RunningTypeID
                sSQL = sSQL & ", [StatusID] = " & .StatusID
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [LastUserID] = " & .LastUserID
                sSQL = sSQL & ", [CreateByID] = " & .CreateByID
                sSQL = sSQL & ", [CreateDate] = " & typConnection.dbcConnector.Date2SQL(.CreateDate)
                sSQL = sSQL & ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                sSQL = sSQL & ", [EmailMessage] = " & typConnection.dbcConnector.Str2SQL(.EmailMessage)
                sSQL = sSQL & ", [EmailAndExportType] = " & .EmailAndExportType
                ' The row is chosen by ID alone, so the object must carry the ID of an existing
                ' row. With an ID of 0 the statement runs but only touches rows whose ID is 0.
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes by the object's ID only; no other field is consulted.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_EmailLogHeader(ByVal typEmailLogHeader As cls_EmailLogHeader, _
                                    ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [EmailLogHeader] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typEmailLogHeader.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim right after the table name, so it must begin with a space
    ''' and its own keyword, as in " WHERE [ID] = 42". An empty condition selects every row.
    ''' </summary>
    Friend Shared Function GetSQL_EmailLogHeader(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [RunningNo] "
            sSQL = sSQL & ", [RunningTypeID] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [CreateByID] "
            sSQL = sSQL & ", [CreateDate] "
            sSQL = sSQL & ", [Note] "
            sSQL = sSQL & ", [EmailMessage] "
            sSQL = sSQL & ", [EmailAndExportType] "
            sSQL = sSQL & " FROM [EmailLogHeader] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region " GetEmailLogHeader "
    Public Shared Function GetEmailLogHeader(ByVal lEmailLogHeaderID As Long, _
                                        ByVal typConnection As IConnectionVars) As cls_EmailLogHeader
        Dim typData As New cls_EmailLogHeader
        Try
            ' For example, ID 42 becomes the clause " WHERE [ID] = 42", which the overload below
            ' appends to the SELECT.
            typData = GetEmailLogHeader(" WHERE [ID] = " & lEmailLogHeaderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function

    Friend Shared Function GetEmailLogHeader(ByVal sSearchClause As String, _
                            ByVal typConnection As IConnectionVars) As cls_EmailLogHeader
        Dim typData As New cls_EmailLogHeader
        Try
            'Load from the database
            Dim sSQL As String = ""

            sSQL = GetSQL_EmailLogHeader(typConnection, sSearchClause)
            ' Populate is called with the default row 0, so when a clause matches several rows
            ' only the first one returned is used.
            typData = Populate_EmailLogHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function
#End Region

#Region " Updating Pending "
    ''' <summary>
    ''' Builds a single batch: declare a varchar(50) variable, set it from the expression
    ''' GenerateNumber returns, then run the insert using that variable as RunningNo. Number
    ''' generation and the insert therefore run in one ExecSQL call.
    ''' </summary>
    Public Shared Function InsertEmailLogHeaderForPending(ByVal typEmailLogHeader As cls_EmailLogHeader, _
                                        ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The spaces around the variable name let it be concatenated into the DECLARE, SET and
            ' VALUES text without running into neighbouring tokens.
            Dim RunningNo As String = " @RunningNo "
            sSQL = "DECLARE " & RunningNo & " AS Varchar(50) " & vbNewLine
            ' The generated expression is wrapped in parentheses so that SET receives it as a
            ' scalar value.
            sSQL = sSQL & " SET " & RunningNo & " = (" & clsCommonFunctions.GenerateNumber("EMAIL_LOG_HEADER", typConnection, "", "", False, "", 0, False) & ")"
            sSQL = sSQL & clsEmailLogHeader.GetSQL_Insert_EmailLogHeader(typEmailLogHeader, typConnection, RunningNo) & vbNewLine

            With typConnection.dbcConnector
                If .ExecSQL(sSQL) Then
                    ' The new key is read from the connector's Identity after execution, and
                    ' success means that value is positive. A batch that runs but reports an
                    ' identity of 0 still returns False.
                    typEmailLogHeader.ID = .Identity
                    bReturn = typEmailLogHeader.ID > 0
                Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Delegates the status change to the stored procedure, passing the header ID as a bare number.
    ''' CompleteTransaction's Boolean result decides success, and on failure the connector's last
    ''' exception is the one reported.
    ''' </summary>
    Public Shared Function UpdateEmailLogHeaderStatus(ByVal lEmailLogHeaderID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = "EXEC dbo.UpdateEmailLogHeaderStatus " & lEmailLogHeaderID

            'Execute the SQL and complete the transaction
            If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Same as UpdateEmailLogHeaderStatus, but keyed by an email-log line ID; the procedure itself
    ''' works out which header that line belongs to.
    ''' </summary>
    Public Shared Function UpdateEmailLogHeaderStatus_ByLineID(ByVal lEmaillogLineID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = "EXEC dbo.UpdateEmailLogHeaderStatus_ByLineID " & lEmaillogLineID

            'Execute the SQL and complete the transaction
            If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call, so later calls are recognised as repeats.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the garbage collector not to run a finaliser for this instance, since Dispose has
        ' already been called explicitly.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
