' Builds manufacturing job parts lists from the job's process tree and variance lines, and
' supports job lookup and print-version stamping. GetOtherBomNodes flattens nested sub-BOM
' processes with cumulative multipliers. GetBOMParts merges the processes into one row per
' product, scaled by a job quantity. ApplyVariations then adds component variations and
' substitutions. GetPickJobPartsList also subtracts already-picked quantities. All methods share
' _typConnection, _dbcConnector and _chlHandler; on an exception they report through
' _chlHandler.Err_Handler and return whatever they had built.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Interfaces

Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CommonLibrary

Partial Public Class clsMFGJob
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Collects, depth first, every process row whose ParentID is lParentID, each followed at once
    ''' by the rows of its own sub-BOM. A child's multiplier is the parent multiplier times its
    ''' quantity: a parent multiplier of 2 and a child quantity of 3 give its children a multiplier
    ''' of 6. A parent multiplier of 0 means no parent scaling, so the child's own quantity is used.
    ''' </summary>
    Private Function GetOtherBomNodes(dtvView As DataView, lParentID As Long, iNestingCounter As Integer, decParentMultiplier As Decimal) As cls_MFG_BOMProcess()
        Dim typProcessArray(-1) As cls_MFG_BOMProcess, typProcess As cls_MFG_BOMProcess
        Dim dtvChildView As DataView = Nothing, lLoop As Integer
        Dim typOtherProcessArray() As cls_MFG_BOMProcess, lLoop2 As Integer, decThisMulti As Decimal

        Try
            Dim objJobProcess As New clsMFGJobProcess(_typConnection)
            ReDim typProcessArray(-1)

            ' Depth guard: a BOM that refers back to itself would otherwise recurse without end;
            ' this level returns an empty array after the message.
            If iNestingCounter = 50 Then
                _chlHandler.MLMsg_Handler("clsMFGJob_1", MsgBoxStyle.Exclamation)
                Return typProcessArray
            End If

            ' Setting RowFilter replaces any earlier filter on this view, so the recursion filters
            ' a separate view over the same table rather than this one, whose rows the loop is
            ' indexing.
            dtvView.RowFilter = "ParentID = " & lParentID

            For lLoop = 0 To dtvView.Count - 1
                typProcess = objJobProcess.Populate_MFG_JobProcess(_typConnection, dtvView,
                                                                   lLoop)
                typProcess._ParentMultiplier = decParentMultiplier
                typProcess._IsAddedBOM = YesNoType.yntYes
                ' The array grows by one element per append, and ReDim Preserve copies the
                ' existing elements each time.
                ReDim Preserve typProcessArray(typProcessArray.Length)
                typProcessArray(typProcessArray.Length - 1) = typProcess
                ' Written through the view into the shared table, so the flag is visible from
                ' every view over it.
                dtvView(lLoop)("IsProcessed") = 1

                If typProcess.OtherBOMID > 0 Then
                    typProcess._OtherBOMNodeID = typProcess.ID
                    ' One child view is created per level and reused for all of that level's
                    ' sub-BOMs; each recursive call sets its own filter on it.
                    If dtvChildView Is Nothing Then
                        dtvChildView = New DataView(dtvView.Table)
                    End If
                    If decParentMultiplier <> 0 Then
                        decThisMulti = decParentMultiplier * typProcess.Quantity
                    Else
                        decThisMulti = typProcess.Quantity
                    End If
                    typOtherProcessArray = GetOtherBomNodes(dtvChildView, typProcess.ID, iNestingCounter + 1, decThisMulti)
                    For lLoop2 = 0 To typOtherProcessArray.Length - 1
                        ' Applies to every node the recursive call returned, at any depth, so
                        ' GetBOMParts skips all parts below an assembly that is debited as a
                        ' whole.
                        If typProcess.DebitAssemblyOnly = YesNoType.yntYes Then
                            'If processs is viewed as credit then parent process needs to be credit too
                            typOtherProcessArray(lLoop2)._ParentDebitAssemblyOnly = True
                        End If
                        ReDim Preserve typProcessArray(typProcessArray.Length)
                        typProcessArray(typProcessArray.Length - 1) = typOtherProcessArray(lLoop2)
                    Next
                End If
            Next
        Catch ex As Exception
            ' On an error the caller still receives the processes gathered before the failure.
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProcessArray
    End Function

    ''' <summary>
    ''' Looks up a single job by ID (esfID) or by job number (esfCode); any other search field
    ''' returns False. It succeeds only when exactly one row matches and then overwrites lID, sCode
    ''' and sDescription. The description is the BOM name, and the LEFT JOIN keeps jobs that have no
    ''' BOM.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim strSQL As String, dstDataSet As DataSet
        Try
            strSQL = ""
            strSQL = strSQL & " SELECT "
            strSQL = strSQL & "  [MFG_Job].[ID] "
            strSQL = strSQL & ", MFG_Job.JobNumber "
            strSQL = strSQL & ", MFG_BOM.Name "
            strSQL = strSQL & " FROM [MFG_Job] "
            strSQL = strSQL & " LEFT JOIN [MFG_BOM] ON [MFG_BOM].[ID] = [MFG_Job].[BOMID]"
            Select Case eSearch
                Case AdvancedTextBox.eSearchField.esfID
                    ' lID is a Long, so it is concatenated as a bare number; the code branch
                    ' quotes its value through Str2SQL.
                    strSQL = strSQL & " WHERE [MFG_Job].[ID] = " & lID
                Case Else
                    strSQL = strSQL & " WHERE "
                    Select Case eSearch
                        Case AdvancedTextBox.eSearchField.esfCode
                            strSQL = strSQL & " JobNumber = " & _dbcConnector.Str2SQL(sCode)
                        Case Else
                            Return False
                    End Select
            End Select
            dstDataSet = _dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty has three outcomes: error, empty (no match) and not empty.
            Select Case _dbcConnector.DatasetIsEmpty(dstDataSet)
                Case TrueFalseErrorType.tfetErrorOccured
                    _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.tfetIsTrue
                    Return False
                Case TrueFalseErrorType.tfetIsFalse
                    ' More than one matching job number is treated the same as no match, so an
                    ' ambiguous code never fills the outputs.
                    If dstDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = dstDataSet.Tables(0).Rows(0).Item("JobNumber").ToString
                        sDescription = dstDataSet.Tables(0).Rows(0).Item("Name").ToString
                        lID = dstDataSet.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If
            End Select
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sends both UPDATE statements as one batch through CompleteTransaction. The job always gets
    ''' the new version, but variance lines are stamped only while their PrintVersion is still 0, so
    ''' lines stamped earlier keep their version.
    ''' </summary>
    Public Sub UpdatePrintVersion(lJobID As Long, ByVal iVersion As Integer)
        Dim strUpdateSQL As String
        Try
            strUpdateSQL = ""
            strUpdateSQL = "UPDATE MFG_Job SET PrintVersion = " & iVersion & " WHERE ID = " & lJobID & vbNewLine
            strUpdateSQL = strUpdateSQL & "UPDATE MFG_JobVariance SET PrintVersion = " & iVersion & vbNewLine
            strUpdateSQL = strUpdateSQL & " WHERE PrintVersion = 0 AND JobID = " & lJobID & vbNewLine
            clsCommonFunctions.CompleteTransaction(_typConnection, strUpdateSQL)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the empty parts table that every list method fills. The base columns are always
    ''' present, and the five routing columns are added only in BOM-process format, which
    ''' GetBOMParts must also be told about before it writes them. The table is placed in a DataSet
    ''' so gcmlFunction.SetDefault can work on it. If an error occurs, an empty view with no table
    ''' is returned.
    ''' </summary>
    Public Function InitialisePartsDataview(Optional bInBOMProcessFormat As Boolean = False) As DataView
        Dim dtvView As New DataView
        Dim dstDataSet As DataSet
        Dim dtbDataTable As DataTable
        Try
            dstDataSet = New DataSet
            dtbDataTable = New DataTable("Table")
            dtbDataTable.Columns.Add(New DataColumn("ProductID", GetType(Long)))
            dtbDataTable.Columns.Add(New DataColumn("ProductCode", GetType(String)))
            dtbDataTable.Columns.Add(New DataColumn("ProductDesc", GetType(String)))
            dtbDataTable.Columns.Add(New DataColumn("Quantity", GetType(Decimal)))
            dtbDataTable.Columns.Add(New DataColumn("UOMCode", GetType(String)))
            dtbDataTable.Columns.Add(New DataColumn("UOMDesc", GetType(String)))
            dtbDataTable.Columns.Add(New DataColumn("IsMakeItem", GetType(Integer)))
            dtbDataTable.Columns.Add(New DataColumn("OutstandingQty", GetType(Decimal)))
            dtbDataTable.Columns.Add(New DataColumn("Delete", GetType(Integer)))

            dtbDataTable.Columns.Add(New DataColumn("VariationNotApplied", GetType(Integer)))
            If bInBOMProcessFormat = True Then
                dtbDataTable.Columns.Add(New DataColumn("MakeProduct", GetType(Integer)))
                dtbDataTable.Columns.Add(New DataColumn("BOMProcessID", GetType(Long)))
                dtbDataTable.Columns.Add(New DataColumn("OtherBOMID", GetType(Long)))
                dtbDataTable.Columns.Add(New DataColumn("WorkCentreID", GetType(Long)))
                dtbDataTable.Columns.Add(New DataColumn("WorkCentre", GetType(String)))
            End If

            dstDataSet.Tables.Add(dtbDataTable)
            gcmlFunction.SetDefault(dstDataSet, "")
            dtvView = New DataView(dtbDataTable)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function

    ''' <summary>
    ''' Builds the pick list. A tally is made first: full-job standard parts plus unscaled
    ''' variations, with OutstandingQty being the quantity less everything already picked (standard
    ''' 10, picked 4 gives 6). In outstanding mode that tally is returned with Quantity set to the
    ''' outstanding amount. Otherwise the list is built for decJobQuantity, and each line is capped
    ''' by the tally. Negative quantities are then set to 0, and rows flagged Delete are removed.
    ''' </summary>
    Public Function GetPickJobPartsList(typMfgJob As cls_MFG_Job, bOutstandingOnly As Boolean, decJobQuantity As Decimal) As DataView
        Dim dtvView As New DataView
        Dim objJobParts As clsMFGJobPartsUsed, lLoop As Integer
        Dim dtvStandardParts As DataView, dtvAllStandardParts As DataView, dstPartsUsed As DataSet
        Dim drwPartsUsed As DataRow

        Try
            objJobParts = New clsMFGJobPartsUsed(_typConnection)
            ' In outstanding mode the requested quantity is ignored and the whole job quantity is
            ' used.
            If bOutstandingOnly = True Then
                decJobQuantity = typMfgJob.Quantity
            End If

            'maintain a tally of total standard qty minus all parts picked so far
            dtvStandardParts = GetBOMParts(typMfgJob, typMfgJob.Quantity)
            ' The table is copied so the tally's edits do not reach dtvStandardParts, which stays
            ' the unvaried full-job list later passed to GetVariationQty.
            dtvAllStandardParts = New DataView(dtvStandardParts.Table.Copy)
            ' True keeps the variance quantities exactly as stored, so the tally reflects the
            ' whole job.
            ApplyVariations(typMfgJob, dtvAllStandardParts, True)
            ' ApplyVariations leaves a ProductID filter in place, so it is cleared before every
            ' row is visited.
            dtvAllStandardParts.RowFilter = ""
            For lLoop = 0 To dtvAllStandardParts.Count - 1
                dtvAllStandardParts(lLoop).Item("OutstandingQty") = dtvAllStandardParts(lLoop).Item("Quantity")
            Next

            dstPartsUsed = objJobParts.GetJobPartsUsed(typMfgJob.ID)
            If _dbcConnector.DatasetIsEmpty(dstPartsUsed) = TrueFalseErrorType.tfetIsFalse Then
                For lLoop = 0 To dstPartsUsed.Tables(0).Rows.Count - 1
                    drwPartsUsed = dstPartsUsed.Tables(0).Rows(lLoop)
                    ' Picks are matched by ProductID only; each pick row of a product reduces its
                    ' outstanding amount again, and picks of products not on the list are ignored.
                    dtvAllStandardParts.RowFilter = "ProductID = " & drwPartsUsed("ProductID")
                    If dtvAllStandardParts.Count > 0 Then
                        With dtvAllStandardParts(0)
                            .Item("OutstandingQty") = .Item("OutstandingQty") - drwPartsUsed("PickedQty")
                        End With
                    End If
                    drwPartsUsed = Nothing
                Next
            End If
            dtvAllStandardParts.Table.AcceptChanges()

            If bOutstandingOnly = True Then
                dtvView = dtvAllStandardParts
                PopulateQtyFromOutstanding(dtvView)
            Else

                'standard parts - linked to bom screen
                dtvView = GetBOMParts(typMfgJob, decJobQuantity)
                ' Passing the unvaried full-job list lets GetVariationQty scale each variance line
                ' to decJobQuantity.
                ApplyVariations(typMfgJob, dtvView, bOutstandingOnly, decJobQuantity, dtvStandardParts)
                dtvView.RowFilter = ""
                dtvView.Table.AcceptChanges()

                For lLoop = 0 To dtvView.Count - 1
                    'ONLY SHOW MATERIALS WHICH ARE NOT PICKED
                    dtvAllStandardParts.RowFilter = "ProductID = " & dtvView(lLoop)("ProductID")
                    If dtvAllStandardParts.Count > 0 Then
                        ' A tally quantity of 0 means the standard and variation quantities cancel
                        ' out, so the line is dropped. A line above its outstanding amount is cut
                        ' to it: asked 8 with 6 outstanding gives 6.
                        If dtvAllStandardParts(0)("Quantity") = 0 Then
                            dtvView(lLoop)("Delete") = YesNoType.yntYes
                        ElseIf dtvView(lLoop)("Quantity") > dtvAllStandardParts(0)("OutstandingQty") Then
                            'IF ENTERED QTY IS HIGHER THAN THE OUTSTANDING QTY DISPLAY ONLY OUTSTANDING QTY
                            dtvView(lLoop)("Quantity") = dtvAllStandardParts(0)("OutstandingQty")
                        ElseIf dtvView(lLoop)("Quantity") = 0 Then
                            ' A line with no quantity of its own takes the whole outstanding
                            ' amount.
                            dtvView(lLoop)("Quantity") = dtvAllStandardParts(0)("OutstandingQty")
                        End If
                    End If
                Next
            End If

            ' Over-picking or a substitution can leave a negative value, for example outstanding 5
            ' minus picked 7 gives -2; such lines are shown as 0.
            For lLoop = 0 To dtvView.Count - 1
                If dtvView(lLoop)("Quantity") < 0 Then
                    dtvView(lLoop)("Quantity") = 0
                End If
            Next
            dtvView.Table.AcceptChanges()

            ' Deleting shrinks the filtered view, so index 0 is removed repeatedly until no
            ' flagged rows remain.
            dtvView.RowFilter = "Delete = " & YesNoType.yntYes
            Do Until dtvView.Count = 0
                dtvView.Delete(0)
            Loop
            dtvView.RowFilter = ""
            ' AcceptChanges removes the deleted rows from the table for good.
            dtvView.Table.AcceptChanges()

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function

    ''' <summary>
    ''' Rows whose total quantity is 0 are flagged for deletion, which the caller carries out. Every
    ''' other row has its quantity replaced by the amount still to pick.
    ''' </summary>
    Private Sub PopulateQtyFromOutstanding(dtvOutStanding As DataView)
        Try
            dtvOutStanding.RowFilter = ""
            For lLoop2 = 0 To dtvOutStanding.Count - 1
                If dtvOutStanding(lLoop2)("Quantity") = 0 Then
                    dtvOutStanding(lLoop2)("Delete") = YesNoType.yntYes
                Else
                    dtvOutStanding(lLoop2).Item("Quantity") = dtvOutStanding(lLoop2).Item("OutstandingQty")
                End If
            Next
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the full-job list with variations applied unscaled. The view is filtered to non-zero
    ''' quantities, so netted-out rows stay in the table but are hidden from the view's rows.
    ''' </summary>
    Public Function GetPartsList(typMFGJob As cls_MFG_Job, Optional bInBOMProcessFormat As Boolean = False) As DataView
        Dim dtvView As New DataView
        Dim decJobQty As Decimal

        Try
            decJobQty = typMFGJob.Quantity

            dtvView = GetBOMParts(typMFGJob, decJobQty, bInBOMProcessFormat)
            ApplyVariations(typMFGJob, dtvView, True)
            dtvView.Table.AcceptChanges()
            dtvView.RowFilter = "Quantity <> 0"
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function


    ''' <summary>
    ''' Merges the job's processes into one row per ProductID, with quantity equal to process
    ''' quantity times parent multiplier times decJobQuantity; for example 2 x 3 x 5 gives 30. With
    ''' a multiplier of 0, only process quantity times job quantity is used.
    ''' </summary>
    Private Function GetBOMParts(typMFGJob As cls_MFG_Job, decJobQuantity As Decimal, Optional bInBOMProcessFormat As Boolean = False) As DataView
        Dim dtvView As New DataView, drwData As DataRow
        Dim objRoutingDetail As New cls_MFG_RoutingDetail
        Dim objWorkCentre As New cls_MFG_WorkCentre


        Try
            dtvView = InitialisePartsDataview(bInBOMProcessFormat)

            'standard parts
            For lLoop = 0 To typMFGJob.Processes.Length - 1
                With typMFGJob.Processes(lLoop)
                    ' A sub-BOM process is normally replaced by its child parts. When it is
                    ' debited as an assembly, it is listed itself, and its children are excluded
                    ' by the _ParentDebitAssemblyOnly flag set in GetOtherBomNodes.
                    Dim bIncludePart As Boolean = .TopLevel = 0 And Not ._ParentDebitAssemblyOnly And (.OtherBOMID = 0 Or .DebitAssemblyOnly = YesNoType.yntYes)
                    clsCommonFunctions.DebugWriteline("3256:" & ._ProductCode & " " & .Quantity)
                    If bIncludePart Then
                        ' The filter serves as the lookup for an existing row. It may still be set
                        ' when the view is returned, which is why callers clear or replace
                        ' RowFilter afterwards.
                        dtvView.RowFilter = "ProductID = " & .ProductID
                        If dtvView.Count = 0 Then
                            drwData = dtvView.Table.NewRow
                            drwData.Item("ProductID") = .ProductID
                            drwData.Item("ProductCode") = ._ProductCode
                            drwData.Item("ProductDesc") = ._ProductDesc
                            If ._ParentMultiplier <> 0 Then
                                drwData.Item("Quantity") = .Quantity * ._ParentMultiplier * decJobQuantity
                            Else
                                drwData.Item("Quantity") = .Quantity * decJobQuantity
                            End If
                            drwData.Item("UOMCode") = ._UOMCode
                            drwData.Item("UOMDesc") = ._UOMDescription
                            If .OtherBOMID > 0 Then
                                drwData.Item("IsMakeItem") = YesNoType.yntYes
                            Else
                                drwData.Item("IsMakeItem") = YesNoType.yntNo
                            End If
                            If bInBOMProcessFormat = True Then
                                drwData.Item("MakeProduct") = ._ProductMakeItem
                                drwData.Item("BOMProcessID") = .ID
                                drwData.Item("OtherBOMID") = .OtherBOMID
                                ' A sub-BOM process without a work centre takes the one from its
                                ' BOM's default routing detail. The value is written back to the
                                ' job's process object, so later calls read it directly.
                                If .WorkCentreID <= 0 And .OtherBOMID > 0 Then
                                    objRoutingDetail = clsRoutingDetail.GetMFG_RoutingDetailDefault(_typConnection, .OtherBOMID, True, True)
                                    .WorkCentreID = objRoutingDetail.WorkCentreID
                                    If .WorkCentreID > 0 Then
                                        objWorkCentre = clsWorkCentre.GetMFG_WorkCentre(.WorkCentreID, _typConnection)
                                        ._WorkCentreCode = objWorkCentre.Code
                                    End If
                                End If
                                drwData.Item("WorkCentreID") = .WorkCentreID
                                drwData.Item("WorkCentre") = ._WorkCentreCode
                            End If
                            ' After Rows.Add, the new row is visible through the ProductID filter,
                            ' so a repeat product merges into it.
                            dtvView.Table.Rows.Add(drwData)
                        Else
                            ' A repeated product only adds quantity; the routing columns keep the
                            ' values of the first process seen.
                            If ._ParentMultiplier <> 0 Then
                                dtvView(0).Item("Quantity") = dtvView(0).Item("Quantity") + (.Quantity * ._ParentMultiplier * decJobQuantity)
                            Else
                                dtvView(0).Item("Quantity") = dtvView(0).Item("Quantity") + (.Quantity * decJobQuantity)
                            End If

                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function

    ''' <summary>
    ''' Applies each variance line to the parts list. A component variation adds its quantity to the
    ''' product's row. A substitution takes the quantity off the old product and adds it to the new
    ''' one, so 4 substituted moves a line of 10 to 6 and adds 4. When bOutstandingOnly is False,
    ''' each quantity is first scaled by GetVariationQty. A missing row is created, possibly with a
    ''' negative quantity.
    ''' </summary>
    Private Sub ApplyVariations(typMFGJob As cls_MFG_Job, dtvParts As DataView, bOutstandingOnly As Boolean, Optional decJobQty As Decimal = -1, Optional dtvStdParts As DataView = Nothing)
        Dim lLoop As Integer, drwData As DataRow, decJobVarianceQty As Decimal

        Try
            ' If VarianceLines is Nothing, reading Length throws, and that is treated the same as
            ' having no variance lines.
            Try
                If typMFGJob.VarianceLines.Length = 0 Then
                    Exit Sub
                End If
            Catch
                Exit Sub
            End Try

            For lLoop = 0 To typMFGJob.VarianceLines.Length - 1
                With typMFGJob.VarianceLines(lLoop)

                    decJobVarianceQty = .Quantity

                    If bOutstandingOnly = False Then
                        ' The scaled quantity is 0 whenever the variance does not exactly match
                        ' the product's full standard quantity, so such a line is applied as 0 and
                        ' flagged.
                        decJobVarianceQty = GetVariationQty(typMFGJob.VarianceLines(lLoop), decJobQty, typMFGJob.Quantity, dtvStdParts)
                    End If

                    Select Case .VariationType
                        Case eMFGJobVariationType.CompVariations
                            dtvParts.RowFilter = "ProductID = " & .ProductID
                            If dtvParts.Count = 0 Then
                                drwData = dtvParts.Table.NewRow
                                drwData.Item("ProductID") = .ProductID
                                drwData.Item("ProductCode") = ._ProductCode
                                drwData.Item("ProductDesc") = ._ProductDesc
                                drwData.Item("UOMCode") = ._UOMCode
                                drwData.Item("UOMDesc") = ._UOMDesc
                                drwData.Item("IsMakeItem") = ._MakeItem
                                drwData.Item("Quantity") = decJobVarianceQty

                                ' A zero quantity still creates or touches the row, but marks it
                                ' VariationNotApplied.
                                If decJobVarianceQty = 0 Then
                                    drwData.Item("VariationNotApplied") = YesNoType.yntYes
                                End If

                                dtvParts.Table.Rows.Add(drwData)
                            Else
                                dtvParts(0).Item("Quantity") = dtvParts(0).Item("Quantity") + decJobVarianceQty
                                If decJobVarianceQty = 0 Then
                                    dtvParts(0)("VariationNotApplied") = YesNoType.yntYes
                                End If
                            End If
                        Case eMFGJobVariationType.Substitutions
                            dtvParts.RowFilter = "ProductID = " & .ProductID
                            If dtvParts.Count = 0 Then
                                drwData = dtvParts.Table.NewRow
                                drwData.Item("ProductID") = .ProductID
                                drwData.Item("ProductCode") = ._ProductCode
                                drwData.Item("ProductDesc") = ._ProductDesc
                                ' The old product's quantity is subtracted; if it was not on the
                                ' list, its new row starts negative.
                                drwData.Item("Quantity") = decJobVarianceQty * -1
                                drwData.Item("UOMCode") = ._UOMCode
                                drwData.Item("UOMDesc") = ._UOMDesc
                                drwData.Item("IsMakeItem") = ._MakeItem
                                If decJobVarianceQty = 0 Then
                                    drwData.Item("VariationNotApplied") = YesNoType.yntYes
                                End If
                                dtvParts.Table.Rows.Add(drwData)
                            Else
                                dtvParts(0).Item("Quantity") = dtvParts(0).Item("Quantity") + decJobVarianceQty * -1
                                If decJobVarianceQty = 0 Then
                                    dtvParts(0)("VariationNotApplied") = YesNoType.yntYes
                                End If
                            End If

                            ' The replacement product receives the same amount that was removed
                            ' from the old one.
                            dtvParts.RowFilter = "ProductID = " & .NewProductID
                            If dtvParts.Count = 0 Then
                                drwData = dtvParts.Table.NewRow
                                drwData.Item("ProductID") = .NewProductID
                                drwData.Item("ProductCode") = ._NewProductCode
                                drwData.Item("ProductDesc") = ._NewProductDesc
                                drwData.Item("Quantity") = decJobVarianceQty
                                drwData.Item("UOMCode") = ._NewUOMCode
                                drwData.Item("UOMDesc") = ._NewUOMDesc
                                drwData.Item("IsMakeItem") = ._NewMakeItem
                                If decJobVarianceQty = 0 Then
                                    drwData.Item("VariationNotApplied") = YesNoType.yntYes
                                End If
                                dtvParts.Table.Rows.Add(drwData)
                            Else
                                dtvParts(0).Item("Quantity") = dtvParts(0).Item("Quantity") + decJobVarianceQty
                                If decJobVarianceQty = 0 Then
                                    dtvParts(0)("VariationNotApplied") = YesNoType.yntYes
                                End If
                            End If
                    End Select
                End With
            Next
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Scales a variance line to a partial quantity only when its absolute quantity equals the
    ''' product's whole-job standard quantity. The result is decThisQty / decJobQty times the
    ''' variance quantity: standard 10 on a job of 5, variance 10 and a partial quantity of 2 give
    ''' 4. Any other case returns 0, as does a division error after it has been reported.
    ''' </summary>
    Private Function GetVariationQty(typVariance As cls_MFG_JobVariance, decThisQty As Decimal, decJobQty As Decimal, dtvStdParts As DataView) As Decimal
        Dim decQty As Decimal
        Dim iDecimals As Integer
        Dim sThisQty As String

        Try
            dtvStdParts.RowFilter = "ProductID = " & typVariance.ProductID
            If dtvStdParts.Count > 0 Then
                If Math.Abs(typVariance.Quantity) = dtvStdParts(0)("Quantity") Then
                    Dim decBomQtyPerUnit As Decimal = dtvStdParts(0)("Quantity") / decJobQty
                    ' The fixed format always yields twelve decimals. The substring starting at
                    ' the point includes the point itself, so iDecimals comes to 13 and is passed
                    ' to gcmlFunction.RoundNumber.
                    sThisQty = decBomQtyPerUnit.ToString("0.000000000000", System.Globalization.CultureInfo.InvariantCulture)
                    iDecimals = Len(sThisQty.Substring(sThisQty.IndexOf(".")))

                    decQty = gcmlFunction.RoundNumber((decThisQty / decJobQty) * typVariance.Quantity, iDecimals)
                End If

            Else
                decQty = 0
            End If
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decQty
    End Function

End Class
