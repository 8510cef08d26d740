''' <summary>
''' Reads, writes and checks rows of the TMS_DGMatrix table, where each row pairs two DG class IDs
''' and two UN number strings. The Get functions build a SELECT through GetSQL_TMS_DGMatrix and copy
''' the first returned row into an entity with Populate_TMS_DGMatrix. The Insert, Update and Save
''' functions run statements from the GetSQL builders inside a transaction opened, committed or
''' rolled back through typConnection.dbcConnector. The validation functions collect the classes and
''' UN numbers already on a manifest or transport package and on the planning records being added,
''' then list every matrix row whose two values both appear in that set. Every method catches its
''' own exceptions, passes them to typConnection.chlHandler.Err_Handler and returns a fallback
''' value.
''' </summary>
Public Class clsDGMatrix

#Region "Populate Functions"
    ''' <summary>
    ''' Copies row iRow of the view onto a new entity. The entity is returned even when nothing is
    ''' copied, so a missing row comes back as an entity that holds only its default values.
    ''' </summary>
    Public Shared Function Populate_TMS_DGMatrix(ByVal dtvLines As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal iRow As Integer) As LANTAVIA.Entities.cls_TMS_DGMatrix
        Dim typTMS_DGMatrix As New LANTAVIA.Entities.cls_TMS_DGMatrix
        Dim rowView As DataRowView

        Try
            ' A Nothing view or table is reported through Err_Handler with the exception the
            ' connector last stored, not a new one, and the blank entity is still returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            Else
                ' Count > iRow keeps the index in range. With 3 rows, iRow 0 to 2 are read and
                ' iRow 3 returns the blank entity; an empty view with iRow 0 also returns the
                ' blank entity.
                If dtvLines.Count > iRow Then
                    rowView = dtvLines.Item(iRow)
                    ' ID and the class IDs are converted implicitly from Object, so their column
                    ' values must convert to the entity's property types. The UN number columns
                    ' use ToString, which turns a DBNull into an empty string.
                    typTMS_DGMatrix.ID = rowView.Item("ID")
                    typTMS_DGMatrix.DGClassID1 = rowView.Item("DGClassID1")
                    typTMS_DGMatrix.DGClassID2 = rowView.Item("DGClassID2")
                    typTMS_DGMatrix.DGUNIDNumber1 = rowView.Item("DGUNIDNumber1").ToString
                    typTMS_DGMatrix.DGUNIDNumber2 = rowView.Item("DGUNIDNumber2").ToString
                    rowView = Nothing
                End If
            End If

        Catch ex As Exception
            ' A conversion failure part way through leaves the fields already set in place, and
            ' that partly filled entity is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typTMS_DGMatrix

    End Function

#End Region

#Region "Update Functions"
    ''' <summary>
    ''' Rewrites one existing row, found by its ID, inside its own transaction. Returns True only
    ''' when both the statement and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_DGMatrix(ByVal typTMS_DGMatrix As LANTAVIA.Entities.cls_TMS_DGMatrix, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bUpdate As Boolean = False
        Dim sSQL As String

        Try
            sSQL = ""
            ' The return value of BeginTransaction is not tested here, unlike in
            ' SaveDGMatrixEntries.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_DGMatrix(typTMS_DGMatrix, typConnection)
            bUpdate = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit result overwrites bUpdate, so a failed commit also leads to the rollback
            ' below.
            If bUpdate Then
                bUpdate = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bUpdate Then
                typConnection.dbcConnector.RollbackTransaction()
                ' No .NET exception exists on this path, so the error passed on is the one the
                ' connector stored.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            ' Exceptions here come from the connector calls, because the SQL builder catches its
            ' own. Rollback is called no matter which step threw.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bUpdate

    End Function
#End Region

#Region "Insert Functions"
    ''' <summary>
    ''' Adds one row inside its own transaction, using the same begin, execute, commit and rollback
    ''' order as UpdateTMS_DGMatrix.
    ''' </summary>
    Public Shared Function InsertTMS_DGMatrix(ByVal typTMS_DGMatrix As LANTAVIA.Entities.cls_TMS_DGMatrix, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bInsert As Boolean = False
        Dim sSQL As String

        Try
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()

            ' The entity's ID is not written, and the new row's ID is not read back, so
            ' typTMS_DGMatrix.ID keeps whatever value it had before.
            sSQL = GetSQL_Insert_TMS_DGMatrix(typTMS_DGMatrix, typConnection)
            bInsert = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bInsert Then
                bInsert = typConnection.dbcConnector.CommitTransaction()
            End If
            If bInsert = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                ' The stored exception is cleared only after it has been passed to Err_Handler.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bInsert
    End Function

#End Region

#Region "Save Functions"
    ''' <summary>
    ''' Applies a batch of edits in one transaction. Each entry becomes a DELETE, an UPDATE or an
    ''' INSERT, and the first statement that fails ends the loop so that the whole batch goes to
    ''' rollback.
    ''' </summary>
    Public Shared Function SaveDGMatrixEntries(ByVal lstDGMatrix As List(Of LANTAVIA.Entities.cls_TMS_DGMatrix), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean
        Dim sSQL As String

        Try
            sSQL = ""


            'Open the transaction
            bSuccess = typConnection.dbcConnector.BeginTransaction()

            ' If BeginTransaction fails, the loop is skipped and bSuccess stays False, so the
            ' rollback and error report below still run. An empty list with a successful begin
            ' commits an empty transaction and returns True.
            If bSuccess Then
                For Each typDGEntry As LANTAVIA.Entities.cls_TMS_DGMatrix In lstDGMatrix
                    ' _IsDeleted is tested before ID, so a deleted flag takes priority over update
                    ' or insert; a deleted entry with ID 0 produces DELETE ... WHERE ID = 0.
                    ' Example: the entries (ID 7, deleted), (ID 12) and (ID 0) give a DELETE for
                    ' 7, an UPDATE ending WHERE [ID] = 12, and an INSERT.
                    If typDGEntry._IsDeleted Then
                        sSQL = "DELETE FROM TMS_DGMatrix WHERE ID = " & typDGEntry.ID
                    ElseIf typDGEntry.ID > 0 Then
                        'Update User Data
                        sSQL = GetSQL_Update_TMS_DGMatrix(typDGEntry, typConnection)
                    Else
                        'Insert User Data
                        sSQL = GetSQL_Insert_TMS_DGMatrix(typDGEntry, typConnection)
                    End If
                    ' Every statement runs in the same open transaction. Exit For stops at the
                    ' first False, so later entries are never sent.
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not bSuccess Then
                        Exit For
                    End If
                Next
            End If

            'Close the transaction
            If bSuccess Then
                ' A failed commit is treated the same as a failed statement and falls into the
                ' rollback branch.
                bSuccess = typConnection.dbcConnector.CommitTransaction
            End If
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If
            ' Assigning to the function name sets the return value; the normal path and the Catch
            ' each set it explicitly.
            SaveDGMatrixEntries = bSuccess

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            SaveDGMatrixEntries = False
        End Try

    End Function
#End Region

#Region "GetSQL Functions"
    ''' <summary>
    ''' Builds the INSERT text for one entity. The class IDs are concatenated as bare numbers, while
    ''' the UN numbers pass through Str2SQL. After an exception it returns an empty string, and
    ''' callers pass that on to ExecTransaction.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_DGMatrix(ByVal typTMS_DGMatrix As LANTAVIA.Entities.cls_TMS_DGMatrix, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        ' Insert sql
        Try
            With typTMS_DGMatrix
                sSQL = " INSERT INTO [TMS_DGMatrix] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [DGClassID1] "
                sSQL = sSQL & ", [DGClassID2] "
                sSQL = sSQL & ", [DGUNIDNumber1] "
                sSQL = sSQL & ", [DGUNIDNumber2] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Example: DGClassID1 3 and DGClassID2 8 give '  3, 8, ' followed by the two
                ' Str2SQL results and the closing bracket.
                sSQL = sSQL & "  " & .DGClassID1 & ""
                sSQL = sSQL & ", " & .DGClassID2 & ""
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber1) & ""
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber2) & ""
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the UPDATE text that overwrites all four data columns of the row that matches the
    ''' entity's ID. With ID 12 the text ends ' WHERE  [ID]  = 12'. Like the insert builder, it
    ''' returns an empty string after an exception.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_DGMatrix(ByVal typTMS_DGMatrix As LANTAVIA.Entities.cls_TMS_DGMatrix, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        ' Update sql
        Try
            With typTMS_DGMatrix
                sSQL = " UPDATE [TMS_DGMatrix] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [DGClassID1] = " & .DGClassID1
                sSQL = sSQL & ", [DGClassID2] = " & .DGClassID2
                sSQL = sSQL & ", [DGUNIDNumber1] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber1)
                sSQL = sSQL & ", [DGUNIDNumber2] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber2)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns the SELECT for all five columns with sCondition appended unchanged. A caller's
    ''' condition must therefore supply its own leading space and keyword, as in ' WHERE [ID] = 42';
    ''' the default empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_DGMatrix(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [DGClassID1] "
            sSQL = sSQL & ", [DGClassID2] "
            sSQL = sSQL & ", [DGUNIDNumber1] "
            sSQL = sSQL & ", [DGUNIDNumber2] "
            sSQL = sSQL & " FROM [TMS_DGMatrix] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL

    End Function
#End Region

#Region "Get Functions"
    Public Shared Function GetTMS_DGMatrix(ByVal lTMS_DGMatrixID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_DGMatrix
        Dim typTMS_DGMatrix As New LANTAVIA.Entities.cls_TMS_DGMatrix

        Try
            ' The ID is turned into a WHERE clause for the string overload, so ID 42 becomes '
            ' WHERE [ID] = 42'. An ID that does not exist returns a blank entity, not Nothing.
            typTMS_DGMatrix = GetTMS_DGMatrix(" WHERE [ID] = " & lTMS_DGMatrixID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typTMS_DGMatrix

    End Function

    ''' <summary>
    ''' Runs the SELECT with the caller's clause and copies only row 0 of the result. When several
    ''' rows match, all but the first are ignored; when none match, the blank entity from
    ''' Populate_TMS_DGMatrix is returned.
    ''' </summary>
    Public Shared Function GetTMS_DGMatrix(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_DGMatrix
        Dim typTMS_DGMatrix As New LANTAVIA.Entities.cls_TMS_DGMatrix

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_DGMatrix(typConnection, sSearchClause)
            ' If GetDataView returns Nothing, Populate_TMS_DGMatrix reports the connector's stored
            ' error and still returns a blank entity.
            typTMS_DGMatrix = Populate_TMS_DGMatrix(typConnection.dbcConnector.GetDataView(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typTMS_DGMatrix

    End Function

#End Region

#Region "Validation Functions"
    ''' <summary>
    ''' Runs the class check first and the UN number check second, each against the manifest plus
    ''' the planning records. Either check returns False on a query error or when the user answers
    ''' No to its list of clashes. True comes back only when each check found nothing or was
    ''' accepted by the user.
    ''' </summary>
    Public Shared Function ValidateAddConsignmentsToManifest(ByVal lstPlanningID As List(Of Long), ByVal lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_CheckDGClassClash(lstPlanningID, lManifestID, typConnection)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty gives a three-way result. Error stops with False, False means clash
            ' rows came back, and any other value falls out of the Select Case, so the check
            ' passes.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    'Build the list to present to the user
                    Dim sFailedClasses As String = ""
                    For Each dr As DataRow In ds.Tables(0).Rows
                        ' Each clashing pair becomes one line: '[code] description' for the first
                        ' class, a tab, then the second class in the same form. Code and
                        ' Description come from the Param rows joined in the query.
                        sFailedClasses &= "[" & dr("DGClass1Code").ToString & "] " & dr("DGClass1Desc") & vbTab & "[" & dr("DGClass2Code").ToString & "] " & dr("DGClass2Desc") & vbNewLine
                    Next

                    ' The message key picks the prompt text, and the clash list is passed in to be
                    ' shown. Only an explicit No blocks the addition; any other answer continues
                    ' to the UN number check.
                    If typConnection.chlHandler.MLMsg_Handler("clsDGMatrix_1", vbYesNo + vbQuestion, sFailedClasses) = vbNo Then
                        Return False
                    End If
            End Select

            ' The second query is built and run only after the class check passed or was accepted,
            ' and its result reuses ds.
            sSQL = GetSQL_CheckUNIDNumberClash(lstPlanningID, lManifestID, typConnection)
            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    'Build the list to present to the user
                    Dim sFailedNumbers As String = ""
                    For Each dr As DataRow In ds.Tables(0).Rows
                        sFailedNumbers &= dr("DGUNIDNumber1").ToString & vbTab & dr("DGUNIDNumber2").ToString & vbNewLine
                    Next

                    ' Same prompt pattern as the class check, with its own message key. A No here
                    ' returns False even if the class clashes were accepted above.
                    If typConnection.chlHandler.MLMsg_Handler("clsDGMatrix_2", vbYesNo + vbQuestion, sFailedNumbers) = vbNo Then
                        Return False
                    End If
            End Select

        Catch ex As Exception
            ' An exception anywhere, including inside a prompt, is reported and counted as a
            ' failed validation.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try

        Return True

    End Function

    Private Shared Function GetSQL_CheckDGClassClash(ByVal lstPlanningID As List(Of Long), ByVal lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            'Create table of distinct DG Classes present on manifest/planning records
            sSQL &= "DECLARE @DGClasses AS TABLE" & vbNewLine
            sSQL &= "(" & vbNewLine
            sSQL &= vbTab & "DGClassID Bigint" & vbNewLine
            sSQL &= ")" & vbNewLine
            sSQL &= "INSERT INTO @DGClasses(DGClassID)" & vbNewLine
            sSQL &= "SELECT" & vbNewLine
            sSQL &= vbTab & "*" & vbNewLine
            sSQL &= "FROM" & vbNewLine
            sSQL &= "(" & vbNewLine
            'Cutover to the new system using the CNItemLineID field to identify and check itemline DG info where present
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) AS DGClassID " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ManifestLine " & vbNewLine
            ' The limited-quantity test sits in the join, not in the WHERE, so a consignment line
            ' flagged as limited quantity does not join; its class is then NULL and the > 0 filter
            ' drops it. The item-line join has no such test.
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ManifestLine.ConsignmentID AND TMS_ManifestLine.CNItemLineID = 0 AND COALESCE(ConsignLine.LimitedDGQuantityFlag, 0) = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= vbTab & "WHERE TMS_ManifestLine.ManifestID = " & lManifestID & vbNewLine
            ' Lines whose resolved class is NULL or not above zero are left out, so only lines
            ' that carry a class reach @DGClasses.
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0" & vbNewLine
            ' Grouping by both source columns removes repeats within this branch. UNION ALL
            ' between branches can still add a class twice, which does not change the IN tests at
            ' the end.
            sSQL &= vbTab & "GROUP BY ConsignLine.DGClassID, ItemLine.DGClassID" & vbNewLine

            ' When the client preference ALLOW_MULTIPLE_DG_CLASSES reads Yes, the extra classes
            ' listed per consignment line in TMS_ConsignmentLineDG are added too, except those
            ' flagged limited quantity there.
            If clsClientPreferences.GetClientPrefYesNo("ALLOW_MULTIPLE_DG_CLASSES", typConnection, LANTAVIA.Enums.YesNoType.No) = LANTAVIA.Enums.YesNoType.Yes Then
                sSQL &= vbTab & "UNION ALL " & vbNewLine
                sSQL &= vbTab & "SELECT TMS_ConsignmentLineDG.DGClassID " & vbNewLine
                sSQL &= vbTab & "FROM TMS_ManifestLine " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ManifestLine.ConsignmentID AND TMS_ManifestLine.CNItemLineID = 0  " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
                ' ISNULL(ConsignLine.ID, ItemLine.ID) picks the consignment line reached by either
                ' path, and the INNER JOIN keeps only lines that have extra class rows.
                sSQL &= "   INNER JOIN TMS_ConsignmentLineDG ON TMS_ConsignmentLineDG.ConsignmentLineID = ISNULL(ConsignLine.ID, ItemLine.ID) "
                sSQL &= vbTab & "WHERE TMS_ManifestLine.ManifestID = " & lManifestID & "AND TMS_ConsignmentLineDG.LimitedDGQuantityFlag = 0 " & vbNewLine
                sSQL &= vbTab & "GROUP BY TMS_ConsignmentLineDG.DGClassID " & vbNewLine
            End If

            sSQL &= vbTab & "UNION ALL " & vbNewLine
            'Cutover to the new system using the CNItemLineID field to identify and check itemline DG info where present
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) AS DGClassID " & vbNewLine
            ' The planning branch repeats the manifest branch for TMS_ConsignmentPlanning rows
            ' selected by ID.
            sSQL &= vbTab & "FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID AND TMS_ConsignmentPlanning.CNItemLineID = 0 AND COALESCE(ConsignLine.LimitedDGQuantityFlag, 0) = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            ' String.Join over the List(Of Long) writes the IDs separated by commas; planning IDs
            ' 4 and 9 give 'TMS_ConsignmentPlanning.ID IN(4,9)'.
            sSQL &= vbTab & "WHERE TMS_ConsignmentPlanning.ID IN(" & String.Join(",", lstPlanningID) & ")"
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0" & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGClassID, ItemLine.DGClassID" & vbNewLine

            ' The preference is read a second time for the planning branch, and the
            ' TMS_ConsignmentLineDG rows are added there only when it reads Yes.
            If clsClientPreferences.GetClientPrefYesNo("ALLOW_MULTIPLE_DG_CLASSES", typConnection, LANTAVIA.Enums.YesNoType.No) = LANTAVIA.Enums.YesNoType.Yes Then
                sSQL &= vbTab & "UNION ALL " & vbNewLine
                sSQL &= vbTab & "SELECT TMS_ConsignmentLineDG.DGClassID " & vbNewLine
                sSQL &= vbTab & "FROM TMS_ConsignmentPlanning " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID AND TMS_ConsignmentPlanning.CNItemLineID = 0 " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
                sSQL &= "   INNER JOIN TMS_ConsignmentLineDG ON TMS_ConsignmentLineDG.ConsignmentLineID = ISNULL(ConsignLine.ID, ItemLine.ID) "
                sSQL &= vbTab & "WHERE TMS_ConsignmentPlanning.ID IN(" & String.Join(",", lstPlanningID) & ") AND TMS_ConsignmentLineDG.LimitedDGQuantityFlag = 0"
                sSQL &= vbTab & "GROUP BY TMS_ConsignmentLineDG.DGClassID " & vbNewLine
            End If

            ' Closes the derived table that feeds the INSERT. The SELECT that follows is the
            ' result set of the batch, which callers read as ds.Tables(0).
            sSQL &= ") AS ManifestDGClasses" & vbNewLine
            'Check that the DG Matrix has no clashes
            ' Exists Check
            sSQL &= "SELECT P_DGClass1.Code AS DGClass1Code, P_DGClass2.Code AS DGClass2Code "
            sSQL &= ", P_DGClass1.Description AS DGClass1Desc, P_DGClass2.Description AS DGClass2Desc "
            sSQL &= "FROM "
            sSQL &= vbTab & "TMS_DGMatrix "
            ' The LEFT JOINs to Param supply the code and description shown to the user. A matrix
            ' row whose class ID has no Param row is still returned, with a NULL code and
            ' description.
            sSQL &= "LEFT JOIN Param AS P_DGClass1 ON P_DGClass1.ID = TMS_DGMatrix.DGClassID1 "
            sSQL &= "LEFT JOIN Param AS P_DGClass2 ON P_DGClass2.ID = TMS_DGMatrix.DGClassID2 "
            ' Both IN tests use the same set, so the order of a pair in the matrix does not affect
            ' matching. A matrix row that pairs a class with itself matches as soon as that class
            ' appears once. Example: classes {3, 8} on the load return matrix rows (3, 8) and (8,
            ' 3) but not (3, 5).
            sSQL &= "WHERE TMS_DGMatrix.DGClassID1 in (SELECT DGClassID FROM @DGClasses) "
            sSQL &= "AND TMS_DGMatrix.DGClassID2 IN (SELECT DGClassID FROM @DGClasses) "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' On an exception the returned text calls the LogCriticalError procedure instead of
            ' the check query, so the caller still gets a statement to run rather than an empty
            ' string.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
        End Try

        Return sSQL

    End Function

    Private Shared Function GetSQL_CheckUNIDNumberClash(ByVal lstPlanningID As List(Of Long), ByVal lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            'Create table of DGUNIDNumbers
            sSQL &= "DECLARE @UNIDNumbers AS TABLE" & vbNewLine
            sSQL &= "( " & vbNewLine
            sSQL &= "    UNID_Number NVarchar(12) " & vbNewLine
            sSQL &= ") " & vbNewLine
            sSQL &= "INSERT INTO @UNIDNumbers(UNID_Number) " & vbNewLine
            sSQL &= "SELECT " & vbNewLine
            sSQL &= vbTab & "DGUNIDNumber " & vbNewLine
            sSQL &= "FROM " & vbNewLine
            sSQL &= "( " & vbNewLine
            ' ISNULL finds the UN number through the same whole-consignment or item-line paths as
            ' the class check.
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber) AS DGUNIDNumber " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ManifestLine " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ManifestLine.ConsignmentID AND TMS_ManifestLine.CNItemLineID = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= vbTab & "WHERE TMS_ManifestLine.ManifestID = " & lManifestID & vbNewLine
            ' The filter tests the class ID, not the UN number. A line with a class but a NULL UN
            ' number therefore inserts NULL, which never satisfies the IN tests at the end.
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0 " & vbNewLine
            ' Grouping by both UN number columns removes repeats within each branch.
            sSQL &= vbTab & "GROUP BY ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber " & vbNewLine

            sSQL &= vbTab & "UNION ALL " & vbNewLine
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber) AS DGUNIDNumber " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID AND TMS_ConsignmentPlanning.CNItemLineID = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            ' Planning IDs are joined with commas, as in the class check.
            sSQL &= vbTab & "WHERE TMS_ConsignmentPlanning.ID IN(" & String.Join(",", lstPlanningID) & ")"
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0 " & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber " & vbNewLine

            sSQL &= ") AS ManifestDGNumbers" & vbNewLine
            sSQL &= "SELECT TMS_DGMatrix.DGUNIDNumber1, TMS_DGMatrix.DGUNIDNumber2 " & vbNewLine
            sSQL &= "FROM " & vbNewLine
            sSQL &= vbTab & "TMS_DGMatrix " & vbNewLine
            ' Both numbers of a matrix row must be among the collected ones. A row that pairs a
            ' number with itself matches when that number appears once.
            sSQL &= "WHERE TMS_DGMatrix.DGUNIDNumber1 IN (SELECT UNID_Number FROM @UNIDNumbers) " & vbNewLine
            sSQL &= "AND TMS_DGMatrix.DGUNIDNumber2 IN (SELECT UNID_Number FROM @UNIDNumbers) " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' Same fallback as the class check: a LogCriticalError call replaces the query text.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Transport-package counterpart of ValidateAddConsignmentsToManifest. It runs the same two
    ''' checks with the same prompts and return rules, using message keys clsDGMatrix_3 and
    ''' clsDGMatrix_4 and queries built from TMS_TransportPackageLine.
    ''' </summary>
    Public Shared Function ValidateAddConsignmentToTransportPackage(ByVal lstPlanningID As List(Of Long), ByVal lTransportPackageID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TransportPackageCheckDGClassClash(lstPlanningID, lTransportPackageID, typConnection)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Error returns False before the UN number query is built.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    'Build the list to present to the user
                    Dim sFailedClasses As String = ""
                    For Each dr As DataRow In ds.Tables(0).Rows
                        sFailedClasses &= "[" & dr("DGClass1Code").ToString & "] " & dr("DGClass1Desc") & vbTab & "[" & dr("DGClass2Code").ToString & "] " & dr("DGClass2Desc") & vbNewLine
                    Next

                    ' Answering No stops here; any other answer continues to the UN number check.
                    If typConnection.chlHandler.MLMsg_Handler("clsDGMatrix_3", vbYesNo + vbQuestion, sFailedClasses) = vbNo Then
                        Return False
                    End If
            End Select

            ' Runs only after the class check passed or was accepted.
            sSQL = GetSQL_TransportPackageCheckUNIDNumberClash(lstPlanningID, lTransportPackageID, typConnection)
            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    'Build the list to present to the user
                    Dim sFailedNumbers As String = ""
                    For Each dr As DataRow In ds.Tables(0).Rows
                        sFailedNumbers &= dr("DGUNIDNumber1").ToString & vbTab & dr("DGUNIDNumber2").ToString & vbNewLine
                    Next

                    ' A No here returns False regardless of the earlier answer.
                    If typConnection.chlHandler.MLMsg_Handler("clsDGMatrix_4", vbYesNo + vbQuestion, sFailedNumbers) = vbNo Then
                        Return False
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' Exceptions, including any raised while prompting, count as a failed validation.
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Builds the class clash batch for a transport package, with TMS_TransportPackageLine rows
    ''' matched by TransportPackageID in place of manifest lines. The planning branch, the
    ''' TMS_ConsignmentLineDG branches controlled by the preference, and the final matrix SELECT
    ''' match GetSQL_CheckDGClassClash.
    ''' </summary>
    Private Shared Function GetSQL_TransportPackageCheckDGClassClash(ByVal lstPlanningID As List(Of Long), ByVal lTransportPackageID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            'Create table of distinct DG Classes present on transport package/planning records
            sSQL &= "DECLARE @DGClasses AS TABLE" & vbNewLine
            sSQL &= "(" & vbNewLine
            sSQL &= vbTab & "DGClassID Bigint" & vbNewLine
            sSQL &= ")" & vbNewLine
            sSQL &= "INSERT INTO @DGClasses(DGClassID)" & vbNewLine
            sSQL &= "SELECT" & vbNewLine
            sSQL &= vbTab & "*" & vbNewLine
            sSQL &= "FROM" & vbNewLine
            sSQL &= "(" & vbNewLine
            'Cutover to the new system using the CNItemLineID field to identify and check itemline DG info where present
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) AS DGClassID " & vbNewLine
            sSQL &= vbTab & "FROM TMS_TransportPackageLine " & vbNewLine
            ' As in the manifest query, a whole-consignment line (CNItemLineID = 0) joins only
            ' those consignment lines that are not flagged limited quantity.
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_TransportPackageLine.ConsignmentID AND TMS_TransportPackageLine.CNItemLineID = 0 AND COALESCE(ConsignLine.LimitedDGQuantityFlag, 0) = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_TransportPackageLine.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= vbTab & "WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID & vbNewLine
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0" & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGClassID, ItemLine.DGClassID" & vbNewLine

            ' With the preference at Yes, the extra class rows of the package's consignment lines
            ' are added, except limited-quantity ones.
            If clsClientPreferences.GetClientPrefYesNo("ALLOW_MULTIPLE_DG_CLASSES", typConnection, LANTAVIA.Enums.YesNoType.No) = LANTAVIA.Enums.YesNoType.Yes Then
                sSQL &= vbTab & "UNION ALL " & vbNewLine
                sSQL &= vbTab & "SELECT TMS_ConsignmentLineDG.DGClassID " & vbNewLine
                sSQL &= vbTab & "FROM TMS_TransportPackageLine " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_TransportPackageLine.ConsignmentID AND TMS_TransportPackageLine.CNItemLineID = 0 " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_TransportPackageLine.CNItemLineID " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
                sSQL &= "   INNER JOIN TMS_ConsignmentLineDG ON TMS_ConsignmentLineDG.ConsignmentLineID = ISNULL(ConsignLine.ID, ItemLine.ID) "
                sSQL &= vbTab & "WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID & " AND TMS_ConsignmentLineDG.LimitedDGQuantityFlag = 0" & vbNewLine
                sSQL &= vbTab & "GROUP BY TMS_ConsignmentLineDG.DGClassID " & vbNewLine
            End If

            sSQL &= vbTab & "UNION ALL " & vbNewLine
            'Cutover to the new system using the CNItemLineID field to identify and check itemline DG info where present
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) AS DGClassID " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID AND TMS_ConsignmentPlanning.CNItemLineID = 0 AND COALESCE(ConsignLine.LimitedDGQuantityFlag, 0) = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            ' Planning IDs are written separated by commas, e.g. IN(4,9).
            sSQL &= vbTab & "WHERE TMS_ConsignmentPlanning.ID IN(" & String.Join(",", lstPlanningID) & ")"
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0" & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGClassID, ItemLine.DGClassID" & vbNewLine

            If clsClientPreferences.GetClientPrefYesNo("ALLOW_MULTIPLE_DG_CLASSES", typConnection, LANTAVIA.Enums.YesNoType.No) = LANTAVIA.Enums.YesNoType.Yes Then
                sSQL &= vbTab & "UNION ALL " & vbNewLine
                sSQL &= vbTab & "SELECT TMS_ConsignmentLineDG.DGClassID " & vbNewLine
                sSQL &= vbTab & "FROM TMS_ConsignmentPlanning " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID AND TMS_ConsignmentPlanning.CNItemLineID = 0 " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
                sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
                sSQL &= "   INNER JOIN TMS_ConsignmentLineDG ON TMS_ConsignmentLineDG.ConsignmentLineID = ISNULL(ConsignLine.ID, ItemLine.ID) "
                sSQL &= vbTab & "WHERE TMS_ConsignmentPlanning.ID IN(" & String.Join(",", lstPlanningID) & ") AND TMS_ConsignmentLineDG.LimitedDGQuantityFlag = 0"
                sSQL &= vbTab & "GROUP BY TMS_ConsignmentLineDG.DGClassID " & vbNewLine
            End If

            sSQL &= ") AS ManifestDGClasses" & vbNewLine
            'Check that the DG Matrix has no clashes
            ' Exists Check
            sSQL &= "SELECT P_DGClass1.Code AS DGClass1Code, P_DGClass2.Code AS DGClass2Code "
            sSQL &= ", P_DGClass1.Description AS DGClass1Desc, P_DGClass2.Description AS DGClass2Desc "
            sSQL &= "FROM "
            sSQL &= vbTab & "TMS_DGMatrix "
            ' A missing Param row still returns the matrix row, with a NULL code and description.
            sSQL &= "LEFT JOIN Param AS P_DGClass1 ON P_DGClass1.ID = TMS_DGMatrix.DGClassID1 "
            sSQL &= "LEFT JOIN Param AS P_DGClass2 ON P_DGClass2.ID = TMS_DGMatrix.DGClassID2 "
            ' Both IN tests read the same set, so a pair matches in either order.
            sSQL &= "WHERE TMS_DGMatrix.DGClassID1 in (SELECT DGClassID FROM @DGClasses) "
            sSQL &= "AND TMS_DGMatrix.DGClassID2 IN (SELECT DGClassID FROM @DGClasses) "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' On an exception a LogCriticalError call replaces the query, so the caller still has
            ' a statement to run.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Collects UN numbers from TMS_TransportPackageLine, filtered by its TransportPackageID column,
    ''' together with those on the planning records.
    ''' </summary>
    Private Shared Function GetSQL_TransportPackageCheckUNIDNumberClash(ByVal lstPlanningID As List(Of Long), ByVal lTransportPackageID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' The batch fills @UNIDNumbers from both sources and returns the matrix rows whose two UN
        ' numbers are both present. As in the manifest version, only lines with a class ID above
        ' zero add a number.
        Dim sSQL As String = ""
        Try
            'Create table of DGUNIDNumbers
            sSQL &= "DECLARE @UNIDNumbers AS TABLE" & vbNewLine
            sSQL &= "( " & vbNewLine
            sSQL &= "    UNID_Number NVarchar(12) " & vbNewLine
            sSQL &= ") " & vbNewLine
            sSQL &= "INSERT INTO @UNIDNumbers(UNID_Number) " & vbNewLine
            sSQL &= "SELECT " & vbNewLine
            sSQL &= vbTab & "DGUNIDNumber " & vbNewLine
            sSQL &= "FROM " & vbNewLine
            sSQL &= "( " & vbNewLine
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber) AS DGUNIDNumber " & vbNewLine
            sSQL &= vbTab & "FROM TMS_TransportPackageLine " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_TransportPackageLine.ConsignmentID AND TMS_TransportPackageLine.CNItemLineID = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_TransportPackageLine.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= vbTab & "WHERE TMS_TransportPackageLine.TransportPackageID = " & lTransportPackageID & vbNewLine
            ' Lines are filtered by class ID, not by UN number, so a NULL number can be inserted;
            ' it never matches the IN tests.
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0 " & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber " & vbNewLine

            sSQL &= vbTab & "UNION ALL " & vbNewLine
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber) AS DGUNIDNumber " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID AND TMS_ConsignmentPlanning.CNItemLineID = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= vbTab & "WHERE TMS_ConsignmentPlanning.ID IN(" & String.Join(",", lstPlanningID) & ")"
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0 " & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber " & vbNewLine

            sSQL &= ") AS ManifestDGNumbers" & vbNewLine
            sSQL &= "SELECT TMS_DGMatrix.DGUNIDNumber1, TMS_DGMatrix.DGUNIDNumber2 " & vbNewLine
            sSQL &= "FROM " & vbNewLine
            sSQL &= vbTab & "TMS_DGMatrix " & vbNewLine
            sSQL &= "WHERE TMS_DGMatrix.DGUNIDNumber1 IN (SELECT UNID_Number FROM @UNIDNumbers) " & vbNewLine
            sSQL &= "AND TMS_DGMatrix.DGUNIDNumber2 IN (SELECT UNID_Number FROM @UNIDNumbers) " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' A LogCriticalError call replaces the query after an exception.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Checks lists the caller holds rather than stored lines: class pairs first, then UN number
    ''' pairs, with no prompt. Clashes come back as text in sErrorsEncountered with a False result;
    ''' True means neither list matched a matrix row. A query error or an exception also gives False
    ''' and leaves sErrorsEncountered unchanged.
    ''' </summary>
    Public Shared Function ValidateDGCombinations(ByVal lstDGClasses As List(Of Long), ByVal lstDGUNIDNumber As List(Of String), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef sErrorsEncountered As String) As Boolean
        Try
            Dim sSQL As String = ""

            'Convert DG Classes to SQL comparible string
            If lstDGClasses.Count > 1 Then
                ' A list with fewer than two classes is not checked, so a single class never
                ' reports a matrix row that pairs it with itself. Example: classes {3, 8} give '
                ' WHERE DGClassID1 IN(3,8) AND DGClassID2 IN(3,8)'.
                sSQL &= "SELECT P_DGClass1.Code AS DGClass1Code, P_DGClass2.Code AS DGClass2Code "
                sSQL &= ", P_DGClass1.Description AS DGClass1Desc, P_DGClass2.Description AS DGClass2Desc "
                sSQL &= "FROM "
                sSQL &= vbTab & "TMS_DGMatrix "
                sSQL &= "LEFT JOIN Param AS P_DGClass1 ON P_DGClass1.ID = TMS_DGMatrix.DGClassID1 "
                sSQL &= "LEFT JOIN Param AS P_DGClass2 ON P_DGClass2.ID = TMS_DGMatrix.DGClassID2 "

                sSQL &= " WHERE DGClassID1 IN(" & String.Join(",", lstDGClasses) & ")"
                sSQL &= " AND DGClassID2 IN(" & String.Join(",", lstDGClasses) & ")"

                Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                        Return False
                    ' A class clash returns at once, so the UN number check below runs only when
                    ' the classes are clear.
                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        'Build the returned values
                        sErrorsEncountered = ""
                        For Each dr As DataRow In ds.Tables(0).Rows
                            sErrorsEncountered &= "[" & dr("DGClass1Code").ToString & "] " & dr("DGClass1Desc") & vbTab & "[" & dr("DGClass2Code").ToString & "] " & dr("DGClass2Desc") & vbNewLine
                        Next
                        Return False
                End Select
            End If

            ' Same rule for UN numbers: a list of one or none skips the check.
            If lstDGUNIDNumber.Count > 1 Then
                'Convert UNID Numbers to SQL comparible String
                sSQL = "SELECT TMS_DGMatrix.DGUNIDNumber1, TMS_DGMatrix.DGUNIDNumber2 " & vbNewLine
                sSQL &= "FROM " & vbNewLine
                sSQL &= vbTab & "TMS_DGMatrix " & vbNewLine
                sSQL &= "WHERE TMS_DGMatrix.DGUNIDNumber1 IN ("
                ' bFirst puts a comma before every value except the first. Str2SQL quotes each
                ' value, and the same list is written twice, once for each matrix column.
                Dim bFirst As Boolean = True
                For Each sValue As String In lstDGUNIDNumber
                    If Not bFirst Then
                        sSQL &= ", "
                    End If
                    'Convert the value to a SQL compatible string
                    sSQL &= typConnection.dbcConnector.Str2SQL(sValue)
                    bFirst = False
                Next
                sSQL &= ") " & vbNewLine
                sSQL &= "AND TMS_DGMatrix.DGUNIDNumber2 IN ("
                ' Reset so the second list also starts without a comma.
                bFirst = True
                For Each sValue As String In lstDGUNIDNumber
                    If Not bFirst Then
                        sSQL &= ", "
                    End If
                    'Convert the value to a SQL compatible string
                    sSQL &= typConnection.dbcConnector.Str2SQL(sValue)
                    bFirst = False
                Next
                sSQL &= ") " & vbNewLine

                Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                        Return False
                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        ' UN number clashes replace any earlier text; each line holds the two
                        ' numbers separated by a tab.
                        sErrorsEncountered = ""
                        For Each dr As DataRow In ds.Tables(0).Rows
                            sErrorsEncountered &= dr("DGUNIDNumber1").ToString & vbTab & dr("DGUNIDNumber2").ToString & vbNewLine
                        Next
                        Return False
                End Select
            End If

            ' Reached when both lists were skipped or found no clash, or when DatasetIsEmpty
            ' returned something other than Error or False.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Reached only after an exception has been caught and reported.
        Return False

    End Function
#End Region

End Class
