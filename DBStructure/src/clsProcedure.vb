Imports System.Data.SqlClient
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Connections
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports LANTAVIA.Ctrls

''' <summary>
''' Data access for VALLATRO_Procedure, kept in shared methods. It also implements iGetDetails, which
''' resolves a procedure for a search box by its code, issue number or ID.
''' </summary>
Public Class clsProcedure
    Implements iGetDetails

    'Holds the cls_VALLATRO_Procedure entities that are fetched from the database so
    'that the Database need not be accessed every time the details of a cls_VALLATRO_Procedure 
    'entity is referenced. This was implemented in the debug flow to improve loading
    Private Shared dicCachedProcedure As New Dictionary(Of String, cls_VALLATRO_Procedure)

    Public Sub New()

    End Sub

#Region "Populate Procedures"
    ''' <summary>
    ''' This procedure merely populates the cls_VALLATRO_Procedure object. It is used where the
    ''' details of a cls_VALLATRO_Procedure entity must be retrieved without considering 
    ''' inheritance or as part of a more complex population
    ''' </summary>
    ''' <param name="dtsDataset">DataSet containing all the relevant data</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <param name="lRow">Row where data can be found in the DataSet. Default = 0</param>
    Public Shared Function Populate_VALLATRO_Procedure(ByVal dtsDataset As DataSet,
                                                  ByVal typConnection As IConnectionVars,
                                                  Optional ByVal lRow As Long = 0) As cls_VALLATRO_Procedure

        ' An empty result or a database error returns a new, unfilled entity and never
        ' Nothing. Callers tell the cases apart through FormulaID or ID.
        Dim typVALLATRO_Procedure As New cls_VALLATRO_Procedure
        Dim drwRow As DataRow
        Dim typTruFal As TrueFalseErrorType

        Try

            ' DatasetIsEmpty answers True for no rows, False for rows present, and Error for a
            ' failed query.
            typTruFal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typTruFal <> TrueFalseErrorType.Error Then

                If typTruFal = TrueFalseErrorType.False Then

                    ' lRow must be a valid row index. Otherwise the exception is reported and
                    ' the unfilled entity is returned.
                    drwRow = dtsDataset.Tables(0).Rows(lRow)

                    typVALLATRO_Procedure.ID = drwRow.Item("ID")
                    typVALLATRO_Procedure.FormulaID = drwRow.Item("FormulaID")
                    typVALLATRO_Procedure.DefaultEntry = CType(drwRow.Item("DefaultEntry"), YesNoType)
                    typVALLATRO_Procedure.IssueNo = drwRow.Item("IssueNo")
                    typVALLATRO_Procedure.WarehouseID = drwRow.Item("WarehouseID")
                    typVALLATRO_Procedure.FGWarehouseID = drwRow.Item("FGWarehouseID")
                    typVALLATRO_Procedure.Notes = drwRow.Item("Notes").ToString
                    'Made so that if there are empty last updates they don't generate conversion errors
                    'in the txt files.
                    If Not IsDBNull(drwRow.Item("LastUpdated")) Then
                        typVALLATRO_Procedure.LastUpdated = drwRow.Item("LastUpdated")
                    End If

                    typVALLATRO_Procedure.Active = CType(drwRow.Item("Active"), YesNoType)
                    typVALLATRO_Procedure.Hours = drwRow.Item("Hours")
                    typVALLATRO_Procedure.OverheadHours = drwRow.Item("OverheadHours")
                    typVALLATRO_Procedure.LastUpdatedByID = drwRow.Item("LastUpdatedByID")
                    ' These keep the hours exactly as loaded, before any edit to the entity.
                    typVALLATRO_Procedure._OrigHours = typVALLATRO_Procedure.Hours
                    typVALLATRO_Procedure._OrigOverheadHours = typVALLATRO_Procedure.OverheadHours

                    drwRow = Nothing

                End If

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                        typConnection.dbcConnector.GetErrorException, _
                                                        MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return typVALLATRO_Procedure

    End Function
#End Region

#Region "Add & Update Procedures"

    ''' <summary>
    ''' Updates VALLATRO_Procedure
    ''' </summary>
    ''' <param name="typVALLATRO_Procedure">Entity to be updated</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <returns>True or False. True if update was successful, False if update was not successful</returns>
    Public Shared Function UpdateVALLATRO_Procedure(ByVal typVALLATRO_Procedure As cls_VALLATRO_Procedure, _
                                        ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Dim strSQL As String = ""
        Dim typVALLATRO_Procedure_Hist As New cls_VALLATRO_ProcedureHistory

        Try

            'Check that the procedure we want to make active doesn't already exist
            'Only want to be doing this if the default entry is 01 or if the active flag is set to 01
            If typVALLATRO_Procedure.DefaultEntry = YesNoType.Yes Or typVALLATRO_Procedure.Active = YesNoType.Yes Then
                Dim typTruFal As TrueFalseErrorType
                Dim dtsData As DataSet

                ' The check is scoped to the formula and skips this row through the ID filter.
                ' When Active is Yes it looks for another default procedure. When only
                ' DefaultEntry is Yes it looks for another active one. The outcome decides the
                ' DefaultEntry value that the batch below writes.
                strSQL = "SELECT TOP 1 ID FROM VALLATRO_Procedure" & _
                         " WHERE FormulaID = " & typVALLATRO_Procedure.FormulaID
                If typVALLATRO_Procedure.Active = YesNoType.Yes Then
                    strSQL &= " AND DefaultEntry = " & YesNoType.Yes
                Else
                    strSQL &= " AND Active = " & YesNoType.Yes
                End If
                strSQL &= " AND ID <> " & typVALLATRO_Procedure.ID
                dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

                typTruFal = typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Select Case typTruFal
                    Case TrueFalseErrorType.Error
                        'Database error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                                typConnection.dbcConnector.GetErrorException, _
                                                                MsgBoxStyle.Critical)
                        Return False

                    Case TrueFalseErrorType.True
                        'No other matching procedure exists for the formula, so this one becomes the default
                        typVALLATRO_Procedure.DefaultEntry = YesNoType.Yes

                    Case TrueFalseErrorType.False
                        'Another matching procedure exists: the Make Inactive action is refused,
                        'the Make Active action asks whether this one should become the default
                        If typVALLATRO_Procedure.Active = YesNoType.No Then
                            typConnection.chlHandler.MLMsg_Handler("clsProcedure_2", MsgBoxStyle.Exclamation)
                            Return False
                        Else
                            If typConnection.chlHandler.MLMsg_Handler("clsProcedure_1", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                typVALLATRO_Procedure.DefaultEntry = YesNoType.Yes
                            Else
                                typVALLATRO_Procedure.DefaultEntry = YesNoType.No
                            End If
                        End If
                End Select
            End If

            ' Clearing the text here stops the check query from being sent again with the
            ' update batch.
            strSQL = ""
            ' The clear runs over every procedure of the formula, this one included, and must
            ' come before the update that follows in the same batch, which writes this row's
            ' DefaultEntry back as 1. For procedures 10, 11 and 12 of formula 7, saving 11 as
            ' default leaves 10 = 0, 11 = 1, 12 = 0. In the other order the clear would wipe
            ' the flag just written.
            If typVALLATRO_Procedure.DefaultEntry = YesNoType.Yes Then
                'Set Other Default flags to 00
                strSQL = "UPDATE VALLATRO_Procedure" & _
                          " SET DefaultEntry = 0" & _
                          " WHERE FormulaID = " & typVALLATRO_Procedure.FormulaID & Chr(13) & Chr(10)
            End If

            ' The update overwrites every column, IssueNo and FormulaID included, from the
            ' entity's values.
            strSQL &= clsProcedure.GetSQL_Update_VALLATRO_Procedure(typVALLATRO_Procedure, typConnection)

            ' The transaction opens only after the check query and any message box have
            ' finished, so no transaction is held open while the user answers. Every later
            ' step runs inside it, and the first failure rolls all of them back together.
            typConnection.dbcConnector.BeginTransaction()
            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bSuccess Then
                bSuccess = clsProcedureLine.SaveProcedureLines(typVALLATRO_Procedure, typConnection)
            End If

            If bSuccess Then
                bSuccess = clsProcedureFinProduct.SaveProcedureFinProducts(typVALLATRO_Procedure, typConnection)
            End If

            If bSuccess Then

                'Add entry to procedure history table for the procedure update
                typVALLATRO_Procedure_Hist.ProcedureID = typVALLATRO_Procedure.ID
                typVALLATRO_Procedure_Hist.Action = eProcedureHistoryAction.Update
                typVALLATRO_Procedure_Hist.UserID = typConnection.chlHandler.UserID
                typVALLATRO_Procedure_Hist.LogWhen = Now()

                'Writes the information into the procedure history table. The procedure history table holds details of all updates and insertions carried out on the procedure table
                strSQL = clsProcedureHistory.GetSQL_Insert_VALLATRO_ProcedureHistory(typVALLATRO_Procedure_Hist, typConnection)
                ' The history row is written inside the same transaction, so it is kept only
                ' when the update commits.
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            End If

            If bSuccess Then
                ' Product costs are updated inside the transaction, so a costing failure also
                ' rolls back the procedure changes.
                bSuccess = clsUpdateProductCosts.UpdateProductCosts(typVALLATRO_Procedure.UpdateProductCost, _
                                                                    typConnection)

            End If

            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Inserts VALLATRO_Procedure
    ''' </summary>
    ''' <param name="typVALLATRO_Procedure">Entity to be inserted</param>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="bWithinTxn">If this is True, then it is an inner Txn within an outer Txn.
    ''' The default value is False, so If no value is passed, the sub acts as False</param>
    ''' <returns>True or False. True if insert was successful, False if insert was not successful</returns>
    Public Shared Function InsertVALLATRO_Procedure(ByVal typVALLATRO_Procedure As cls_VALLATRO_Procedure,
                                        ByVal typConnection As IConnectionVars,
                                        Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Dim strSQL As String = ""
        Dim typVALLATRO_Procedure_Hist As New cls_VALLATRO_ProcedureHistory
        Dim dtsData As DataSet

        Try

            ' This check looks for any procedure of the formula, whatever its active flag. The
            ' first procedure of a formula always becomes the default without a prompt.
            strSQL &= "SELECT TOP 1 ID FROM VALLATRO_Procedure" &
                     " WHERE FormulaID = " & typVALLATRO_Procedure.FormulaID
            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    'Database error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    'No procedure exists yet for the formula, so this one is the default
                    typVALLATRO_Procedure.DefaultEntry = YesNoType.Yes

                Case TrueFalseErrorType.False
                    'Other procedures exist, so ask whether this one should become the default
                    If typConnection.chlHandler.MLMsg_Handler("clsProcedure_1", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        typVALLATRO_Procedure.DefaultEntry = YesNoType.Yes
                    Else
                        typVALLATRO_Procedure.DefaultEntry = YesNoType.No
                    End If

            End Select

            ' Everything goes to the server as one script: declare @IssueNo, optionally clear
            ' the other defaults, work out the next issue number, then insert. The issue
            ' number is therefore read on the server at the moment the insert runs.
            strSQL = "DECLARE @IssueNo AS Int " & Chr(13) & Chr(10)

            If typVALLATRO_Procedure.DefaultEntry = YesNoType.Yes Then
                'Set Other Default flags to 00
                strSQL = strSQL & "UPDATE VALLATRO_Procedure" &
                          " SET DefaultEntry = 0" &
                          " WHERE FormulaID = " & typVALLATRO_Procedure.FormulaID & Chr(13) & Chr(10)
            End If

            ' The subquery yields the next issue number for the formula, not the largest. No
            ' separator is added before the insert text because GetSQL_Insert_VALLATRO_Procedure
            ' starts its text with a space.
            strSQL = strSQL & "SET @IssueNo = (" & GetSQL_LargestIssue(typVALLATRO_Procedure, typConnection) & ")"

            strSQL = strSQL & clsProcedure.GetSQL_Insert_VALLATRO_Procedure(typVALLATRO_Procedure, "@IssueNo", typConnection)

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            bSuccess = typConnection.dbcConnector.ExecSQL(strSQL)

            If bSuccess Then
                ' Identity is read straight after the insert batch and before any other
                ' statement, so it holds the new procedure's key. Lines, finished products and
                ' the history entry all depend on the ID being set here.
                typVALLATRO_Procedure.ID = typConnection.dbcConnector.Identity
                bSuccess = clsProcedureLine.SaveProcedureLines(typVALLATRO_Procedure, typConnection)
            End If

            If bSuccess Then
                bSuccess = clsProcedureFinProduct.SaveProcedureFinProducts(typVALLATRO_Procedure, typConnection)
            End If

            If bSuccess Then

                'Add entry to procedure history table for the procedure insertion
                typVALLATRO_Procedure_Hist.ProcedureID = typVALLATRO_Procedure.ID
                typVALLATRO_Procedure_Hist.Action = eProcedureHistoryAction.Create
                typVALLATRO_Procedure_Hist.UserID = typConnection.chlHandler.UserID
                typVALLATRO_Procedure_Hist.LogWhen = Now()

                'Writes the information into the procedure history table. The procedure history table holds details of all updates and insertions carried out on the procedure table
                strSQL = clsProcedureHistory.GetSQL_Insert_VALLATRO_ProcedureHistory(typVALLATRO_Procedure_Hist, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            End If

            ' MakeOldInactive deactivates the row in _OriginalID. GetVALLATRO_Procedure fills that
            ' field only when the loaded procedure already has batch cards. The step runs
            ' inside the same transaction as the insert, so a failure undoes the insert as
            ' well.
            If bSuccess And typVALLATRO_Procedure._MakeOldInactive Then
                bSuccess = clsProcedure.MakeOldInactive(typVALLATRO_Procedure, typConnection)
            End If

            If bSuccess Then
                bSuccess = clsUpdateProductCosts.UpdateProductCosts(typVALLATRO_Procedure.UpdateProductCost, _
                                                                    typConnection)

            End If

            ' Commit or rollback happens only when this method opened the transaction itself.
            ' Inside an outer transaction the outcome is reported only through the return
            ' value.
            If Not bWithinTxn Then
                If bSuccess Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction
                End If
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                End If
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 exError,
                                                 MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Generates the Insert SQL for the VALLATRO_Procedure
    ''' </summary>
    ''' <param name="typVALLATRO_Procedure">The object that must be inserted</param>
    ''' <param name="sIssueNoSQL">The string that generates the issue number for the procedure</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <returns>SQL that will perform the required insert if it is successful</returns>
    Public Shared Function GetSQL_Insert_VALLATRO_Procedure(ByVal typVALLATRO_Procedure As cls_VALLATRO_Procedure, _
                                                ByVal sIssueNoSQL As String, _
                                                ByVal typConnection As IConnectionVars) As String

        ' sIssueNoSQL is inserted unquoted, so it may be a variable such as @IssueNo or a
        ' literal number. LastUpdated uses the server's getdate(). LastUpdatedByID is the
        ' current user, not the entity's own value.
        Dim strSQL As String = ""

        Try

            With typVALLATRO_Procedure

                strSQL = " INSERT INTO [VALLATRO_Procedure] "
                strSQL &= " ( "
                strSQL &= "  [FormulaID] "
                strSQL &= ", [DefaultEntry] "
                strSQL &= ", [IssueNo] "
                strSQL &= ", [WarehouseID] "
                strSQL &= ", [FGWarehouseID] "
                strSQL &= ", [Notes] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [Active] "
                strSQL &= ", [Hours] "
                strSQL &= ", [OverheadHours] "
                strSQL &= ", [LastUpdatedByID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .FormulaID
                strSQL &= ", " & CInt(.DefaultEntry)
                strSQL &= ", " & sIssueNoSQL
                strSQL &= ", " & .WarehouseID
                strSQL &= ", " & .FGWarehouseID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", getdate() "
                strSQL &= ", " & CInt(.Active)
                strSQL &= ", " & .Hours
                strSQL &= ", " & .OverheadHours
                strSQL &= ", " & typConnection.chlHandler.UserID
                strSQL &= " ) "

            End With

        Catch exError As Exception
            ' On failure the text returned is a logging call rather than a half-built insert.
            ' A caller that concatenates it still gets a statement that runs.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Generates the Update SQL for the VALLATRO_Procedure
    ''' </summary>
    ''' <param name="typVALLATRO_Procedure">The object that must be updated</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <returns>SQL that will update the records if it is successful</returns>
    Public Shared Function GetSQL_Update_VALLATRO_Procedure(ByVal typVALLATRO_Procedure As cls_VALLATRO_Procedure, _
                                        ByVal typConnection As IConnectionVars) As String

        ' LastUpdated and LastUpdatedByID come from the server clock and the current user.
        ' They are never taken from the entity.
        Dim strSQL As String = ""

        Try

            With typVALLATRO_Procedure

                strSQL = " UPDATE [VALLATRO_Procedure] "
                strSQL &= " SET "
                strSQL &= "  [FormulaID] = " & .FormulaID
                strSQL &= ", [DefaultEntry] = " & CInt(.DefaultEntry)
                strSQL &= ", [IssueNo] = " & .IssueNo
                strSQL &= ", [WarehouseID] = " & .WarehouseID
                strSQL &= ", [FGWarehouseID] = " & .FGWarehouseID
                strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [Active] = " & CInt(.Active)
                strSQL &= ", [Hours] = " & .Hours
                strSQL &= ", [OverheadHours] = " & .OverheadHours
                strSQL &= ", [LastUpdatedByID] = " & typConnection.chlHandler.UserID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With

        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

#End Region

#Region "Delete Procedure"

    ''' <summary>
    ''' Generates the Delete SQL for the VALLATRO_Procedure
    ''' </summary>
    ''' <param name="typVALLATRO_Procedure">The object that must be deleted</param>
    ''' <param name="typConnection">The Connection Variables Object</param>
    ''' <returns>SQL that will delete the record if it is successful</returns>
    Public Shared Function GetSQL_Delete_VALLATRO_Procedure(ByVal typVALLATRO_Procedure As cls_VALLATRO_Procedure, _
                                        ByVal typConnection As IConnectionVars) As String

        ' Only the VALLATRO_Procedure row is deleted. The procedure's lines and finished products
        ' are not touched by this SQL.
        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [VALLATRO_Procedure] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typVALLATRO_Procedure.ID

        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function
#End Region

#Region "Get Procedure"

    ''' <summary>
    ''' Generates the Select SQL for the VALLATRO_Procedure
    ''' </summary>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <returns>SQL that will fetch the record details</returns>
    Public Shared Function GetSQL_VALLATRO_Procedure(ByVal typConnection As IConnectionVars,
                                         Optional ByVal sCondition As String = "") As String

        ' sCondition is appended verbatim after the FROM clause, which ends with a space. It
        ' must start with WHERE or another valid clause. The column list must keep the names
        ' that Populate_VALLATRO_Procedure reads.
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [FormulaID] "
            strSQL &= ", [DefaultEntry] "
            strSQL &= ", [IssueNo] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [FGWarehouseID] "
            strSQL &= ", [Notes] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [Active] "
            strSQL &= ", [Hours] "
            strSQL &= ", [OverheadHours] "
            strSQL &= ", [LastUpdatedByID] "
            strSQL &= " FROM [VALLATRO_Procedure] "
            strSQL &= sCondition

        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Generates part of the insert script for a new procedure to get the correct issue no.
    ''' </summary>
    ''' <param name="typProcedure">The object that will be inserted</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <returns>SQL that will get the largest issue number for the formula whose procedure is being created</returns>
    Public Shared Function GetSQL_LargestIssue(ByVal typProcedure As cls_VALLATRO_Procedure, _
                                                ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            ' For a formula whose issues are 1, 2 and 4 this yields 5. A formula with no
            ' procedures yields 1, because MAX returns NULL over no rows. Only the formula's
            ' own procedures are counted.
            strSQL = " SELECT CASE WHEN MAX(IssueNo) IS NULL THEN " & Chr(13) & Chr(10)
            strSQL &= "   1 " & Chr(13) & Chr(10)
            strSQL &= " ELSE " & Chr(13) & Chr(10)
            strSQL &= "   MAX(IssueNo) + 1 " & Chr(13) & Chr(10)
            strSQL &= " END AS IssueNo " & Chr(13) & Chr(10)
            strSQL &= " FROM " & Chr(13) & Chr(10)
            strSQL &= " VALLATRO_Procedure " & Chr(13) & Chr(10)
            strSQL &= " WHERE FormulaID = " & typProcedure.FormulaID & Chr(13) & Chr(10)

        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Gets the Insert SQL for a procedure that already exists
    ''' </summary>
    ''' <param name="lFormulaID">The new formula ID for the procedure</param>
    ''' <param name="lProcedureID">The ID of the procedure to be copied</param>
    ''' <param name="bCopyExistDefault">Whether or not to copy the default flag too</param>
    ''' <param name="typConnection">The connection object for the current connection</param>
    ''' <returns>SQL that will insert a new procedure into the database</returns>
    Public Shared Function GetSQL_CopyExistProcedure(ByVal lFormulaID As Long, _
                                                        ByVal lProcedureID As Long, _
                                                        ByVal bCopyExistDefault As Boolean, _
                                                        ByVal typConnection As IConnectionVars) As String
        ' The script refers to @IssueNo without declaring it. The caller must declare and set
        ' it earlier in the same batch. Active is always written as Yes. DefaultEntry is
        ' copied from the source only when bCopyExistDefault is True, and is forced to Yes
        ' otherwise. The defaults of other procedures are not cleared here.
        Dim strSQL As String = ""

        Try
            strSQL &= "INSERT INTO VALLATRO_Procedure("
            strSQL &= "  [FormulaID] "
            strSQL &= ", [DefaultEntry] "
            strSQL &= ", [IssueNo] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [FGWarehouseID] "
            strSQL &= ", [Notes] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [Active] "
            strSQL &= ", [Hours] "
            strSQL &= ", [OverheadHours] "
            strSQL &= ", [LastUpdatedByID] "
            strSQL &= " ) " & vbCrLf
            strSQL &= " SELECT "
            strSQL &= "  " & lFormulaID
            If bCopyExistDefault Then
                strSQL &= ", [DefaultEntry] "
            Else
                strSQL &= ", " & CInt(YesNoType.Yes)
            End If
            strSQL &= ", @IssueNo "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [FGWarehouseID] "
            strSQL &= ", [Notes] "
            ' LastUpdated takes the client clock through Date2SQL(Now). The insert and update
            ' builders use the server's getdate() instead.
            strSQL &= ", " & typConnection.dbcConnector.Date2SQL(Now)
            strSQL &= ", " & CInt(YesNoType.Yes)
            strSQL &= ", [Hours] "
            strSQL &= ", [OverheadHours] "
            strSQL &= ", " & typConnection.chlHandler.UserID
            strSQL &= " FROM VALLATRO_Procedure WHERE ID = " & lProcedureID & vbCrLf

        Catch exError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Copies all procedures, procedure lines and associated batch
    ''' cards from the exists procedure to the new procedure
    ''' </summary>
    ''' <param name="typFormula">The formula whose procedure we want to copy</param>
    ''' <returns>True or False. True if copy was successful, False if copy was not successful</returns>
    Public Shared Function CopyProcedure(ByVal typFormula As cls_VALLATRO_Formula, _
                                            ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean
        Dim strSQL As String = ""
        Dim typProcedure As New cls_VALLATRO_Procedure
        Dim lProID As Long
        Dim dtsProcedure As DataSet

        Try

            'Need to get all procedures associated with the selected old formula
            'And then add them under the selected new formula
            If typFormula._ExistProcedureID = 0 Then
                'No procedure
                Return True
            End If

            typProcedure.FormulaID = typFormula.ID

            ' _ExistProcedureID 0 means there is nothing to copy. -1 means copy every active
            ' procedure of _OriginalID and keep each one's own default flag. Any other value
            ' copies that single procedure and marks the copy as the default.
            If typFormula._ExistProcedureID = -1 Then
                'There are allowed to be multiple existing procedures, we pick the active ones
                strSQL = "SELECT ID FROM VALLATRO_Procedure WHERE FormulaID = " & typFormula._OriginalID
                strSQL &= " AND VALLATRO_Procedure.Active = " & YesNoType.Yes

                dtsProcedure = typConnection.dbcConnector.GetDataSet(strSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsProcedure) = TrueFalseErrorType.Error Then
                    Return False
                End If

                For lProID = 0 To dtsProcedure.Tables(0).Rows.Count - 1
                    'Create Procedure
                    strSQL = " DECLARE @IssueNo AS Int "
                    strSQL &= " DECLARE @ProcedureID as bigint "
                    ' @IssueNo is recalculated from the database on every pass, so each copied
                    ' procedure takes the number after the one inserted before it. If the new
                    ' formula has no procedures, three copies get 1, 2 and 3. FormulaID was
                    ' set to the new formula above, so the numbering counts only the new
                    ' formula's procedures.
                    strSQL &= " SET @IssueNo = (" & GetSQL_LargestIssue(typProcedure, typConnection) & ")"
                    strSQL &= clsProcedure.GetSQL_CopyExistProcedure(typFormula.ID, _
                                                                    dtsProcedure.Tables(0).Rows(lProID).Item("ID"), _
                                                                    True, _
                                                                    typConnection)
                    ' @@IDENTITY is captured right after the procedure insert, before the line
                    ' and finished-product inserts later in this batch can change it.
                    strSQL &= vbCrLf & " SET @ProcedureID = @@IDENTITY " & vbCrLf

                    'Procedure lines
                    strSQL &= clsProcedureLine.GetSQL_CopyProcedureLines(dtsProcedure.Tables(0).Rows(lProID).Item("ID"), typConnection)

                    'Procedure Out Prods
                    strSQL &= clsProcedureFinProduct.GetSQL_CopyProcedureFinProduct(dtsProcedure.Tables(0).Rows(lProID).Item("ID"), _
                                                                                    typConnection)

                    ' Each procedure is copied in its own ExecTransaction call, and no
                    ' transaction is begun here. Whatever transaction the caller has open
                    ' decides what a failure part-way through the loop undoes.
                    bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

                    If Not bSuccess Then
                        Return False
                    End If

                Next
            Else
                'Create Procedure
                strSQL = " DECLARE @IssueNo AS Int "
                strSQL &= " DECLARE @ProcedureID as bigint "
                strSQL &= " SET @IssueNo = (" & GetSQL_LargestIssue(typProcedure, typConnection) & ")"
                strSQL &= clsProcedure.GetSQL_CopyExistProcedure(typFormula.ID, _
                                                                typFormula._ExistProcedureID, _
                                                                False, _
                                                                typConnection)
                strSQL &= vbCrLf & " SET @ProcedureID = @@IDENTITY " & vbCrLf

                'Procedure lines
                strSQL &= clsProcedureLine.GetSQL_CopyProcedureLines(typFormula._ExistProcedureID, typConnection)

                'Procedure Out Prods
                strSQL &= clsProcedureFinProduct.GetSQL_CopyProcedureFinProduct(typFormula._ExistProcedureID, _
                                                                                typConnection)

                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function

    ''' <summary>
    ''' Gets the VALLATRO_Procedure for the specified procedure ID and all the child entities for that procedure
    ''' </summary>
    ''' <param name="lVALLATRO_ProcedureID">The ID for the procedure</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <param name="bHeaderOnly">If the whole tree of objects is required, then we default to false, if
    ''' just the header of the Procedure is required then we set to true.</param>
    ''' <returns>The Procedure entity for the specified procedure ID or an empty Procedure entity
    ''' returned</returns>
    Public Shared Function GetVALLATRO_Procedure(ByVal lVALLATRO_ProcedureID As Long, _
                                            ByVal typConnection As IConnectionVars, _
                                            Optional ByVal bHeaderOnly As Boolean = False) As cls_VALLATRO_Procedure
        ' Returns an unfilled entity when the ID is not found.
        Dim typVALLATRO_Procedure As New cls_VALLATRO_Procedure
        Try

            typVALLATRO_Procedure = GetVALLATRO_Procedure(" WHERE [ID] = " & _
                                                lVALLATRO_ProcedureID, _
                                                typConnection, bHeaderOnly)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                exError, _
                                                MsgBoxStyle.Critical)
        End Try
        Return typVALLATRO_Procedure
    End Function

    ''' <summary>
    ''' Gets the Procedure entity for the specified procedure search parameter.
    ''' Checks if the Procedure is available in the Cache. If not, get from the database and add to the Cache
    ''' </summary>
    ''' <param name="sSearchClause">The WHERE condition that helps search for the Procedure entity in the database if not found in the Cache</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <param name="bHeaderOnlyIgnoredAlwaysLoadsAll">Indicates whether only the header of the Procedure is to be searched or the whole Procedure</param>
    ''' <returns>The required Procedure object, which is either found from the Cache or fetched from the database</returns>
    Public Shared Function GetVALLATRO_Procedure_Cached(ByVal sSearchClause As String, _
                                                    ByVal typConnection As IConnectionVars, _
                                                    Optional ByVal bHeaderOnlyIgnoredAlwaysLoadsAll As Boolean = False) As cls_VALLATRO_Procedure

        ' The key is the exact clause text, so clauses that differ only in spacing or case are
        ' cached separately. A clause that matched nothing caches an empty entity too. Entries
        ' stay until ClearProcedureCache runs. The optional flag is never read, and the full
        ' tree is always loaded.
        Try

            ' ClearProcedureCache sets the dictionary to Nothing, so it is recreated on first
            ' use after a clear.
            If dicCachedProcedure Is Nothing Then
                dicCachedProcedure = New Dictionary(Of String, cls_VALLATRO_Procedure)
            End If

            If dicCachedProcedure.Keys.Contains(sSearchClause) Then
                'Found in Cache
                Return dicCachedProcedure(sSearchClause)
            Else
                'Not found in Cache - fetch using regular call and add it to the Cache
                dicCachedProcedure.Add(sSearchClause, GetVALLATRO_Procedure(sSearchClause, typConnection, False))
                Return dicCachedProcedure(sSearchClause)
            End If

        Catch exError As Exception
            ' After an exception the function ends without a value and returns Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                exError, _
                                                MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Clears the Procedure Cache
    ''' </summary>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <returns>True or False. True if Cache is cleared successfully, False otherwise</returns>
    Public Shared Function ClearProcedureCache(ByVal typConnection As IConnectionVars) As Boolean
        ' Returns True even when the cache was already empty.
        Try

            If dicCachedProcedure IsNot Nothing Then
                dicCachedProcedure.Clear()
                dicCachedProcedure = Nothing
            End If
            Return True

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                exError, _
                                                MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Gets the VALLATRO_Procedure details for the search parameter entered
    ''' </summary>
    ''' <param name="sSearchClause">The WHERE condition that helps search for the Procedure entity in the database</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <param name="bHeaderOnly">If the whole tree of objects is required, then we default to false, if
    ''' just the header of the Procedure is required then we set to true.</param>
    ''' <returns>The populated Procedure object, which is fetched from the database</returns>
    Public Shared Function GetVALLATRO_Procedure(ByVal sSearchClause As String, _
                                             ByVal typConnection As IConnectionVars, _
                                             Optional ByVal bHeaderOnly As Boolean = False) As cls_VALLATRO_Procedure

        Dim typVALLATRO_Procedure As New cls_VALLATRO_Procedure
        Dim strSQL As String = ""
        Dim dtsData As DataSet

        Try

            ' The clause is appended as it is. Only the first row returned is populated when
            ' the clause matches several rows.
            strSQL = GetSQL_VALLATRO_Procedure(typConnection, sSearchClause)
            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
            typVALLATRO_Procedure = clsProcedure.Populate_VALLATRO_Procedure(dtsData, typConnection)

            ' Populate_VALLATRO_Procedure leaves FormulaID at its default when no row is found. A
            ' value above 0 therefore doubles as the found test, and empty results skip the
            ' child loads.
            If typVALLATRO_Procedure.FormulaID > 0 And Not bHeaderOnly Then
                typVALLATRO_Procedure.Formula = clsFormula.GetVALLATRO_Formula("WHERE ID = " & typVALLATRO_Procedure.FormulaID, typConnection, False, False, False)

                'Check to see if the procedure has results for any batches before it was changed, in which case the
                'suffix of the batch code should then be that of the original production card

                strSQL = "SELECT TOP 1 * FROM VALLATRO_BatchCard WHERE ProcedureID = " & typVALLATRO_Procedure.ID
                dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                    Case TrueFalseErrorType.False
                        ' These three fields mark the procedure as already used by batch
                        ' cards. InsertVALLATRO_Procedure later reads _OriginalID when it
                        ' deactivates the old procedure.
                        typVALLATRO_Procedure._UsedInBatchCard = True
                        typVALLATRO_Procedure._OriginalID = typVALLATRO_Procedure.ID
                        typVALLATRO_Procedure._OriginalIssueNo = typVALLATRO_Procedure.IssueNo
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                        typConnection.dbcConnector.GetErrorException, _
                                                        MsgBoxStyle.Critical)
                End Select


            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return typVALLATRO_Procedure


    End Function

    ''' <summary>
    ''' Make the selected procedure the Default, and deflag the others
    ''' </summary>
    ''' <param name="lProcedureID">The ID of the procedure</param>
    ''' <param name="typConnection">Connection Object</param>
    ''' <returns>True or False</returns>
    Public Shared Function MakeProcedureDefault(ByVal lProcedureID As Long,
                                                ByVal lFormulaID As Long,
                                                ByVal typConnection As IConnectionVars) As Boolean
        ' Only active procedures may become the default. If no row is found the check is
        ' passed over and the update still runs.
        Dim bSuccess As Boolean
        Dim sSQL As String

        sSQL = ""

        Try

            'Make sure that the procedure is active, and/or
            'will remain active if it's current flags are modified.
            'The form edit restrictions should not allow the
            'user to arrive here.
            sSQL = " SELECT Active" & _
                    " FROM VALLATRO_Procedure" & _
                    " WHERE ID = " & lProcedureID
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case TrueFalseErrorType.Error
                    'Database error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.False
                    ' The Active column is compared against YesNoType.No, so any other stored
                    ' value counts as active.
                    If dtsData.Tables(0).Rows(0)("Active") = YesNoType.No Then
                        'Inactive procedures should not be default
                        typConnection.chlHandler.MLMsg_Handler("clsProcedure_3", MsgBoxStyle.Exclamation)
                        Return False
                    End If

                Case Else
                    'No rows returned.
                    'This should not be happening at all, the caller
                    'should have checked & not allowed this.

            End Select

            'Reset the default flag on any other procedures for
            'that formula, and set this one as default
            sSQL = "UPDATE VALLATRO_Procedure" & _
                    " SET DefaultEntry = 0" & _
                    " WHERE FormulaID = " & lFormulaID & _
                    Chr(13) & Chr(10) & _
                    " UPDATE VALLATRO_Procedure" & _
                    " SET DefaultEntry = 1" & _
                    " WHERE ID = " & lProcedureID

            bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function


    ''' <summary>
    ''' Make the selected procedure active or inactive
    ''' </summary>
    ''' <param name="lProcedureID">The ID of the procedure</param>
    ''' <param name="typConnection">Connection Object</param>
    ''' <returns>True or False</returns>
    Public Shared Function SetProcedureActiveFlag(ByVal lProcedureID As Long,
                                                  ByVal lFormulaID As Long,
                                                  ByVal iDefaultEntry As Integer,
                                                  ByVal bActive As Boolean,
                                                  ByVal typConnection As IConnectionVars) As Boolean
        ' iDefaultEntry comes from the caller and is not re-read from the database. Activating
        ' skips all checks. Deactivating the default is refused while another active procedure
        ' exists for the formula.
        Dim bSuccess As Boolean
        Dim sSQL As String
        Dim OnOff As YesNoType

        sSQL = ""

        Try

            If bActive Then

                'Make active
                OnOff = YesNoType.Yes

            Else

                'Make inactive
                OnOff = YesNoType.No
                If iDefaultEntry = 1 Then

                    'The procedure is currently marked as the default proc for the formula,
                    'so check for other active procedures of that formula

                    sSQL = "SELECT TOP 1 ID" &
                           " FROM VALLATRO_Procedure" &
                           " WHERE FormulaID = " & lFormulaID
                    sSQL = sSQL & " AND Active = " & YesNoType.Yes
                    sSQL = sSQL & " AND ID <> " & lProcedureID


                    Select Case typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(sSQL))
                        Case TrueFalseErrorType.Error
                            'Database error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                                 typConnection.dbcConnector.GetErrorException,
                                                                 MsgBoxStyle.Critical)
                            Return False

                        Case TrueFalseErrorType.False
                            'Another active procedure was found, so the default can't be made inactive
                            typConnection.chlHandler.MLMsg_Handler("clsProcedure_2", MsgBoxStyle.Exclamation)
                            Return False

                        Case Else
                            'No other active procedure found, so can proceed
                    End Select
                End If

            End If

            'Do the update
            sSQL = sSQL &
                    " UPDATE VALLATRO_Procedure" &
                    " SET Active = " & OnOff &
                    " WHERE ID = " & lProcedureID
            bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 exError,
                                                 MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Gets the largest issue number for the procedure
    ''' </summary>
    ''' <param name="typProcedure">The object that will be inserted</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <returns>The largest issue number</returns>
    Public Shared Function GetLargestIssue(ByVal typProcedure As cls_VALLATRO_Procedure, _
                                                ByVal typConnection As IConnectionVars) As Integer
        ' The value returned is the next free issue number, not the largest one in use. It is
        ' 0 after a database error or an exception, because the function then ends without a
        ' value.
        Dim strSQL As String = ""
        Dim dtsData As DataSet

        Try

            strSQL = GetSQL_LargestIssue(typProcedure, typConnection)
            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case TrueFalseErrorType.Error
                    'Database error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                    Return 0

                Case TrueFalseErrorType.False

                    Return dtsData.Tables(0).Rows(0).Item("IssueNo")

                Case Else
                    'No rows returned
            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                exError, _
                                                MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Makes the old procedure inactive 
    ''' </summary>
    ''' <param name="typProcedure">The object that must be made unactive</param>
    ''' <param name="typConnection">Connection Variables Object</param>
    ''' <returns>True or False</returns>
    Public Shared Function MakeOldInactive(ByVal typProcedure As cls_VALLATRO_Procedure, _
                                                ByVal typConnection As IConnectionVars) As Boolean
        ' The row changed is _OriginalID, not ID, so inserting a new issue deactivates the
        ' procedure it replaces. The update runs through ExecTransaction inside the caller's
        ' transaction. The function returns False after an exception.
        Dim strSQL As String = ""

        Try

            strSQL = " UPDATE VALLATRO_Procedure SET Active = "
            strSQL = strSQL & 0
            strSQL = strSQL & " WHERE ID = "
            strSQL = strSQL & typProcedure._OriginalID
            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                               exError, _
                                               MsgBoxStyle.Critical)
        End Try


    End Function

#End Region

#Region "Get Details"


    ''' <summary>
    ''' Gets the Procedure ID, Formula ID, Formula Code, Formula Description, Procedure Issue No
    ''' </summary>
    ''' <param name="lID">Return the ID</param>
    ''' <param name="sCode">Return the issue no. or the formula code</param>
    ''' <param name="sDescription">Return the formula description, or empty when searching by issue no.</param>
    ''' <param name="sSearch1">Formula ID that limits the search, when greater than 0</param>
    ''' <param name="sSearch2">1 to search by issue no., otherwise by formula code</param>
    ''' <param name="eSearch">Whether we are searching by code/partcode/origdescription or ID</param>
    ''' <param name="chlHandler">The current Handler object</param>
    ''' <returns>True if the detail item is found or double-clicked on the grid</returns>
    Public Function GetDetails(ByRef lID As Long, _
                                ByRef sCode As String, _
                                ByRef sDescription As String, _
                                ByVal sSearch1 As String, _
                                ByVal sSearch2 As String, _
                                ByVal eSearch As eSearchField, _
                                ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        ' An empty code search returns False without querying. A result is written back only
        ' when exactly one row matches. Several matches return False and leave the outputs
        ' unchanged.
        Dim strSQL As String = ""
        Dim dsData As DataSet

        Try
            ' When searching by ID, lID is the key and sCode is ignored.
            If eSearch = eSearchField.Code And sCode = "" Then
                Return False
            End If

            strSQL &= " SELECT "
            strSQL &= "    VALLATRO_Procedure.[ID] "
            strSQL &= "  , VALLATRO_Procedure.[IssueNo] "
            strSQL &= "  , VALLATRO_Procedure.FormulaID "
            strSQL &= "  , VALLATRO_Formula.Code "
            strSQL &= "  , VALLATRO_Formula.Description "
            strSQL &= " FROM "
            strSQL &= "   [VALLATRO_Procedure] "
            strSQL &= "   LEFT JOIN [VALLATRO_Formula] ON [VALLATRO_Formula].[ID] = [VALLATRO_Procedure].[FormulaID] "

            If eSearch = eSearchField.ID Then
                strSQL &= " WHERE [VALLATRO_Procedure].[ID] = " & lID
            Else

                strSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' sSearch2 = 1 matches on the issue number and returns an empty
                        ' description. Any other value matches on the formula code.
                        If Val(sSearch2) = 1 Then
                            strSQL &= " [IssueNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                        Else
                            strSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                        End If
                    Case eSearchField.Description
                        ' A description search adds a condition that matches no procedure, so
                        ' it always returns False.
                        strSQL &= " [VALLATRO_Procedure].[ID] = 0 " 'Single searching not used, only links to documents
                End Select

                If Val(sSearch1) > 0 Then
                    ' Val and Str turn sSearch1 into a number first. Non-numeric text becomes
                    ' 0 and the formula filter is left out.
                    strSQL &= " AND FormulaID = " & Str(Val(sSearch1))
                End If
            End If

            dsData = chlHandler.DatabaseObject.GetDataSet(strSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            chlHandler.DatabaseObject.GetErrorException, _
                                           MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False

                    If dsData.Tables(0).Rows.Count > 1 Then
                        'There is more than one row returned by the search
                        'so we don't allow the text to be populated with the 
                        'first row
                        Return False
                    End If

                    If Val(sSearch2) = 1 Then
                        ' ToString keeps the output as text whatever the column's type.
                        sCode = dsData.Tables(0).Rows(0).Item("IssueNo").ToString()
                        sDescription = ""
                    Else
                        sCode = dsData.Tables(0).Rows(0).Item("Code").ToString()
                        sDescription = dsData.Tables(0).Rows(0).Item("Description").ToString()
                    End If
                    lID = dsData.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select

        Catch exError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                    exError, _
                                    MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function

#End Region

#Region "Populate Wastage Dataview"

    ''' <summary>
    ''' If the formula has no wastage table, the view is returned as it is, with no default rows
    ''' added. After an exception the function returns Nothing.
    ''' </summary>
    Public Shared Function PopulateWastageDataView(ByVal hstIncomingFormulaLines As Hashtable, _
                                            ByVal lFormulaID As Long, _
                                            ByVal typFinProducts As DataView, _
                                            ByVal typConnection As IConnectionVars, _
                                            Optional ByVal dDefaultWastageAmount As Decimal = 0) As DataView

        Try

            Dim typVALLATRO_FormulaLine As New cls_VALLATRO_FormulaLine
            Dim dtvWastage As New DataView
            dtvWastage = clsVALLATRO_Wastage.GetVALLATRO_WastageLinesForFormula(lFormulaID, typConnection)

            'Check if no wastage record exists for the formula
            If dtvWastage.Table Is Nothing Then
                Return dtvWastage
            End If

            'Check Formulas added on the current form for matching wastage records
            'In this case, there is no wastage information in the database, but 
            'the default wastage amount is populated

            Dim drwFinProd As DataRow = Nothing
            ' The view itself is walked, so its RowFilter and Sort apply and deleted rows
            ' are skipped.
            For Each drvFinProd As DataRowView In typFinProducts
                drwFinProd = drvFinProd.Row

                InsertWastageRowIntoDataView(hstIncomingFormulaLines, _
                                                drwFinProd.Item("ProductID"), _
                                                typVALLATRO_FormulaLine, _
                                                dtvWastage, _
                                                typConnection, _
                                                dDefaultWastageAmount)

            Next

            Return dtvWastage

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                exError, _
                                                MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' The typFormLine argument is overwritten on every pass, so the value passed in is never
    ''' used. Added formulas and lines without a FormulaID are only written to the debug output.
    ''' </summary>
    Public Shared Sub InsertWastageRowIntoDataView(ByVal hstIncomingFormulaLines As Hashtable, _
                                                    ByVal lFinishedProductID As Long, _
                                                    ByVal typFormLine As cls_VALLATRO_FormulaLine, _
                                                    ByVal dtvWastage As DataView, _
                                                    ByVal typConnection As IConnectionVars, _
                                                    Optional ByVal dDefaultWastageAmount As Decimal = 0)

        Try

            Dim typVALLATRO_FormulaLine_DE As DictionaryEntry
            Dim sFilter As String = ""

            'Insert row into wastage table based on added formulas
            For Each typVALLATRO_FormulaLine_DE In hstIncomingFormulaLines

                typFormLine = typVALLATRO_FormulaLine_DE.Value

                If typFormLine._IsAddedFormula Then

                    clsCommonFunctions.DebugWriteline(typFormLine.ProductID)

                ElseIf typFormLine.FormulaID > 0 Then
                    Dim typVALLATRO_WastageLine As New cls_VALLATRO_Wastage
                    typVALLATRO_WastageLine.ProductID = typFormLine.ProductID
                    typVALLATRO_WastageLine.FormulaLineID = typFormLine.ID
                    typVALLATRO_WastageLine.FormulaID = typFormLine.FormulaID
                    typVALLATRO_WastageLine.FinishedProductID = lFinishedProductID
                    ' A new row starts at the default wastage amount passed in, which is 0
                    ' when none is given.
                    typVALLATRO_WastageLine.Wastage = dDefaultWastageAmount
                    'get the target amt and target uom of the formula line
                    typVALLATRO_WastageLine.TargetAmount = typFormLine._dTargetAmount
                    typVALLATRO_WastageLine.TargetUOMID = typFormLine._lTargetUOMID

                    ' Only numbers go into the filter, so no quoting is needed. FormulaID,
                    ' FormulaLineID and FinishedProductID together identify one wastage row,
                    ' which keeps a second row for the same key from being added.
                    sFilter = " FormulaID = " & typFormLine.FormulaID.ToString & _
                                " AND FormulaLineID = " & typFormLine.ID
                    sFilter = sFilter & " AND FinishedProductID = " & lFinishedProductID

                    dtvWastage.RowFilter = sFilter
                    If dtvWastage.Count = 0 Then
                        ' The filter is cleared before the new row is created, so the view is
                        ' left unfiltered for the caller.
                        dtvWastage.RowFilter = ""
                        clsVALLATRO_Wastage.CreateNewWastageDVRow(dtvWastage, _
                                                         typVALLATRO_WastageLine, _
                                                         typFormLine, _
                                                         typConnection)
                    Else
                        'Wastage record exists
                        dtvWastage.RowFilter = ""
                        typVALLATRO_WastageLine.Wastage = dtvWastage.Item(0)("Wastage")
                    End If
                Else
                    clsCommonFunctions.DebugWriteline(typFormLine.FormulaID)

                End If

            Next


        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                exError, _
                                                MsgBoxStyle.Critical)

        End Try

    End Sub


#End Region


End Class
