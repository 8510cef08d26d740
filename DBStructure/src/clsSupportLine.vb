' Reads and writes SupportLine rows by building SQL text and passing it to the connector held in
' typConnection. GetSupportLines runs the SELECT from GetSQL_SupportLine for one note and one line
' type, and Populate_SupportLine copies one row of that DataSet into a cls_SupportLine.
' InsertSupportLine, UpdateSupportLine and SaveSupportLines execute the statements that the
' insert, update and delete builders return. Errors go to typConnection.chlHandler.Err_Handler
' instead of being thrown, so callers get Nothing, False, a default object or a logging statement.
' SaveSupportLines needs the delete to run before the per-line inserts.
Option Strict On
Option Explicit On

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Has only Shared members; the public constructor does nothing and instances hold no state.
''' </summary>
Public Class clsSupportLine
#Region "Constructors"
    Public Sub New()
    End Sub
#End Region
#Region "Selecting"
    'GetSupportLine
    Public Shared Function GetSupportLines(ByVal lSupportNoteID As Long, eLineType As eSupportLineType, _
            ByVal typConnection As IConnectionVars) As DataSet
        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""
            ' The note ID and the line-type enum are appended as numbers, so the query returns one
            ' type of line for one note. This WHERE text becomes the sCondition that
            ' GetSQL_SupportLine appends after its joins.
            sSQL = GetSQL_SupportLine(typConnection, "WHERE SupportNoteID = " & lSupportNoteID & " AND LineType = " & eLineType)
            ' Only transaction lines get an ORDER BY, placed after the WHERE clause. Other line
            ' types come back in no guaranteed order.
            If eLineType = eSupportLineType.SlTransactions Then sSQL = sSQL & " order by SupportLine.[TransactionDate]"
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An error from the connector is logged, but the DataSet is still passed on and
            ' returned.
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

    ' Function Populate_SupportLine
    Public Shared Function Populate_SupportLine(ByVal dtsDataset As DataSet, eLineType As eSupportLineType,
            ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SupportLine
        ' Created before the Try so that an object is always returned. It stays blank when the
        ' DataSet is empty or reports an error, and it is partly filled if a conversion fails
        ' partway through.
        Dim typSupportLine As New cls_SupportLine
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorType
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                     typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Empty DataSet: there is nothing to copy, and the blank object is returned.
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' lRow picks the row and defaults to 0. An index past the last row throws,
                    ' which the Catch below logs.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typSupportLine.ID = CLng(.Item("ID"))
                        typSupportLine.SupportNoteID = CLng(.Item("SupportNoteID"))
                        ' LineType comes from the argument, not from the row, so the caller must
                        ' pass the type it queried with.
                        typSupportLine.LineType = eLineType
                        typSupportLine.TypeID = CLng(.Item("TypeID"))
                        ' Only the two dates are checked for null. A null in any other column
                        ' makes its conversion throw, which leaves the later fields at their
                        ' defaults.
                        If Not IsDBNull(.Item("TransactionDate")) Then typSupportLine.TransactionDate = CDate(.Item("TransactionDate"))
                        typSupportLine.LineDetail = CStr(.Item("LineDetail"))
                        typSupportLine.Hours = CDbl(.Item("Hours"))
                        typSupportLine.Rate = CDbl(.Item("Rate"))
                        typSupportLine.Extension = CDbl(.Item("Extension"))
                        typSupportLine.EnteredByID = CLng(.Item("EnteredByID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typSupportLine.LastUpdated = CDate(.Item("LastUpdated"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSupportLine
    End Function

    'UpdateSupportLine
    Public Shared Function UpdateSupportLine(ByVal typSupportLine As cls_SupportLine, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim blnResult As Boolean = False
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_SupportLine(typSupportLine, typConnection)
            ' This runs through ExecSQL, not through a transaction of this class. A False result
            ' is logged with the connector's last error and returned.
            blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not blnResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                       typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Return blnResult
        Catch ex As Exception
            ' The Catch has no Return, so an exception makes the function return False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertSupportLine(ByVal typSupportLine As cls_SupportLine, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim blnResult As Boolean = False
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_SupportLine(typSupportLine, typConnection)
            ' Same flow as UpdateSupportLine, using the INSERT text instead.
            blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not blnResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Return blnResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'Insert SQL
    Public Shared Function GetSQL_Insert_SupportLine(ByVal typSupportLine As cls_SupportLine, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Dim typTempSupportLine As cls_SupportLine
        Try
            ' This is only a local reference. Setting it to Nothing later does not touch the
            ' caller's object.
            typTempSupportLine = typSupportLine
            ' ID is not in the column list, so the database supplies it.
            strSQL = " INSERT INTO [SupportLine] "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  [SupportNoteID] "
            strSQL = strSQL & ", [LineType] "
            strSQL = strSQL & ", [TypeID] "
            strSQL = strSQL & ", [TransactionDate] "
            strSQL = strSQL & ", [LineDetail] "
            strSQL = strSQL & ", [Hours] "
            strSQL = strSQL & ", [Rate] "
            strSQL = strSQL & ", [Extension] "
            strSQL = strSQL & ", [EnteredByID] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & " ) "
            strSQL = strSQL & " VALUES "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  " & typTempSupportLine.SupportNoteID
            strSQL = strSQL & ", " & typTempSupportLine.LineType
            strSQL = strSQL & ", " & typTempSupportLine.TypeID
            strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(typTempSupportLine.TransactionDate)
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(typTempSupportLine.LineDetail)
            ' Invariant culture keeps a dot as the decimal point on any machine locale. For
            ' example, 7.5 hours stays 7.5 and never becomes 7,5, which would add an extra value
            ' to the VALUES list.
            strSQL = strSQL & ", " & typTempSupportLine.Hours.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL & ", " & typTempSupportLine.Rate.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL & ", " & typTempSupportLine.Extension.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' EnteredByID is always the current user from chlHandler, not the object's
            ' EnteredByID. LastUpdated is the server's getdate().
            strSQL = strSQL & ", " & typConnection.chlHandler.UserID
            strSQL = strSQL & ", getdate() "
            strSQL = strSQL & " ) "
            typTempSupportLine = Nothing
        Catch ex As Exception
            ' On failure the text returned calls LogCriticalError with this method's name. A
            ' caller that executes it logs the failure instead of running a half-built statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'UPDATE
    Public Shared Function GetSQL_Update_SupportLine(ByVal typSupportLine As cls_SupportLine, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Dim typTempSupportLine As cls_SupportLine
        Try
            typTempSupportLine = typSupportLine
            strSQL = " UPDATE [SupportLine] "
            strSQL = strSQL & " SET "
            ' Every column is rewritten, including SupportNoteID and LineType, so the object must
            ' carry all current values. EnteredByID is again set to the current user.
            strSQL = strSQL & "  [SupportNoteID] = " & typTempSupportLine.SupportNoteID
            strSQL = strSQL & ", [LineType] = " & typTempSupportLine.LineType
            strSQL = strSQL & ", [TypeID] = " & typTempSupportLine.TypeID
            strSQL = strSQL & ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(typTempSupportLine.TransactionDate)
            strSQL = strSQL & ", [LineDetail] = " & typConnection.dbcConnector.Str2SQL(typTempSupportLine.LineDetail)
            strSQL = strSQL & ", [Hours] = " & typTempSupportLine.Hours.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL & ", [Rate] = " & typTempSupportLine.Rate.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL & ", [Extension] = " & typTempSupportLine.Extension.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL = strSQL & ", [EnteredByID] = " & typConnection.chlHandler.UserID
            strSQL = strSQL & ", [LastUpdated] = getdate() "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] "
            strSQL = strSQL & " = "
            ' The row is chosen by ID alone; an ID that matches no row updates nothing.
            strSQL = strSQL & typTempSupportLine.ID
            typTempSupportLine = Nothing
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''Delete all Support Notes Lines
    Public Shared Function GetSQL_Delete_SupportLine(ByVal lSupportNoteID As Long, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' Removes every line of the note, whatever its LineType. SaveSupportLines relies on
            ' this to replace the whole set.
            strSQL = " DELETE [SupportLine] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [SupportNoteID] = " & lSupportNoteID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'SELECT SQL
    Public Shared Function GetSQL_SupportLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            ' [ID] is qualified because Param, Param_ML and User are each joined on their own ID
            ' column.
            strSQL = strSQL & "  [SupportLine].[ID] "
            strSQL = strSQL & ", [SupportNoteID] "
            strSQL = strSQL & ", [LineType] "
            strSQL = strSQL & ", [TypeID] "
            strSQL = strSQL & ", [TransactionDate] "
            strSQL = strSQL & ", [LineDetail] "
            strSQL = strSQL & ", [Hours] "
            strSQL = strSQL & ", [Rate] "
            strSQL = strSQL & ", [Extension] "
            strSQL = strSQL & ", [SupportLine].[EnteredByID] "
            strSQL = strSQL & ", [SupportLine].[LastUpdated] "

            strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Type", "P_Type_ML", "TypeCode")
            strSQL = strSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Type", "P_Type_ML", "TypeDesc")
            strSQL = strSQL & ", [P_Type].[Numfield1] as Rate"
            strSQL = strSQL & ", [User].[Username] "

            strSQL = strSQL & " FROM [SupportLine] "
            ' The LEFT JOINs keep lines whose TypeID or EnteredByID has no match. The joined
            ' columns are then null for those lines.
            strSQL = strSQL & " LEFT JOIN [Param] as [P_Type] on [P_Type].[ID] = [SupportLine].[TypeID]"
            strSQL = strSQL & " LEFT JOIN [Param_ML] as [P_Type_ML] on [P_Type_ML].ID = [P_Type].[ID]"
            strSQL = strSQL & " LEFT JOIN [User] on [User].[ID] = [SupportLine].[EnteredByID]"
            ' sCondition is appended as given, so it must include its own WHERE keyword. The
            ' default empty condition returns every line.
            strSQL = strSQL & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


    ''' <summary>
    ''' Replaces the note's whole set of lines. It deletes every line of the note, then inserts each
    ''' element of SupportLines in array order. The delete and each insert are separate
    ''' ExecTransaction calls in one transaction (the caller's, or one opened here), and the loop
    ''' stops at the first insert that returns False, so a failure keeps the stored lines.
    ''' </summary>
    Public Shared Function SaveSupportLines(ByVal typSupportNote As cls_Support_Notes, ByVal typConnection As IConnectionVars) As Boolean
        'Deletes all existing Support Lines of this Support Note
        Dim sSQL As String = ""
        Dim n As Integer
        Dim blnResult As Boolean
        Dim blnTxnLocal As Boolean = False
        Try
            ' The delete text is built here, but nothing runs before the transaction question is
            ' settled.
            sSQL = GetSQL_Delete_SupportLine(typSupportNote.ID, typConnection)
            ' A transaction already open on the connector belongs to the caller, who keeps it.
            ' This method commits or rolls back only a transaction it opened itself.
            If Not typConnection.dbcConnector.IsInTransaction Then
                blnTxnLocal = typConnection.dbcConnector.BeginTransaction()
                ' If BeginTransaction fails, nothing has been executed yet.
                If blnTxnLocal = False Then Return False
            End If
            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' When the delete fails inside the caller's transaction, the method just returns False
            ' and leaves the rollback to the caller.
            If blnResult = False AndAlso blnTxnLocal Then typConnection.dbcConnector.RollbackTransaction()
            If blnResult = False Then Return False
            'Loops through all the array of Support Lines attached to this Support Note
            For n = 0 To typSupportNote.SupportLines.Length - 1
                ' Each element is stamped with the note's ID, which changes the caller's objects.
                ' This links lines built before the note had an ID.
                typSupportNote.SupportLines(n).SupportNoteID = typSupportNote.ID
                sSQL = GetSQL_Insert_SupportLine(typSupportNote.SupportLines(n), typConnection)
                blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If blnResult = False Then
                    Exit For
                End If
            Next
            If blnTxnLocal Then
                ' The commit runs only when every statement succeeded. A commit that returns False
                ' is followed by a rollback.
                If blnResult Then blnResult = typConnection.dbcConnector.CommitTransaction()
                If blnResult = False Then typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            ' An exception, for example from a SupportLines array that is Nothing, undoes only a
            ' transaction opened here.
            If blnTxnLocal Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return blnResult
    End Function

#End Region
End Class
