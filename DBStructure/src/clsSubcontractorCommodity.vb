''' <summary>
''' Maps rows of the TMS_SubcontractorCommodity table to cls_TMS_SubcontractorCommodity entities and
''' writes them back, building every SELECT, INSERT and UPDATE as a string with values concatenated
''' in. Reads go from GetSQL_TMS_SubcontractorCommodity through the connector's GetDataSet into
''' Populate_TMS_SubcontractorCommodityList, and the single-record and list getters are thin
''' wrappers over that path. Inserts and updates run inside one connector transaction together with
''' the commodity-combination save, and commit only if both succeed. The duplicate and
''' preferred-carrier checks and GetSupportedSubcontractors reuse the same SELECT with their own
''' WHERE clauses. Every method reports failures through the connection's chlHandler instead of
''' throwing, so callers only ever see default results.
''' </summary>
Public Class clsSubcontractorCommodity

    Public Shared Function Populate_TMS_SubcontractorCommodityList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_SubcontractorCommodity)
        ' The list is created before the Try, so every exit path returns a list, never Nothing,
        ' even when the dataset is empty or errors out.
        Dim lstList As New List(Of cls_TMS_SubcontractorCommodity)
        Dim TrueFalseError As LANTAVIA.Enums.TrueFalseErrorType

        Try
            ' The code treats True as "no rows", False as "has rows" and Error as a connector
            ' failure, which is reported from GetErrorException rather than from an exception.
            TrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If TrueFalseError <> LANTAVIA.Enums.TrueFalseErrorType.Error Then
                If TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.True Then
                    Return lstList
                Else
                    ' Only the first table is read. Its column names must match the SELECT built
                    ' by GetSQL_TMS_SubcontractorCommodity.
                    For Each drNewDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_SubcontractorCommodity As New cls_TMS_SubcontractorCommodity
                        ' These conversions have no DBNull guard. A null in any of these columns
                        ' throws, and the Catch then returns only the rows added before the
                        ' failing one.
                        typTMS_SubcontractorCommodity.ID = CLng(drNewDataRow("ID"))
                        typTMS_SubcontractorCommodity.SubcontractorID = CLng(drNewDataRow("SubcontractorID"))
                        typTMS_SubcontractorCommodity.CommodityID = CLng(drNewDataRow("CommodityID"))
                        typTMS_SubcontractorCommodity.DebtorID = CLng(drNewDataRow("DebtorID"))
                        typTMS_SubcontractorCommodity.MinQuantity = CDbl(drNewDataRow("MinQuantity"))
                        typTMS_SubcontractorCommodity.MaxQuantity = CDbl(drNewDataRow("MaxQuantity"))
                        ' The flags are stored as integers and cast straight to YesNoType, the
                        ' reverse of the CInt used when writing them.
                        typTMS_SubcontractorCommodity.PreferredCarrierFlag = CType(drNewDataRow("PreferredCarrierFlag"), LANTAVIA.Enums.YesNoType)
                        typTMS_SubcontractorCommodity.Active = CType(drNewDataRow("Active"), LANTAVIA.Enums.YesNoType)
                        ' Only the two date columns are null-checked. When a date is null, the
                        ' entity keeps whatever default it was constructed with.
                        If Not IsDBNull(drNewDataRow("EnteredDate")) Then
                            typTMS_SubcontractorCommodity.EnteredDate = CDate(drNewDataRow("EnteredDate"))
                        End If
                        If Not IsDBNull(drNewDataRow("LastUpdated")) Then
                            typTMS_SubcontractorCommodity.LastUpdated = CDate(drNewDataRow("LastUpdated"))
                        End If
                        typTMS_SubcontractorCommodity.LastUserID = CLng(drNewDataRow("LastUserID"))
                        typTMS_SubcontractorCommodity.EnteredByID = CLng(drNewDataRow("EnteredByID"))
                        lstList.Add(typTMS_SubcontractorCommodity)
                    Next
                End If
            Else
                ' On a dataset error the loop never runs, so an empty list is returned, the same
                ' result as a table with no matches.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Catching here means a partly filled list can come back to callers with no sign that
            ' rows were dropped.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstList

    End Function

    Public Shared Function UpdateTMS_SubcontractorCommodity(ByVal typTMS_SubcontractorCommodity As cls_TMS_SubcontractorCommodity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' The function name doubles as the result variable, so any path that leaves early through
        ' the Catch returns False.
        UpdateTMS_SubcontractorCommodity = False

        Try
            ' The row update and the combination save share this transaction, so the rollback
            ' below undoes the row update whenever either step fails.
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String
            sSQL = GetSQL_Update_TMS_SubcontractorCommodity(typTMS_SubcontractorCommodity, typConnection)
            ' If GetSQL_Update fails, it returns an EXEC LogCriticalError string instead of an
            ' UPDATE, and that string is what gets executed here.
            UpdateTMS_SubcontractorCommodity = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateTMS_SubcontractorCommodity Then
                ' The combination save runs only after the row update succeeded, and its result
                ' replaces the running result.
                UpdateTMS_SubcontractorCommodity = clsSubcontractorCommodityCombination.SaveSubcontractorCommodityCombinatioms(typTMS_SubcontractorCommodity, typConnection)
            End If

            ' The commit result is folded into the return value, so a failed commit also triggers
            ' the rollback and error report below.
            If UpdateTMS_SubcontractorCommodity Then UpdateTMS_SubcontractorCommodity = typConnection.dbcConnector.CommitTransaction()

            ' This single check covers a failed update, a failed combination save and a failed
            ' commit, and all three report through GetErrorException.
            If Not UpdateTMS_SubcontractorCommodity Then
                ' error
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Rollback runs on exceptions too, including ones thrown before BeginTransaction
            ' completed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function InsertTMS_SubcontractorCommodity(ByVal typTMS_SubcontractorCommodity As cls_TMS_SubcontractorCommodity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        InsertTMS_SubcontractorCommodity = False

        Try
            ' The flow mirrors UpdateTMS_SubcontractorCommodity: insert, then save the
            ' combinations, then commit, all in one transaction.
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String
            sSQL = GetSQL_Insert_TMS_SubcontractorCommodity(typTMS_SubcontractorCommodity, typConnection)
            InsertTMS_SubcontractorCommodity = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertTMS_SubcontractorCommodity Then
                ' The entity passed on still holds whatever ID the caller set, because the
                ' generated key is not read back from the INSERT.
                InsertTMS_SubcontractorCommodity = clsSubcontractorCommodityCombination.SaveSubcontractorCommodityCombinatioms(typTMS_SubcontractorCommodity, typConnection)
            End If

            If InsertTMS_SubcontractorCommodity Then InsertTMS_SubcontractorCommodity = typConnection.dbcConnector.CommitTransaction()
            If Not InsertTMS_SubcontractorCommodity Then
                ' error
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The insert clears the connector's stored error after reporting it. The update
                ' path does not make this call.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_Insert_TMS_SubcontractorCommodity(ByVal typTMS_SubcontractorCommodity As cls_TMS_SubcontractorCommodity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Starting empty means a caller gets "" only if the With block is never reached.
        GetSQL_Insert_TMS_SubcontractorCommodity = ""

        Try

            With typTMS_SubcontractorCommodity

                ' ID is left out of the column list, so the table is expected to assign it.
                GetSQL_Insert_TMS_SubcontractorCommodity = " INSERT INTO [TMS_SubcontractorCommodity] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= " ( "
                GetSQL_Insert_TMS_SubcontractorCommodity &= "  [SubcontractorID] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [CommodityID] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [DebtorID] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [MinQuantity] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [MaxQuantity] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [PreferredCarrierFlag] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [Active] "
                ' EnteredDate and LastUpdated both come from the server's GetDate(), so any dates
                ' set on the entity are ignored on insert.
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [EnteredDate] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [LastUpdated] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [LastUserID] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", [EnteredByID] "
                GetSQL_Insert_TMS_SubcontractorCommodity &= " ) "
                GetSQL_Insert_TMS_SubcontractorCommodity &= " VALUES "
                GetSQL_Insert_TMS_SubcontractorCommodity &= " ( "
                GetSQL_Insert_TMS_SubcontractorCommodity &= "  " & .SubcontractorID
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", " & .CommodityID
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", " & .DebtorID
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", " & .MinQuantity
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", " & .MaxQuantity
                ' Enums are written as their integer values, for example YesNoType.Yes becomes its
                ' numeric value, matching the CType read in Populate.
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", " & CInt(.PreferredCarrierFlag)
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", " & CInt(.Active)
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", GetDate() "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", GetDate() "
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", " & .LastUserID
                GetSQL_Insert_TMS_SubcontractorCommodity &= ", " & .EnteredByID
                GetSQL_Insert_TMS_SubcontractorCommodity &= " ) "

            End With

        Catch ex As Exception
            ' Instead of an INSERT, the caller receives an EXEC LogCriticalError statement
            ' carrying this method's name, and the insert path executes that statement instead.
            GetSQL_Insert_TMS_SubcontractorCommodity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_Update_TMS_SubcontractorCommodity(ByVal typTMS_SubcontractorCommodity As cls_TMS_SubcontractorCommodity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' The update builder follows the same pattern and the same failure string as the insert
        ' builder.
        GetSQL_Update_TMS_SubcontractorCommodity = ""

        Try

            With typTMS_SubcontractorCommodity

                ' EnteredDate and EnteredByID are not in the SET list, so an update never changes
                ' who created the row or when.
                GetSQL_Update_TMS_SubcontractorCommodity = " UPDATE [TMS_SubcontractorCommodity] "
                GetSQL_Update_TMS_SubcontractorCommodity &= " SET "
                GetSQL_Update_TMS_SubcontractorCommodity &= " [SubcontractorID] = " & .SubcontractorID
                GetSQL_Update_TMS_SubcontractorCommodity &= ", [CommodityID] = " & .CommodityID
                GetSQL_Update_TMS_SubcontractorCommodity &= ", [DebtorID] = " & .DebtorID
                GetSQL_Update_TMS_SubcontractorCommodity &= ", [MinQuantity] = " & .MinQuantity
                GetSQL_Update_TMS_SubcontractorCommodity &= ", [MaxQuantity] = " & .MaxQuantity
                GetSQL_Update_TMS_SubcontractorCommodity &= ", [PreferredCarrierFlag] = " & CInt(.PreferredCarrierFlag)
                GetSQL_Update_TMS_SubcontractorCommodity &= ", [Active] = " & CInt(.Active)
                ' LastUpdated is always set to the server time, whatever the entity holds.
                GetSQL_Update_TMS_SubcontractorCommodity &= ", [LastUpdated] = GetDate() "
                GetSQL_Update_TMS_SubcontractorCommodity &= ", [LastUserID] = " & .LastUserID
                GetSQL_Update_TMS_SubcontractorCommodity &= " WHERE "
                ' The row is matched by ID alone, so the entity must carry the ID it was loaded
                ' with for the right row to change.
                GetSQL_Update_TMS_SubcontractorCommodity &= " [ID] = " & .ID

            End With

        Catch ex As Exception
            GetSQL_Update_TMS_SubcontractorCommodity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_TMS_SubcontractorCommodity(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Try
            ' The column order and names here are the ones Populate_TMS_SubcontractorCommodityList
            ' reads by name, so both must change together.
            GetSQL_TMS_SubcontractorCommodity = " SELECT "
            GetSQL_TMS_SubcontractorCommodity &= "  [ID] "
            GetSQL_TMS_SubcontractorCommodity &= ", [SubcontractorID] "
            GetSQL_TMS_SubcontractorCommodity &= ", [CommodityID] "
            GetSQL_TMS_SubcontractorCommodity &= ", [DebtorID] "
            GetSQL_TMS_SubcontractorCommodity &= ", [MinQuantity] "
            GetSQL_TMS_SubcontractorCommodity &= ", [MaxQuantity] "
            GetSQL_TMS_SubcontractorCommodity &= ", [PreferredCarrierFlag] "
            GetSQL_TMS_SubcontractorCommodity &= ", [Active] "
            GetSQL_TMS_SubcontractorCommodity &= ", [EnteredDate] "
            GetSQL_TMS_SubcontractorCommodity &= ", [LastUpdated] "
            GetSQL_TMS_SubcontractorCommodity &= ", [LastUserID] "
            GetSQL_TMS_SubcontractorCommodity &= ", [EnteredByID] "
            GetSQL_TMS_SubcontractorCommodity &= " FROM [TMS_SubcontractorCommodity] "
            ' The condition is appended verbatim and may carry WHERE and ORDER BY parts. The
            ' trailing space after the table name lets callers omit a leading space.
            GetSQL_TMS_SubcontractorCommodity &= sCondition

        Catch ex As Exception
            ' A failure yields an EXEC LogCriticalError statement, which GetDataSet then runs in
            ' place of the SELECT.
            GetSQL_TMS_SubcontractorCommodity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This overload only builds a "WHERE [ID] = n" clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorCommodity(ByVal lTMS_SubcontractorCommodityID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_SubcontractorCommodity

        Dim typTMS_SubcontractorCommodity As New cls_TMS_SubcontractorCommodity
        Try
            ' On an exception, the blank entity created above is returned, so callers get an empty
            ' object rather than Nothing.
            typTMS_SubcontractorCommodity = GetTMS_SubcontractorCommodity(" WHERE [ID] = " & lTMS_SubcontractorCommodityID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_SubcontractorCommodity

    End Function

    ''' <summary>
    ''' The search clause is passed through raw, so it must be a complete WHERE (or similar)
    ''' fragment.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorCommodity(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_SubcontractorCommodity

        Dim typTMS_SubcontractorCommodity As New cls_TMS_SubcontractorCommodity
        Try

            'Get the SQL Statement (A common routine, therefore Business Flow access is fine)
            Dim sSQL As String = GetSQL_TMS_SubcontractorCommodity(typConnection, sSearchClause)

            'Get the first from the list.  The db table should not have duplicate
            'Code entries
            Dim typList As List(Of cls_TMS_SubcontractorCommodity) = Populate_TMS_SubcontractorCommodityList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' When several rows match, the first row of the dataset wins. No ORDER BY is added, so
            ' with duplicates which one comes first is up to the database.
            If typList.Count > 0 Then
                Return typList(0)
            Else
                ' "Not found" returns a fresh entity, not Nothing, so callers must tell it apart
                ' by its field values, such as an unset ID.
                Return New cls_TMS_SubcontractorCommodity
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_SubcontractorCommodity

    End Function

    ''' <summary>
    ''' Same read path as the single getter, but every matching row is returned.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorCommodityList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_SubcontractorCommodity)

        Dim lstTMS_SubcontractorCommodity As New List(Of cls_TMS_SubcontractorCommodity)
        Try

            'Get the SQL Statement (A common routine, therefore Business Flow access is fine)
            Dim sSQL As String = GetSQL_TMS_SubcontractorCommodity(typConnection, sSearchClause)
            'Return the entity populated
            lstTMS_SubcontractorCommodity = Populate_TMS_SubcontractorCommodityList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            ' On failure the empty list created above is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstTMS_SubcontractorCommodity

    End Function

    'Checks if subcontractor commodity combinations already exist
    Public Shared Function IsExistSubconactorCommodity(ByVal lSubcontractorID As Long, ByVal lCommodityID As Long, ByVal lDebtorID As Long, ByVal lExceptID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' A True result means another row already has the same subcontractor, commodity and
        ' debtor.
        Dim sSQL As String
        Dim sCondition As String
        Dim dtsDataset As DataSet
        Dim TrueFalseError As LANTAVIA.Enums.TrueFalseErrorType

        Try
            ' lExceptID leaves out the row being edited, so saving an existing record does not
            ' count as its own duplicate. The IDs are numeric and formatted in directly.
            sCondition = String.Format(" WHERE SubcontractorID = {0} AND CommodityID = {1} AND DebtorID = {2} AND ID <> {3}",
                               lSubcontractorID, lCommodityID, lDebtorID, lExceptID)

            sSQL = clsSubcontractorCommodity.GetSQL_TMS_SubcontractorCommodity(typConnection, sCondition)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only an empty result counts as "does not exist".
            TrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.False Then
                Return True
            ElseIf TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.True Then
                Return False
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Connector errors return True, so a caller using this as a guard blocks the save
                ' rather than allowing a possible duplicate.
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Exceptions likewise report as "exists".
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Looks for another preferred-carrier row for the same commodity and debtor, whichever
    ''' subcontractor owns it. lExistSubcontractorID is written only when such a row is found.
    ''' </summary>
    Public Shared Function DoesPreferredEntryExistForCommodity(ByVal lCommodityID As Long,
                                                               ByVal lDebtorID As Long,
                                                               ByVal lExceptID As Long,
                                                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                               ByRef lExistSubcontractorID As Long) As Boolean

        Dim sSQL As String
        Dim sCondition As String
        Dim dtsDataset As DataSet
        Dim TrueFalseError As LANTAVIA.Enums.TrueFalseErrorType
        Try

            ' Building SQL to select an the combination that belongs to other subcontractors
            'but with the same commodity + debtor
            sCondition = String.Format(" WHERE CommodityID = {0} AND DebtorID = {1} AND ID <> {2} AND PreferredCarrierFlag = 1",
                                       lCommodityID, lDebtorID, lExceptID)
            ' There is no ORDER BY, so if several preferred rows match, the reported subcontractor
            ' is simply the first row returned.
            sSQL = clsSubcontractorCommodity.GetSQL_TMS_SubcontractorCommodity(typConnection, sCondition)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            'If preferred entry  exist for these commodity + debtor return True and fill Return subcontractor param

            'If preferred entry does not Exist for these commodity + debtor return False 
            TrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' True from DatasetIsEmpty means no preferred entry exists, and the ByRef parameter
            ' keeps the value the caller passed in.
            If TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.True Then
                Return False
            ElseIf TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.False Then
                ' The first row's SubcontractorID is handed back so the caller can name the
                ' subcontractor that already holds the preferred flag.
                lExistSubcontractorID = CLng(dtsDataset.Tables(0).Rows(0)("SubcontractorID"))
                Return True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Errors return True without setting lExistSubcontractorID, so a caller cannot
                ' tell an error from a real match by the result alone.
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The result is the intersection, across every commodity on the consignment, of subcontractors
    ''' whose active rows cover that commodity's total quantity. It may hold the same ID more than
    ''' once.
    ''' </summary>
    Public Shared Function GetSupportedSubcontractors(typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                      Optional ByRef lPreferredSubcontractorID As Long = 0) As List(Of Long)
        'Return list of all subcontractorID that are allowed to take this consignment
        'due to their commodity set and quantities to be moved
        'Additionally, fill the parameter with preferred carrier if this exists
        Dim lstSubcontractors As New List(Of Long)()
        Try
            Dim sSQL, sCondition As String
            Dim dtsDataset As DataSet
            Dim lstSubcontractorPart As List(Of Long)
            ' The first commodity seeds the result and picks the preferred carrier, and every
            ' later commodity only narrows the result.
            Dim bIsFirstPass As Boolean = True
            'Populate dictionary, where for every commodity corresponds its quantity to be moved
            Dim dicQuantitiesByCommodity As New Dictionary(Of Long, Decimal)
            ' Items are summed per commodity. For example, lines A=5, B=3, A=2 give {A:7, B:3}. A
            ' consignment with no lines leaves the dictionary empty and the result empty.
            For Each typLine As LANTAVIA.Entities.cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                If Not dicQuantitiesByCommodity.ContainsKey(typLine.CommodityID) Then
                    dicQuantitiesByCommodity.Add(typLine.CommodityID, 0)
                End If
                dicQuantitiesByCommodity(typLine.CommodityID) += typLine.Items
            Next

            ' The keys are iterated in dictionary order, which decides which commodity counts as
            ' the first pass.
            For Each lCommodityID In dicQuantitiesByCommodity.Keys
                ' Rows for this debtor and generic rows with DebtorID 0 both qualify.
                sCondition = String.Format("WHERE CommodityID = {0} AND (DebtorID = {1} OR DebtorID = 0)" &
                                           "AND Active = 1 ", lCommodityID, typConsignment.DebtorID)
                ' The total must fit the row's range, and MaxQuantity 0 means no upper limit. With
                ' a total of 7, a row with Min 5 and Max 0 qualifies, while a row with Min 5 and
                ' Max 6 does not.
                sCondition &= String.Format(" AND MinQuantity <= {0} AND (MaxQuantity >= {1} OR MaxQuantity = 0) ",
                                dicQuantitiesByCommodity(lCommodityID), dicQuantitiesByCommodity(lCommodityID))
                ' Sorting by DebtorID descending places debtor-specific rows (positive IDs) ahead
                ' of the DebtorID 0 rows, so the preferred-flag scan below checks them first.
                sCondition &= " ORDER BY DebtorID DESC "

                'For each commodity we select only those entries that satisfy the quantities by commodity
                sSQL = clsSubcontractorCommodity.GetSQL_TMS_SubcontractorCommodity(typConnection, sCondition)
                dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

                ' The part list keeps only rows whose combination list is empty or shares a
                ' commodity with this consignment.
                lstSubcontractorPart = GetSubcontractorListFromDataset(dtsDataset, typConnection, dicQuantitiesByCommodity)

                ' The seed list is the part list object itself, which is safe because later passes
                ' only remove items from it.
                If bIsFirstPass Then
                    lstSubcontractors = lstSubcontractorPart
                    ' The preferred scan walks the raw dataset, not the filtered part list. That
                    ' is why the candidate is checked against the final list after the loop.
                    For Each drow As DataRow In dtsDataset.Tables(0).Rows
                        'Looking if preferred subcontractor exist
                        If drow("PreferredCarrierFlag") = LANTAVIA.Enums.YesNoType.Yes Then
                            ' Only the first preferred row of the first commodity is taken. Later
                            ' commodities never set the preferred carrier.
                            lPreferredSubcontractorID = CLng(drow("SubcontractorID"))
                            Exit For
                        End If
                    Next
                Else
                    ' if SubcontractorID does not exist in Partial supported list, remove from Total
                    Dim lstToBeRemoved As New List(Of Long)
                    ' Removals are collected first, because removing items from the list while For
                    ' Each walks it would throw.
                    For Each lSubcontractorID As Long In lstSubcontractors
                        If Not lstSubcontractorPart.Contains(lSubcontractorID) Then
                            lstToBeRemoved.Add(lSubcontractorID)
                        End If
                    Next
                    ' Remove drops one occurrence per call. A subcontractor listed twice, once
                    ' from a debtor row and once from a generic row, is also queued twice, so both
                    ' copies go.
                    For Each lSubcontractorID As Long In lstToBeRemoved
                        lstSubcontractors.Remove(lSubcontractorID)
                    Next
                End If
                ' The flag is cleared after every iteration, so only the first commodity seeds the
                ' list.
                bIsFirstPass = False
            Next
            ' Checking if pre-selected preffered subcontractor is also in list of suitable subs
            '(to avoid situation when we select preferred sub which has only one commodity (#A) to move,
            'although we have the total commodity (#A and #B) transported by another sub)
            If lPreferredSubcontractorID > 0 AndAlso Not lstSubcontractors.Contains(lPreferredSubcontractorID) Then
                ' The preferred carrier is dropped if it cannot cover every commodity on the
                ' consignment.
                lPreferredSubcontractorID = 0
            End If
            'If only one subcontractor is suitable, then this is preferred subcontractor
            If lstSubcontractors.Distinct().Count() = 1 Then
                ' Distinct guards against duplicates, so two entries for the same subcontractor
                ' still count as a single candidate that becomes the preferred one. An empty list
                ' leaves the parameter unchanged.
                lPreferredSubcontractorID = lstSubcontractors(0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstSubcontractors
    End Function

    ''' <summary>
    ''' Filters the selected subcontractor-commodity rows by their combination rows and returns the
    ''' SubcontractorID of each row that passes. Duplicates are possible.
    ''' </summary>
    Private Shared Function GetSubcontractorListFromDataset(dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                                                   dicCommodityQuantities As Dictionary(Of Long, Decimal)) As List(Of Long)
        'Get list of subcontractors from dataset on SubcontractorCommodity entries that was selected by different condition
        Dim lstSubcontractors As New List(Of Long)()
        Try
            ' The IDs are gathered so all combination rows can be fetched with a single IN query
            ' instead of one query per row.
            Dim lstSubCommodityIDs As New List(Of Long)
            Dim sSQL As String
            Dim dvView As DataView
            Dim bSubHasItems As Boolean

            ' An empty dataset takes the empty True branch and returns an empty list, which avoids
            ' building an empty IN () clause.
            Dim TrueFalseError As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.True Then

            ElseIf TrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.False Then

                For Each drow As DataRow In dtsDataset.Tables(0).Rows
                    lstSubCommodityIDs.Add(CLng(drow("ID")))
                Next

                ' The IN list is built only here, where the dataset is known to have rows.
                sSQL = clsSubcontractorCommodityCombination.GetSQL_TMS_SubcontractorCommodityCombination(typConnection, "WHERE SubcontractorCommodityID IN(" & String.Join(",", lstSubCommodityIDs) & ")")
                dvView = typConnection.dbcConnector.GetDataView(sSQL)

                For Each drow As DataRow In dtsDataset.Tables(0).Rows
                    ' Reusing one DataView and changing its RowFilter selects each row's
                    ' combinations in memory, without another query.
                    dvView.RowFilter = String.Format("SubcontractorCommodityID = {0}", drow("ID"))

                    ' A row with no combination entries is accepted unconditionally.
                    If dvView.Count = 0 Then
                        bSubHasItems = True
                    Else
                        bSubHasItems = False
                        ' With combinations present, one matching commodity is enough. For
                        ' example, combinations {B, C} against a consignment of {A, B} pass on B,
                        ' while {C} alone fails.
                        For Each dvRowView As DataRowView In dvView
                            If dicCommodityQuantities.Keys.Contains(CLng(dvRowView("CommodityID"))) Then
                                bSubHasItems = True
                                Exit For ' We are checking until we find at least one match
                            End If
                        Next
                    End If
                    If bSubHasItems Then
                        lstSubcontractors.Add(CLng(drow("SubcontractorID")))
                    End If
                Next
            Else
                ' A dataset error is reported and the method falls through to return an empty
                ' list, which empties the caller's intersection.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Both errors and "no suitable rows" return an empty list, so callers cannot tell the two
        ' apart.
        Return lstSubcontractors
    End Function

End Class
