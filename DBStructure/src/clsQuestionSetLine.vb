' Reads and writes the lines of a question set in TMS_QuestionSetLine, each line linking one
' question to a set at a line number. The key routine is SaveQuestionSetLines: it deletes every
' stored line of the set and reinserts the lines held in the object. It calls ExecTransaction
' without opening or committing a transaction itself, so it relies on the caller, clsQuestionSet's
' insert and update, to begin, commit or roll back around it. The SQL builders follow the same
' rule as the header class: on an exception they return an EXEC LogCriticalError statement in
' place of the SQL.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Public Class clsQuestionSetLine

#Region "Populate Object"
    ''' <summary>
    '''   Populates a cls_TMS_QuestionSetLine object from TMS_QuestionSetLine table
    ''' </summary>
    ''' <param name="dtvView">View containing search results</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <param name="lRow">Row number to return</param>
    ''' <returns>cls_TMS_QuestionSetLine object</returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_TMS_QuestionSetLine(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_QuestionSetLine
        ' Reads from a DataView rather than a DataSet, and returns this default object when the
        ' view is missing or the row does not exist.
        Dim typTMS_QuestionSetLine As New cls_TMS_QuestionSetLine

        Try
            ' Without a view or a table, there is nothing to read. The connector's last error is
            ' reported as the cause.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' A row number past the end (for example, lRow 3 on a 3-row view) returns the
                ' default object without any report.
                If dtvView.Count > lRow Then
                    With dtvView.Item(CInt(lRow))
                        ' No DBNull checks are made here. A null column throws in conversion, the
                        ' Catch reports it, and a partly filled object is returned.
                        typTMS_QuestionSetLine.ID = CLng(.Item("ID"))
                        typTMS_QuestionSetLine.QuestionSetID = CLng(.Item("QuestionSetID"))
                        typTMS_QuestionSetLine.LineNo = CInt(.Item("LineNo"))
                        typTMS_QuestionSetLine.QuestionID = CLng(.Item("QuestionID"))
                    End With
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QuestionSetLine

    End Function

#End Region

#Region "Save Transaction"
    ''' <summary>
    ''' delete and re-insert transaction lines 
    ''' </summary>
    ''' <param name="typQuestionSet"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveQuestionSetLines(ByVal typQuestionSet As cls_TMS_QuestionSet, ByVal typConnection As IConnectionVars) As Boolean
        ' Rewrites all lines as delete then insert, so the lines' old IDs are not kept. Each
        ' insert omits ID, leaving the database to assign a new one.
        Dim blnRet As Boolean
        Try
            Dim sSQL As String = ""
            'delete lines
            sSQL = GetSQL_Delete_TMS_QuestionSetLine(typQuestionSet.ID, typConnection)
            ' A failed delete stops at once. Reporting the error and rolling back are left to the
            ' caller.
            blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnRet = False Then Return False
            'insert lines
            For i As Integer = 0 To typQuestionSet.Lines.Count - 1

                ' Each line is stamped with the parent ID before its SQL is built. After an
                ' insert, this ID is the identity that was just read, so the line SQL needs this
                ' step.
                typQuestionSet.Lines(i).QuestionSetID = typQuestionSet.ID

                sSQL = GetSQL_Insert_TMS_QuestionSetLine(typQuestionSet.Lines(i), typConnection)

                ' Each insert joins the caller's open transaction, so a later failure lets the
                ' caller roll back the lines inserted before it.
                blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)

                If blnRet = False Then
                    ' Stops at the first failed insert and returns False. With an empty Lines
                    ' collection, the loop never runs and the result of the delete is returned.
                    Exit For
                End If

            Next
            Return blnRet
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
#End Region

#Region "Get SQL Insert Sub"
    ''' <summary>
    '''   Return the SQL to insert a record
    ''' </summary>
    ''' <param name="typTMS_QuestionSetLine">cls_TMS_QuestionSetLine</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_TMS_QuestionSetLine(ByVal typTMS_QuestionSetLine As cls_TMS_QuestionSetLine, ByVal typConnection As IConnectionVars) As String
        ' ID is not in the column list, so the database assigns it.
        Dim sRet As String = ""

        Try
            With typTMS_QuestionSetLine
                sRet = " INSERT INTO [TMS_QuestionSetLine] "
                sRet += " ( "
                sRet += "  [QuestionSetID] "
                sRet += ", [LineNo] "
                sRet += ", [QuestionID] "
                sRet += " ) "
                sRet += " VALUES "
                sRet += " ( "
                sRet += "  " & .QuestionSetID
                sRet += ", " & .LineNo
                sRet += ", " & .QuestionID
                sRet += " ) "
            End With
        Catch ex As Exception
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function
#End Region

#Region "Get SQL Update Sub"
    ''' <summary>
    '''   Return the SQL to update a record
    ''' </summary>
    ''' <param name="typTMS_QuestionSetLine">cls_TMS_QuestionSetLine</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_TMS_QuestionSetLine(ByVal typTMS_QuestionSetLine As cls_TMS_QuestionSetLine, ByVal typConnection As IConnectionVars) As String
        ' Updates a single line by its own ID, with all three columns replaced.
        Dim sRet As String = ""

        Try
            With typTMS_QuestionSetLine
                sRet = " UPDATE [TMS_QuestionSetLine] "
                sRet += " SET "
                sRet += "  [QuestionSetID] = " & .QuestionSetID
                sRet += ", [LineNo] = " & .LineNo
                sRet += ", [QuestionID] = " & .QuestionID
                sRet += " WHERE "
                sRet += " [ID] "
                sRet += " = "
                sRet &= .ID
            End With
        Catch ex As Exception
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function
#End Region

#Region "Get SQL Delete Sub"
    ''' <summary>
    '''   Return the SQL to delete the lines of a question set
    ''' </summary>
    ''' <param name="lQuestionSetID">Long</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_TMS_QuestionSetLine(ByVal lQuestionSetID As Long, ByVal typConnection As IConnectionVars) As String
        ' Keyed on QuestionSetID, so it removes every line of the set in one statement. With a set
        ' that has no lines, it affects no rows.
        Dim sRet As String = ""

        Try
            sRet = " DELETE [TMS_QuestionSetLine] "
            sRet += " WHERE "
            sRet += " [QuestionSetID] " & " = " & lQuestionSetID
        Catch ex As Exception
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function

#End Region


#Region "Get SQL Select Sub"
    ''' <summary>
    '''   Return the SQL to select a record
    ''' </summary>
    ''' <param name="sCondition">String</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_TMS_QuestionSetLine(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        ' sCondition is appended verbatim and needs its own leading space and WHERE keyword.
        Dim sRet As String = ""

        Try
            sRet = " SELECT "
            sRet += "  [ID] "
            sRet += ", [QuestionSetID] "
            sRet += ", [LineNo] "
            sRet += ", [QuestionID] "
            sRet += " FROM [TMS_QuestionSetLine] "
            sRet += sCondition
        Catch ex As Exception
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function
#End Region

#Region "Get Object Sub"
    ''' <summary>
    '''   Analyzes sWhere and returns an existing record
    ''' </summary>
    ''' <param name="sWhere">String</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>cls_TMS_QuestionSetLine object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_QuestionSetLine(ByVal sWhere As String, ByVal typConnection As IConnectionVars) As cls_TMS_QuestionSetLine
        Dim typTMS_QuestionSetLine As New cls_TMS_QuestionSetLine

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_QuestionSetLine(sWhere, typConnection)
            ' Uses GetDataView to match Populate_TMS_QuestionSetLine. Only the first row of the
            ' view is used.
            typTMS_QuestionSetLine = Populate_TMS_QuestionSetLine(typConnection.dbcConnector.GetDataView(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QuestionSetLine
    End Function
#End Region

End Class
