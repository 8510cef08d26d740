' Reads and writes SupportStatusHistory rows, each holding a status, when it changed and who
' changed it, for one support note. GetSupportStatusHistory loads a note's rows using the SELECT
' from GetSQL_SupportStatusHistory, and Populate_SupportStatusHistory copies one row into a
' cls_SupportStatusHistory. The insert, update and delete builders produce the SQL that
' InsertSupportStatusHistory and SaveSupportStatusHistorys execute. Failures go to
' chlHandler.Err_Handler and show up as Nothing, False, a default object or a LogCriticalError
' call, not as exceptions.
Option Strict On
Option Explicit On

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Has only Shared members; the empty constructor creates no state.
''' </summary>
Public Class clsSupportStatusHistory
#Region "Constructors"
    Public Sub New()
    End Sub
#End Region
#Region "Selecting"
    'GetSupportStatusHistory
    Public Shared Function GetSupportStatusHistory(ByVal lSupportNoteID As Long, ByVal typConnection As IConnectionVars) As DataSet
        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""
            ' No ORDER BY is added, so the history comes back in no guaranteed order.
            sSQL = GetSQL_SupportStatusHistory(typConnection, "WHERE SupportNoteID = " & lSupportNoteID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A connector error is logged, but the DataSet is still returned.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.ErrorType Then _
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            gcmlFunction.SetDefault(dtsDataset, "")
            Return dtsDataset
        Catch ex As Exception
            ' The Catch has no Return, so after an exception the caller receives Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Function PopulateSupportStatusHistory
    Public Shared Function Populate_SupportStatusHistory(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SupportStatusHistory
        ' Created first so that an object is always returned. It stays blank for an empty or
        ' failed DataSet and is partly filled if a conversion throws partway through.
        Dim typSupportStatusHistory As New cls_SupportStatusHistory
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorType
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                     typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' lRow defaults to 0. A row past the end throws and is logged by the Catch.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typSupportStatusHistory.ID = CLng(.Item("ID"))
                        typSupportStatusHistory.SupportNoteID = CLng(.Item("SupportNoteID"))
                        ' Only the two dates are checked for null. A null StatusID or
                        ' StatusChangedByID throws here, which leaves the later fields unset.
                        typSupportStatusHistory.StatusID = CLng(.Item("StatusID"))
                        If Not IsDBNull(.Item("StatusChangedDate")) Then typSupportStatusHistory.StatusChangedDate = CDate(.Item("StatusChangedDate"))
                        typSupportStatusHistory.StatusChangedByID = CLng(.Item("StatusChangedByID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typSupportStatusHistory.LastUpdated = CDate(.Item("LastUpdated"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSupportStatusHistory
    End Function

    Public Shared Function InsertSupportStatusHistory(ByVal typSupportStatusHistory As cls_SupportStatusHistory, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim blnResult As Boolean = False
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_SupportStatusHistory(typSupportStatusHistory, typConnection)
            ' This uses ExecTransaction, the same connector call the save method uses, while
            ' InsertSupportLine uses ExecSQL. A False result is logged and returned.
            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not blnResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Return blnResult
        Catch ex As Exception
            ' With no Return in the Catch, an exception yields False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'Insert SQL
    Public Shared Function GetSQL_Insert_SupportStatusHistory(ByVal typSupportStatusHistory As cls_SupportStatusHistory, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Dim typTempSupportStatusHistory As cls_SupportStatusHistory
        Try
            typTempSupportStatusHistory = typSupportStatusHistory
            ' ID is not in the column list, so the database supplies it.
            strSQL = " INSERT INTO [SupportStatusHistory] "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  [SupportNoteID] "
            strSQL = strSQL & ", [StatusID] "
            strSQL = strSQL & ", [StatusChangedDate] "
            strSQL = strSQL & ", [StatusChangedByID] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & " ) "
            strSQL = strSQL & " VALUES "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  " & typTempSupportStatusHistory.SupportNoteID
            strSQL = strSQL & ", " & typTempSupportStatusHistory.StatusID
            ' StatusChangedDate comes from the object and is formatted by Date2SQL.
            strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(typTempSupportStatusHistory.StatusChangedDate)
            ' StatusChangedByID is the object's value, not the current user as in SupportLine.
            ' Only LastUpdated comes from the server's getdate().
            strSQL = strSQL & ", " & typTempSupportStatusHistory.StatusChangedByID
            strSQL = strSQL & ", getdate() "
            strSQL = strSQL & " ) "
            typTempSupportStatusHistory = Nothing
        Catch ex As Exception
            ' On failure this returns a LogCriticalError call named after this method instead of a
            ' partial statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'UPDATE
    Public Shared Function GetSQL_Update_SupportStatusHistory(ByVal typSupportStatusHistory As cls_SupportStatusHistory, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Dim typTempSupportStatusHistory As cls_SupportStatusHistory
        Try
            typTempSupportStatusHistory = typSupportStatusHistory
            strSQL = " UPDATE [SupportStatusHistory] "
            strSQL = strSQL & " SET "
            ' Every column is rewritten, so the object must carry all current values. The row is
            ' matched on the object's ID, and an ID that matches no row changes nothing.
            strSQL = strSQL & "  [SupportNoteID] = " & typTempSupportStatusHistory.SupportNoteID
            strSQL = strSQL & ", [StatusID] = " & typTempSupportStatusHistory.StatusID
            strSQL = strSQL & ", [StatusChangedDate] = " & typConnection.dbcConnector.Date2SQL(typTempSupportStatusHistory.StatusChangedDate)
            strSQL = strSQL & ", [StatusChangedByID] = " & typTempSupportStatusHistory.StatusChangedByID
            strSQL = strSQL & ", [LastUpdated] = getdate() "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] "
            strSQL = strSQL & " = "
            strSQL = strSQL & typTempSupportStatusHistory.ID
            typTempSupportStatusHistory = Nothing
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''Delete all Status History of a Support Note
    Public Shared Function GetSQL_Delete_SupportStatusHistory(ByVal lSupportNoteID As Long, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' Removes the note's entire history. SaveSupportStatusHistorys puts this statement at
            ' the head of its batch.
            strSQL = " DELETE [SupportStatusHistory] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [SupportNoteID] = " & lSupportNoteID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'SELECT SQL
    Public Shared Function GetSQL_SupportStatusHistory(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            ' [ID] is qualified because Param, Param_ML and User are joined on their own ID
            ' columns.
            strSQL = strSQL & "  [SupportStatusHistory].[ID] "
            strSQL = strSQL & ", [SupportNoteID] "
            strSQL = strSQL & ", [StatusID] "

            ' The status code and description come from the P_Status / P_Status_ML pair through
            ' GetSQL_MLField.
            strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Status", "P_Status_ML", "StatusCode")
            strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Status", "P_Status_ML", "StatusDesc")

            strSQL = strSQL & ", [StatusChangedDate] "
            strSQL = strSQL & ", [StatusChangedByID] "
            strSQL = strSQL & ", [SupportStatusHistory].[LastUpdated] "

            ' The user name is returned as StatusChangedByName. The LEFT JOIN still keeps rows
            ' whose user is missing, with a null name.
            strSQL = strSQL & ", [User].[Username] as StatusChangedByName"
            strSQL = strSQL & " FROM [SupportStatusHistory] "
            strSQL = strSQL & " LEFT JOIN [Param] as [P_Status] on [P_Status].[ID] = [SupportStatusHistory].[StatusID]"
            strSQL = strSQL & " LEFT JOIN [Param_ML] as [P_Status_ML] on [P_Status_ML].ID = [P_Status].[ID]"
            strSQL = strSQL & " LEFT JOIN [User] on [User].[ID] = [SupportStatusHistory].[StatusChangedByID]"
            ' sCondition is appended as given and must include its own WHERE keyword. An empty
            ' condition returns all history rows.
            strSQL = strSQL & sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


    ''' <summary>
    ''' Replaces the note's status history: one delete, then one insert per element, all sent
    ''' together in a single ExecTransaction call, in the caller's transaction or else in one of
    ''' its own.
    ''' </summary>
    Public Shared Function SaveSupportStatusHistorys(ByVal typSupportNote As cls_Support_Notes, ByVal typConnection As IConnectionVars) As Boolean
        'Deletes all existing Status History of this Support Note
        Dim sSQL As String = ""
        Dim n As Integer
        Dim blnResult As Boolean
        Dim bIsTxnLocal As Boolean = False
        Try
            ' The delete starts the batch, so the old rows are gone before the new ones are added.
            sSQL = GetSQL_Delete_SupportStatusHistory(typSupportNote.ID, typConnection)
            'Loops through all the array of Status History attached to this Support Note
            For n = 0 To typSupportNote.SupportStatusHistory.Length - 1
                ' Each entry is stamped with the note's ID, which changes the caller's objects, so
                ' entries made before the note was saved are linked to it.
                typSupportNote.SupportStatusHistory(n).SupportNoteID = typSupportNote.ID
                ' Statements are joined with "; ". For example, two entries give "DELETE ...;
                ' INSERT ...; INSERT ..." as one text. An empty array leaves only the delete,
                ' which clears the history.
                sSQL = sSQL & "; " & GetSQL_Insert_SupportStatusHistory(typSupportNote.SupportStatusHistory(n), typConnection)
            Next
            ' The delete and all inserts run in one transaction, so a failure keeps the old history.
            If Not typConnection.dbcConnector.IsInTransaction Then
                ' A caller's open transaction is used as it is and is left for the caller to end.
                bIsTxnLocal = typConnection.dbcConnector.BeginTransaction()
                If bIsTxnLocal = False Then Return False
            End If
            ' If the batch fails inside the caller's transaction, nothing is rolled back here;
            ' False goes back for the caller to act on.
            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bIsTxnLocal Then
                If blnResult Then
                    blnResult = typConnection.dbcConnector.CommitTransaction()
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                End If
                ' Cleared once the local transaction has been committed or rolled back, so the
                ' Catch will not roll back a transaction that has already ended.
                bIsTxnLocal = False
            End If
        Catch ex As Exception
            ' Only a transaction opened by this method is rolled back after an exception.
            If bIsTxnLocal Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return blnResult
    End Function

#End Region
End Class
