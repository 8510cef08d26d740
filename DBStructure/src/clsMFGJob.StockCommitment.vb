' Keeps the manufacturing quantity columns of WMS_ProdWH rows in step with manufacturing jobs, in
' two ways. CommitStock adds one job's outstanding work on top of the stored figures. The finished
' part's on-order quantity goes to the job's finished-goods warehouse, and each input part's
' committed quantity goes to the job's warehouse. A flag decides whether the forecast or the live
' columns are written. ProdWH_Totals_AllJobs instead recomputes the same four columns from the job
' tables for every job in the chosen statuses, using four set-based SQL updates, and overwrites
' whatever the incremental posting left behind.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.InterfacesWin
Imports AdvancedTextBox

Partial Public Class clsMFGJob
  Implements iGetDetails
  ''' <summary>
  ''' Returns True when the job has nothing outstanding or when every update succeeds. It returns
  ''' False when a warehouse row can't be found or created, when an update fails, or on any
  ''' exception. Processes(0) must be the finished part; an empty Processes array throws and ends in
  ''' the outer handler.
  ''' </summary>
  Private Function CommitStock(ByVal typMFG_Job As cls_MFG_Job, ByVal bIsForecast As Boolean) As Boolean

    Try

      Dim lCount As Integer
      Dim typProcess As cls_MFG_BOMProcess
      Dim lRowPos As Long
      Dim strSQL As String = ""
      Dim typVariance As cls_MFG_JobVariance
      Dim typProductWH As New cls_WMS_ProdWH

      'Is order completed?
      If typMFG_Job.OutstandingQuantity = 0 Then Return True

      'business rules:  The number of processes in the job = the number of WMS_ProdWH records updated.
      'If job is complete then debit/credit outstanding quantity 
      typProcess = typMFG_Job.Processes(0)
      ' A result of 0 means no WMS_ProdWH row exists for the finished part in the finished-goods
      ' warehouse, which leads to the insert attempt below.
      lRowPos = clsProductWarehouse.GetProdWHID(_typConnection, typProcess.ProductID, typMFG_Job.FGWarehouseID, -1)
      ' Insert errors are only logged here; the lRowPos check after this block decides whether the
      ' method fails.
      Try
        ' The row is created only when both the warehouse ID and the product ID are positive;
        ' otherwise a missing row falls straight through to the failure below.
        If ((lRowPos = 0) And (typMFG_Job.FGWarehouseID > 0) And (typMFG_Job.ProductID > 0)) Then
          typProductWH.PrincipalID = -1
          typProductWH.WarehouseID = typMFG_Job.FGWarehouseID
          typProductWH.ProductID = typMFG_Job.ProductID
          ' Creates the row with PrincipalID -1, then reads its ID again so lRowPos points at the
          ' new row.
          clsProductWarehouse.InsertWMS_ProdWH(_typConnection, typProductWH, True, True, False)
          lRowPos = clsProductWarehouse.GetProdWHID(_typConnection, typProcess.ProductID, typMFG_Job.FGWarehouseID, 0)
        End If
      Catch ex As Exception
        clsCommonFunctions.DebugWriteline("clsMFGJOb(918) error adding wh/product:" & ex.Message)
      End Try
      If lRowPos = 0 Then
        _chlHandler.MLMsg_Handler("clsMFGJob_2", MsgBoxStyle.Exclamation, New String() {typProcess._ProductCode})
        clsCommonFunctions.DebugWriteline("**FAIL*** clsMFGJob(910) Product Not in Warehouse  lProdWHID = 0")
        Return False
      End If

      'update finished-goods warehouse for the outstanding qty of the job
      strSQL = " UPDATE WMS_ProdWH "

      ' The flag chooses between the forecast and the live on-order column, so forecast and real
      ' jobs are never mixed in one figure.
      If bIsForecast = True Then
        strSQL += "   SET FcstMFGOnOrderQty = FcstMFGOnOrderQty + " & typMFG_Job.OutstandingQuantity
      Else
        strSQL += "   SET MFGOnOrderQty = MFGOnOrderQty + " & typMFG_Job.OutstandingQuantity
      End If

      strSQL += " WHERE ID = " & lRowPos

      ' Assigning to the function name sets the value returned if a later step exits without an
      ' explicit Return.
      CommitStock = _dbcConnector.ExecTransaction(strSQL)
      If CommitStock = False Then
        clsCommonFunctions.DebugWriteline("***FAIL*** clsMFGJob(922) could not update WMS_ProdWH  ID=" & lRowPos)
        Return False
      End If

      ' Net quantity still to be committed for each input product ID, built from the process lines
      ' and then adjusted by the variance lines.
      Dim lInputSOH As New Dictionary(Of Long, Decimal)

      ' Starting at index 1 skips the finished part. Lines flagged _ParentDebitAssemblyOnly and
      ' lines applied to a sub-job add nothing here.
      For lCount = 1 To typMFG_Job.Processes.Length - 1 'first process is the main finished part
        typProcess = typMFG_Job.Processes(lCount)
        If Not (typProcess._ParentDebitAssemblyOnly) And typProcess.AppliedToSubJobID = 0 Then
          If lInputSOH.ContainsKey(typProcess.ProductID) = False Then
            lInputSOH.Add(typProcess.ProductID, 0)
          End If
          ' Quantity per assembly times outstanding assemblies; for example SOHQuantity 2 with 5
          ' outstanding adds 10. Repeated lines for the same product accumulate.
          lInputSOH(typProcess.ProductID) += (typProcess.SOHQuantity * typMFG_Job.OutstandingQuantity)
        End If
      Next

      For lCount = 0 To typMFG_Job.VarianceLines.Length - 1
        typVariance = typMFG_Job.VarianceLines(lCount)

        ' Only the unallocated part of a variance counts, and fully allocated lines are skipped.
        If (typVariance.Quantity - typVariance.AmountAllocated) <> 0 Then
          ' cls_MFG_JobVariance value   =   1 increase the qty of a part in the assy bom to consume
          ' cls_MFG_JobVariance value   =   2 Alternate Qty
          ' cls_MFG_JobVariance value   =   3 Alternate Part
          Select Case typVariance.VariationType
            ' Moves the unallocated quantity from the original product to its replacement. For
            ' example, A at 10 with Quantity 4 and AmountAllocated 1 becomes A = 7 and the new
            ' product = 3.
            Case eMFGJobVariationType.Substitutions 'decrement qty
              If lInputSOH.ContainsKey(typVariance.ProductID) = False Then
                lInputSOH.Add(typVariance.ProductID, 0)
              End If
              lInputSOH(typVariance.ProductID) -= (typVariance.Quantity - typVariance.AmountAllocated)
              If lInputSOH.ContainsKey(typVariance.NewProductID) = False Then
                lInputSOH.Add(typVariance.NewProductID, 0)
              End If
              lInputSOH(typVariance.NewProductID) += (typVariance.Quantity - typVariance.AmountAllocated)
            ' Adds the unallocated quantity to the product; variance types not matched by either
            ' case change nothing.
            Case eMFGJobVariationType.CompVariations
              If lInputSOH.ContainsKey(typVariance.ProductID) = False Then
                lInputSOH.Add(typVariance.ProductID, 0)
              End If
              lInputSOH(typVariance.ProductID) += (typVariance.Quantity - typVariance.AmountAllocated)
          End Select
        End If
      Next lCount

      ' Input parts are posted to the job's WarehouseID, not the finished-goods warehouse, using
      ' the same find-or-create step as the finished part. The first product that fails ends the
      ' method, and updates already run in this call are not undone here.
      For Each lProdID As Long In lInputSOH.Keys
        lRowPos = clsProductWarehouse.GetProdWHID(_typConnection, lProdID, typMFG_Job.WarehouseID, -1)
        Try
          If ((lRowPos = 0) And (typMFG_Job.WarehouseID > 0) And (lProdID > 0)) Then
            typProductWH.PrincipalID = -1
            typProductWH.WarehouseID = typMFG_Job.WarehouseID
            typProductWH.ProductID = lProdID
            clsProductWarehouse.InsertWMS_ProdWH(_typConnection, typProductWH, True, True, False)
            lRowPos = clsProductWarehouse.GetProdWHID(_typConnection, lProdID, typMFG_Job.WarehouseID, 0)
            clsCommonFunctions.DebugWriteline("clsMFGJOB(977) add wh/productID:" & lProdID & " warehouseID:" & typMFG_Job.WarehouseID)
          End If
        Catch ex As Exception
          clsCommonFunctions.DebugWriteline("clsMFGJOb(978) error adding wh/product:" & ex.Message)
        End Try

        ' Fetches the product's code through GetDetails only so the warning can name the product.
        If lRowPos = 0 Then
          Dim objProduct As New clsProduct
          Dim strOut1 As String = ""
          Dim strOut2 As String = ""
          objProduct.GetDetails(lProdID, strOut1, strOut2, "", "", eSearchField.ProductCode, _typConnection.chlHandler)
          _chlHandler.MLMsg_Handler("clsMFGJob_2", MsgBoxStyle.Exclamation, New String() {strOut1})
          clsCommonFunctions.DebugWriteline("***FAIL*** clsMFGJOB(988) product:" & strOut1 & " not in warehouseID:" & typMFG_Job.WarehouseID)
          Return False
        End If

        ' Material already picked but not yet used is taken off what is still needed. For example,
        ' 7 needed with PickedQty 5 and UsedQty 2 leaves 4. A shortfall below zero is clamped to
        ' 0, and only the first row matching the product is used.
        Dim decJobMaterial As Decimal = lInputSOH(lProdID)
        If typMFG_Job._OutstandingPartsView IsNot Nothing Then
          ' Setting RowFilter changes the job's shared view, and after the loop it is left
          ' filtered to the last product.
          typMFG_Job._OutstandingPartsView.RowFilter = "ProductID = " & lProdID
          If typMFG_Job._OutstandingPartsView.Count > 0 Then
            Dim drv As DataRowView = typMFG_Job._OutstandingPartsView(0)
            ' With no picked quantity the full requirement is committed.
            If Not IsDBNull(drv.Item("PickedQty")) Then
              decJobMaterial -= (drv.Item("PickedQty") - drv.Item("UsedQty"))
              If decJobMaterial < 0 Then
                decJobMaterial = 0
              End If
            End If
            drv = Nothing
          End If
        End If

        ' Zero totals cause no update. Negative totals, for example from a substitution with
        ' nothing picked, are still posted and lower the committed quantity.
        If decJobMaterial = 0 Then
          Continue For
        End If

        strSQL = " UPDATE WMS_ProdWH "

        If bIsForecast = True Then
          strSQL += "   SET FcstMFGCommittedQty = FcstMFGCommittedQty + " & decJobMaterial
        Else
          strSQL += "   SET MFGCommittedQty = MFGCommittedQty + " & decJobMaterial
        End If

        strSQL += " WHERE ID = " & lRowPos

        CommitStock = _dbcConnector.ExecTransaction(strSQL)
        If CommitStock = False Then
          clsCommonFunctions.DebugWriteline("***FAIL*** clsMFGJob(986) could not update WMS_ProdWH  ID=" & lRowPos)
          Return False
        End If

      Next

      Return True

    Catch ex As Exception
      ' Reports through the handler with this method's name and returns False; statements already
      ' executed stay applied.
      Me._chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      Return False
    End Try
   
  End Function
  ''' <summary>
  ''' Runs four independent UPDATE statements, one each for committed, forecast committed, on-order
  ''' and forecast on-order. A failing statement does not stop the following ones, and no error is
  ''' raised to the caller; only the boolean result is logged.
  ''' </summary>
  Public Sub ProdWH_Totals_AllJobs()
    'recalc the ProdWH.MFGCommittedQty/FCSTMFGCommittedQty from the MFG_JobProcess
    Dim strSQL As String = ""
    Dim bReturn As Boolean
    Dim msg As String

    ' Each status ID is looked up by its NumField1 code in the MFG_JOB_STATUS parameters. Only the
    ' complete, committed and requisitioned IDs feed the IN list built below.
    Dim lStatusIdForecast As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 6, ReturnTypes.NumField1, False)
    Dim lStatusIdJobComplete As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 2, ReturnTypes.NumField1, False)
    Dim lStatusIdCommitted As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 3, ReturnTypes.NumField1, False)
    Dim lStatusIdRequisitioned As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 4, ReturnTypes.NumField1, False)
    Dim lStatusIdCancelled As Long = clsParamVar.GetID(_typConnection, "MFG_JOB_STATUS", 1, ReturnTypes.NumField1, False)

    strSQL = ""
    ' For example, IDs 12, 13 and 14 give "12, 13, 14 ", which is inserted into every live-status
    ' IN clause.
    Dim strJobStatusIN As String = lStatusIdJobComplete & ", " & lStatusIdCommitted & ", " & lStatusIdRequisitioned & " "
    clsCommonFunctions.DebugWriteline("clsMFGJob(1195)  start sql:" & Format(Date.Now, "HH:mm:ss"))


    ' Sums four grouped sources per product and warehouse through UNION ALL, then totals them per
    ' pair. The LEFT JOIN plus ISNULL sets rows with no job activity to 0, and the final WHERE
    ' writes only rows whose value changes.
    strSQL = " UPDATE WMS_ProdWH"
    strSQL += " SET MFGCommittedQty = ISNULL(ALLLines.TotalQty, 0)"
    strSQL += " FROM WMS_ProdWH"
    strSQL += " LEFT JOIN ( SELECT SUM(TotalQty) As TotalQty, ProductID, WarehouseID"
    strSQL += " FROM"
    strSQL += " (SELECT "
    strSQL += " Sum(TotalJobProcessQty) As TotalQty, ProductID, WarehouseID"
    strSQL += " FROM"
    ' Every non-top-level process line contributes quantity per assembly times the job's
    ' outstanding quantity. Unlike CommitStock, there is no sub-job or parent-debit exclusion
    ' here.
    strSQL += " (SELECT (JP.SOHQuantity * J.OutstandingQuantity) AS TotalJobProcessQty , JP.ProductID, J.WarehouseID "
    strSQL += " FROM MFG_JobProcess JP"
    strSQL += " INNER JOIN MFG_Job J ON J.ID = JP.JobID	"
    strSQL += " AND J.StatusID IN (" & strJobStatusIN & ")"
    strSQL += " WHERE (JP.TopLevel = 0)"
    strSQL += " ) As TmpTable"
    strSQL += " GROUP BY ProductID, WarehouseID"
    strSQL += " UNION ALL"
    strSQL += " 	SELECT 	"
    strSQL += "  Sum(TotalJobVarianceQty) As TotalJobVarianceQty, ProductID, WarehouseID"
    strSQL += " FROM"
    strSQL += " (SELECT "
    ' VariationType 2 adds the unallocated quantity to the original product, and every other type
    ' subtracts it.
    strSQL += " 	CASE WHEN JV.VariationType = 2 THEN " 'Alternate Qty
    strSQL += " 	(JV.Quantity - JV.AmountAllocated) "
    strSQL += " 	ELSE "
    strSQL += " 	(JV.Quantity - JV.AmountAllocated) * -1 "
    strSQL += " End"
    strSQL += " 	As TotalJobVarianceQty, JV.ProductID, J.WarehouseID"
    strSQL += " FROM"
    strSQL += " MFG_JobVariance JV"
    strSQL += " 	INNER JOIN MFG_Job J ON J.ID = JV.JobID	"
    strSQL += " 	AND J.StatusID IN (" & strJobStatusIN & ")"
    strSQL += " ) As TmpTable"
    strSQL += " GROUP BY ProductID, WarehouseID"
    strSQL += " UNION ALL"
    strSQL += " SELECT 	"
    strSQL += "  Sum(TotalJobVarianceQty) As TotalJobVarianceQty, ProductID, WarehouseID"
    strSQL += " FROM"
    ' VariationType 1 also credits the unallocated quantity to NewProductID. With Quantity 4 and
    ' AmountAllocated 1, the old product nets -3 and the new one +3.
    strSQL += " 	(SELECT " 'Alternate Part
    strSQL += " 	(JV.Quantity - JV.AmountAllocated) As TotalJobVarianceQty, JV.NewProductID As ProductID"
    strSQL += " 			, J.WarehouseID"
    strSQL += " FROM"
    strSQL += " MFG_JobVariance JV"
    strSQL += " INNER JOIN MFG_Job J ON J.ID = JV.JobID	"
    strSQL += " 	AND J.StatusID IN (" & strJobStatusIN & ")"
    strSQL += " WHERE(JV.VariationType = 1)"
    strSQL += " 	) As TmpTable"
    strSQL += " 	GROUP BY ProductID, WarehouseID"
    strSQL += " UNION ALL"
    strSQL += " SELECT "
    strSQL += " Sum(TotalPartUsedQty) As TotalPartUsedQty, ProductID, WarehouseID"
    strSQL += " FROM"
    strSQL += " ( SELECT "
    ' Picked-but-unused parts reduce the total without the zero clamp CommitStock applies. For
    ' example, 5 picked and 2 used gives -3.
    strSQL += " (JPU.PickedQty - JPU.UsedQty) * -1 As TotalPartUsedQty, JPU.ProductID, J.WarehouseID"
    strSQL += " FROM"
    strSQL += " MFG_JobPartsUsed JPU"
    strSQL += " INNER JOIN MFG_Job J ON J.ID = JPU.JobID	"
    strSQL += " 	AND J.StatusID IN (" & strJobStatusIN & ")"
    strSQL += " 	) As TmpTable"
    strSQL += " 	GROUP BY ProductID, WarehouseID"
    strSQL += " ) AS TmpTable"
    strSQL += " GROUP BY ProductID, WarehouseID"
    strSQL += " ) As AllLines ON AllLines.ProductID = WMS_ProdWH.ProductID AND WMS_ProdWH.WarehouseID = AllLines.WarehouseID"
    strSQL += " LEFT JOIN Product P ON WMS_ProdWH.ProductID = P.ID"
    strSQL += " WHERE(ISNULL(ALLLines.TotalQty, 0) <> ISNULL(WMS_ProdWH.MFGCommittedQty, 0))"

    ' The error text is captured but the method carries on to the next statement whatever the
    ' outcome.
    bReturn = _dbcConnector.ExecSQL(strSQL)
    If _dbcConnector.GetErrorException IsNot Nothing Then
      msg = _dbcConnector.GetErrorException.ToString
    End If
    clsCommonFunctions.DebugWriteline("clsMFGJob(1296)  end SQL1:" & Format(Date.Now, "HH:mm:ss") & " result:" & bReturn.ToString())

    ' Same calculation for forecast jobs, with the status ID resolved inside SQL from the active
    ' Param row. If no active row exists, the variable is NULL, the IN clause matches no job, and
    ' every differing forecast committed quantity is reset to 0.
    strSQL = " DECLARE @JobStatus_Forecast AS BIGINT"
    strSQL += " SET @JobStatus_Forecast = (SELECT ID FROM [Param] WHERE [Param] = 'MFG_JOB_STATUS' AND Numfield1 = 6 AND Active = 1)"
    strSQL += " UPDATE 	WMS_ProdWH SET FCSTMFGCommittedQty = ISNULL(ALLLines.TotalQty, 0)"
    strSQL += " FROM WMS_ProdWH"
    strSQL += " LEFT JOIN (SELECT "
    strSQL += " SUM(TotalQty) As TotalQty, ProductID, WarehouseID"
    strSQL += " FROM ("
    strSQL += " SELECT Sum(TotalJobProcessQty) As TotalQty, ProductID, WarehouseID"
    strSQL += " FROM"
    strSQL += "	 (SELECT (JP.SOHQuantity * J.OutstandingQuantity) AS TotalJobProcessQty , JP.ProductID, J.WarehouseID "
    strSQL += " FROM MFG_JobProcess JP"
    strSQL += " INNER JOIN MFG_Job J ON J.ID = JP.JobID	"
    strSQL += " AND J.StatusID IN (@JobStatus_Forecast)"
    strSQL += " WHERE(JP.TopLevel = 0)"
    strSQL += ") As TmpTable"
    strSQL += " GROUP BY ProductID, WarehouseID"
    strSQL += " UNION ALL"
    strSQL += "		SELECT 	"
    strSQL += "	  Sum(TotalJobVarianceQty) As TotalJobVarianceQty"
    strSQL += ", ProductID"
    strSQL += ", WarehouseID"
    strSQL += " FROM"
    strSQL += " (SELECT "
    strSQL += " CASE WHEN JV.VariationType = 2 THEN " 'Alternate Qty
    strSQL += " (JV.Quantity - JV.AmountAllocated) "
    strSQL += " ELSE "
    strSQL += " (JV.Quantity - JV.AmountAllocated) * -1 "
    strSQL += " End"
    strSQL += "	As TotalJobVarianceQty, JV.ProductID, J.WarehouseID"
    strSQL += " FROM"
    strSQL += " MFG_JobVariance JV"
    strSQL += " INNER JOIN MFG_Job J ON J.ID = JV.JobID	"
    strSQL += " AND J.StatusID IN (@JobStatus_Forecast)"
    strSQL += ") As TmpTable"
    strSQL += " GROUP BY ProductID, WarehouseID"
    strSQL += " UNION ALL"
    strSQL += " SELECT 	"
    strSQL += " Sum(TotalJobVarianceQty) As TotalJobVarianceQty, ProductID, WarehouseID"
    strSQL += " FROM "
    strSQL += " (SELECT " 'Alternate Part
    strSQL += " (JV.Quantity - JV.AmountAllocated) As TotalJobVarianceQty"
    strSQL += ", JV.NewProductID As ProductID, J.WarehouseID"
    strSQL += " FROM"
    strSQL += " MFG_JobVariance JV"
    strSQL += " INNER JOIN MFG_Job J ON J.ID = JV.JobID	"
    strSQL += " AND J.StatusID IN (@JobStatus_Forecast)"
    strSQL += " WHERE(JV.VariationType = 1)"
    strSQL += ") As TmpTable"
    strSQL += " GROUP BY ProductID, WarehouseID"
    strSQL += " UNION ALL"
    strSQL += " SELECT "
    strSQL += " Sum(TotalPartUsedQty) As TotalPartUsedQty, ProductID, WarehouseID"
    strSQL += " FROM"
    strSQL += " (SELECT "
    strSQL += "	(JPU.PickedQty - JPU.UsedQty) * -1 As TotalPartUsedQty, JPU.ProductID, J.WarehouseID"
    strSQL += " FROM"
    strSQL += " MFG_JobPartsUsed JPU"
    strSQL += " INNER JOIN MFG_Job J ON J.ID = JPU.JobID	"
    strSQL += "	AND J.StatusID IN (@JobStatus_Forecast)"
    strSQL += ") As TmpTable"
    strSQL += " GROUP BY ProductID, WarehouseID"
    strSQL += ") AS TmpTable"
    strSQL += " GROUP BY ProductID, WarehouseID"
    strSQL += ") As AllLines "
    strSQL += " ON AllLines.ProductID = WMS_ProdWH.ProductID AND WMS_ProdWH.WarehouseID = AllLines.WarehouseID"
    strSQL += " WHERE(ISNULL(ALLLines.TotalQty, 0) <> ISNULL(WMS_ProdWH.FCSTMFGCommittedQty, 0))"
    ' Runs the forecast committed recalculation; as before, the outcome is only captured and
    ' logged.
    bReturn = _dbcConnector.ExecSQL(strSQL)
    If _dbcConnector.GetErrorException IsNot Nothing Then
      msg = _dbcConnector.GetErrorException.ToString
    End If
    clsCommonFunctions.DebugWriteline("clsMFGJob(1386)  end SQL2:" & Format(Date.Now, "HH:mm:ss") & " result:" & bReturn.ToString())


    '******* recalc the finished part MFGOnOrderQty/FCSTMFGOnOrderQty *********
    strSQL = " UPDATE WMS_ProdWH"
    ' On-order for a finished product is the sum of OutstandingQuantity over live-status jobs,
    ' grouped by the job's ProductID and WarehouseID.
    strSQL += " SET MFGOnOrderQty = ISNULL(Lines.SOHQuantity, 0)"
    strSQL += "  FROM WMS_ProdwH"
    strSQL += " LEFT JOIN ("
    strSQL += " 	SELECT SUM(MFG_Job.OutstandingQuantity) AS SOHQuantity, MFG_Job.ProductID, MFG_Job.WarehouseID"
    strSQL += " FROM MFG_Job"
    ' Jobs with nothing outstanding are left out so they don't create zero-valued groups.
    strSQL += " WHERE (MFG_Job.OutstandingQuantity <> 0)"
    strSQL += "  AND MFG_Job.StatusID IN (" & strJobStatusIN & ")"
    strSQL += "  GROUP BY MFG_Job.ProductID, MFG_Job.WarehouseID"
    strSQL += " ) AS Lines ON Lines.ProductID = WMS_ProdWH.ProductID"
    strSQL += " AND Lines.WarehouseID=  WMS_ProdWH.WarehouseID"
    strSQL += " WHERE (WMS_ProdWH.MfgOnOrderQty <> ISNULL(Lines.SOHQuantity, 0))"
    ' Runs the on-order recalculation; the method continues whatever it returns.
    bReturn = _dbcConnector.ExecSQL(strSQL)
    If _dbcConnector.GetErrorException IsNot Nothing Then
      msg = _dbcConnector.GetErrorException.ToString
    End If
    clsCommonFunctions.DebugWriteline("clsMFGJob(1413)  end SQL3:" & Format(Date.Now, "HH:mm:ss") & " result:" & bReturn.ToString())

    ' Forecast on-order uses the same Param lookup as the forecast committed statement, so with no
    ' active forecast row every differing forecast on-order quantity becomes 0.
    strSQL = " DECLARE @Forecast AS BIGINT"
    strSQL += " SET @Forecast = (SELECT ID FROM [Param] WHERE [Param] = 'MFG_JOB_STATUS' AND Numfield1 = 6 AND Active = 1)"
    strSQL += " UPDATE WMS_ProdWH"
    strSQL += " SET FCSTMFGOnOrderQty = ISNULL(Lines.SOHQuantity, 0)"
    strSQL += " FROM WMS_ProdwH"
    strSQL += " LEFT JOIN ("
    strSQL += " SELECT SUM(MFG_Job.OutstandingQuantity) AS SOHQuantity, MFG_Job.ProductID, MFG_Job.WarehouseID"
    strSQL += " FROM MFG_Job"
    strSQL += " WHERE(MFG_Job.OutstandingQuantity <> 0)"
    strSQL += " AND MFG_Job.StatusID IN (@Forecast) "
    strSQL += " GROUP BY MFG_Job.ProductID, MFG_Job.WarehouseID"
    strSQL += " ) AS Lines ON Lines.ProductID = WMS_ProdWH.ProductID"
    strSQL += "  AND Lines.WarehouseID=  WMS_ProdWH.WarehouseID"
    strSQL += "  left join Product on product.ID = wms_prodwh.productid"
    strSQL += "  WHERE(WMS_ProdWH.FCSTMFGOnOrderQty <> ISNULL(Lines.SOHQuantity, 0))"


    ' Last of the four statements; its result is only logged before the method ends.
    bReturn = _dbcConnector.ExecSQL(strSQL)
    If _dbcConnector.GetErrorException IsNot Nothing Then
      msg = _dbcConnector.GetErrorException.ToString
    End If
    clsCommonFunctions.DebugWriteline("clsMFGJob(1438)  end SQL4:" & Format(Date.Now, "HH:mm:ss") & " result:" & bReturn.ToString())

  End Sub

End Class
