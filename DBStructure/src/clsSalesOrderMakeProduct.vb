Imports CentralHandlerLibrary.Enums.ReturnVals
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary.Enums.ProcessTypes
Imports System.Reflection
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Classes
Imports LANTAVIA_DX_Controls
Imports CentralHandlerLibrary.Enums
Imports System.Data.OleDb
Imports System.Windows.Forms

Public Class clsSalesOrderMakeProduct

    ''' <summary>
    ''' Checking the group of Sales Order Lines to find any which need make products - both make new and make existing
    ''' </summary>
    ''' <param name="lstSalesOrder">REQUIRED    :   The sales order being processed</param>
    ''' <param name="eProcessMode">REQUIRED    :   What process are we doing, new, saving edit, cancelling edit etc</param>
    ''' <param name="typConnection">REQUIRED    :   Connection Class</param>
    ''' <returns>False or True</returns>
    ''' <remarks>
    ''' Application.DoEvents() is called inside each loop iteration so the
    ''' UI message pump is serviced after each MasterBatch/VALLATRO_Job window is opened and
    ''' before the next one is created, preventing the stacking of disabled windows.
    '''
    ''' If a JOB or BATCH already exists for
    ''' a MAKE ITEM then simply warn the user as the quantity remains the
    ''' same and edit the Job or Masterbatch details if the qty is changed.
    ''' </remarks>
    Public Shared Function RedirectUserAfterTakingOrder(ByRef lstSalesOrder As List(Of cls_SalesOrder), _
                                                        ByVal eProcessMode As eSalesOrderProcessMode, _
                                                        ByVal typConnection As IConnectionVars) As Boolean

        Dim res As MsgBoxResult
        Dim hsCodesForMakeProduct As Hashtable
        Dim bProductsOrdered As Boolean
        Dim bHasMakeProducts As Boolean
        Dim bHasMakeExistingProducts As Boolean
        Dim idx As Integer
        Dim intNewWindowsOpened As Integer
        Dim intEditWindowsOpened As Integer

        Try
            Dim strAllProductCodes As String
            Dim strAllExistingProductCodes As String

            hsCodesForMakeProduct = New Hashtable

            Dim lstRec As List(Of cls_MakeOrderLine)
            Dim lstNewProdCodes As List(Of String)
            Dim lstExistingProdCodes As List(Of String)

            lstRec = New List(Of cls_MakeOrderLine)
            lstNewProdCodes = New List(Of String)
            lstExistingProdCodes = New List(Of String)

            Dim typDefaultValueVars As New clsDefaultValueVar(typConnection, "SALES_ORDER")

            'DO NOT PROCESS FOR THESE PROCESS MODES
            Select Case eProcessMode
                ' These modes return before any lookups, module checks or prompts are made.
                Case eSalesOrderProcessMode.CANCELLING_EDIT,
                     eSalesOrderProcessMode.TAKING_ORDERS_V1,
                     eSalesOrderProcessMode.TAKING_ORDERS_V2

                    Return False

            End Select

            If typDefaultValueVars Is Nothing Then
                typDefaultValueVars = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            End If

            ' With neither module installed there is nothing to create or edit.
            If Not clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.MFG, typConnection, False) AndAlso Not clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.BAK, typConnection, False) Then
                Return False
            End If

            ' Prompting happens only when the PROMPT_MAKE_JOB default holds the same value as Yes.
            ' Any other setting skips the whole process.
            If Val(typDefaultValueVars.GetValue("PROMPT_MAKE_JOB", EnumReturnValue.intValue)) <> Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                Return False
            End If

            Dim bModInst_BAK As Boolean
            Dim bModInst_MFG As Boolean

            bModInst_MFG = clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.MFG, typConnection, False)
            bModInst_BAK = clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.BAK, typConnection, False)

            ' When both modules are installed, manufacturing wins. Every later branch tests BAK
            ' first, so clearing it here is what sends all work to jobs rather than batches.
            If bModInst_MFG Then
                bModInst_BAK = False
            End If

            Dim lSalesOrderLineOperationalStatusID_Forecast As Long

            lSalesOrderLineOperationalStatusID_Forecast = Val(typConnection.prmParameters.GetParamID("SALES_ORDER_PHYSICAL_STATUS", SearchParam_Types.SearchParam_List, eSalesOrdPhysicalStatus.Forecast, SearchParam_SortByTypes.ListOrder))

            bProductsOrdered = False

            hsCodesForMakeProduct.Clear()

            For Each sal_Ord As cls_SalesOrder In lstSalesOrder

                'IF ANY NEW MAKE PRODUCTS THEN RETURN TRUE
                If OrderedAMakeProduct(sal_Ord, hsCodesForMakeProduct, lSalesOrderLineOperationalStatusID_Forecast, typConnection) Then

                    bProductsOrdered = True

                End If
            Next

            If bProductsOrdered = False Then
                Return False
            End If

            lstNewProdCodes.Clear()
            lstExistingProdCodes.Clear()

            For Each de As DictionaryEntry In hsCodesForMakeProduct
                Dim typRec As cls_MakeOrderLine

                typRec = DirectCast(de.Value, cls_MakeOrderLine)

                ' Records without a positive ProductID are dropped here and are never looked up,
                ' prompted for or opened.
                If typRec.ProductID > 0 Then

                    ' These lookups fill in JobOrBatchAlreadyExists, bJobOrBatchUnchanged and the
                    ' MasterBatchID or MFGJobID that the prompts and windows below rely on. They
                    ' must run before the list is split into new and existing lines.
                    If bModInst_BAK Then
                        'NEED TO GET THE MasterBatchID
                        CheckFormulationsIfBatchExists(typRec, typConnection)
                    ElseIf bModInst_MFG Then
                        'NEED TO GET THE MFGJobID
                        CheckManufacturingIfJobExists(typRec, typConnection)
                    End If

                    lstRec.Add(typRec)

                End If
            Next

            ' Sorting uses CompareTo below, so lines wanted later come before lines wanted
            ' earlier, and the new and edit windows open in that order. A line with no DateWanted
            ' compares equal to every other line, so where it ends up is not fixed.
            lstRec.Sort()

            bHasMakeProducts = False
            bHasMakeExistingProducts = False

            'GO THROUGH EACH RECORD
            'IF IT IS A NEW JOB OR BATCH ADD THE PRODUCT CODE TO THE STRING FOR THE WARNING

            'IF JOB OR BATCH EXISTS THEN ADD THE PRODUCT CODE TO THE STRING FOR THE WARNING
            'WARNING TO CONFIRM USER IS SURE OF CHANGING THINGS. IF YES WILL CYCLE THROUGH THE
            'BELOW WHERE IT WILL CHECK THE VALUES HAVE CHANGED.

            For idx = 0 To lstRec.Count - 1

                ' Lines whose job or batch exists and still matches are skipped altogether. They
                ' get no prompt and no window.
                If lstRec(idx).JobOrBatchAlreadyExists = True Then

                    If lstRec(idx).bJobOrBatchUnchanged = False Then

                        bHasMakeExistingProducts = True

                        ' Product codes are de-duplicated only for the message text. A window is
                        ' still opened for every line, so two lines of one product open two
                        ' windows.
                        If lstExistingProdCodes.Contains(lstRec(idx).ProductCode) = False Then
                            lstExistingProdCodes.Add(lstRec(idx).ProductCode)
                        End If

                    End If

                Else

                    bHasMakeProducts = True

                    If lstNewProdCodes.Contains(lstRec(idx).ProductCode) = False Then
                        lstNewProdCodes.Add(lstRec(idx).ProductCode)
                    End If

                End If    'IF JOBORBATCHALREADYEXISTS

            Next    ' NEXT IDX

            'CREATE NEW WARNING STATEMENTS
            strAllProductCodes = String.Join(", ", lstNewProdCodes.ToArray())
            strAllExistingProductCodes = String.Join(", ", lstExistingProdCodes.ToArray())

            'IF ANY NEW BATCHES OR JOBS NEED CREATING
            If bHasMakeProducts Then

                'GET THE APPROPRIATE WARNING MESSAGE
                If bModInst_BAK Then
                    res = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_78", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strAllProductCodes)
                ElseIf bModInst_MFG Then
                    res = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_79", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strAllProductCodes)
                End If

                'IF DECIDE NOT TO CHANGE WHAT IS THERE THEN DON'T
                If res = MsgBoxResult.Yes Then

                    For idx = 0 To lstRec.Count - 1

                        ' Only lines with no job or batch get an entry window. Existing ones are
                        ' handled by the edit prompt further down.
                        If lstRec(idx).JobOrBatchAlreadyExists = False Then

                            If bModInst_BAK Then

                                Dim clsNewMsterBatch As clsSalesOrderMakeProductInterface

                                If lstRec(idx).IsForecast Then
                                    clsNewMsterBatch = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumasterbatchforecast_entry", False)
                                Else
                                    clsNewMsterBatch = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumasterbatch_entry", False)
                                End If

                                clsNewMsterBatch.SalesOrderDetailHasChanged = True
                                clsNewMsterBatch.SalesOrderLineID = lstRec(idx).SalesOrderLineID
                                clsNewMsterBatch.Quantity = lstRec(idx).Quantity
                                clsNewMsterBatch.DateWanted = lstRec(idx).DateWanted

                                clsNewMsterBatch.Show()

                            ElseIf bModInst_MFG Then

                                Dim typNewJobMFG As clsSalesOrderMakeProductInterface

                                typNewJobMFG = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumfgjob_entry", False)

                                typNewJobMFG.SalesOrderDetailHasChanged = True
                                typNewJobMFG.ProductID = lstRec(idx).ProductID
                                typNewJobMFG.SalesOrderLineID = lstRec(idx).SalesOrderLineID
                                typNewJobMFG.Quantity = lstRec(idx).Quantity
                                typNewJobMFG.DateWanted = lstRec(idx).DateWanted

                                typNewJobMFG.Show()

                            End If

                            Application.DoEvents()

                            intNewWindowsOpened = intNewWindowsOpened + 1

                        End If    'NOT LSTREC(IDX).JOBORBATCHEXISTS

                    Next    'NEXT IDX

                End If    'IF RESPONSE FROM USER FOR SURE?

            End If    'IF BHASMAKEPRODUCTS - TRUE

            ' This message appears only if windows were actually opened. Answering No shows
            ' nothing.
            If intNewWindowsOpened > 0 Then
                If bModInst_BAK Then
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_85", MsgBoxStyle.Information, intNewWindowsOpened)
                ElseIf bModInst_MFG Then
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_86", MsgBoxStyle.Information, intNewWindowsOpened)
                End If
            End If

            ' This prompt is asked no matter how the user answered the new-items prompt.
            If bHasMakeExistingProducts Then

                'GET THE APPROPRIATE WARNING MESSAGE
                If bModInst_BAK Then
                    res = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_80", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strAllExistingProductCodes)
                ElseIf bModInst_MFG Then
                    res = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_81", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strAllExistingProductCodes)
                End If

                'IF DECIDE NOT TO CHANGE WHAT IS THERE THEN DON'T
                If res = MsgBoxResult.Yes Then

                    For idx = 0 To lstRec.Count - 1

                        If lstRec(idx).JobOrBatchAlreadyExists = True And (lstRec(idx).bJobOrBatchUnchanged = False) Then

                            If bModInst_BAK Then

                                Dim typEditMasterBatch As clsSalesOrderMakeProductInterface

                                If lstRec(idx).IsForecast Then
                                    typEditMasterBatch = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumasterbatchforecast_edit", False)
                                Else
                                    typEditMasterBatch = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumasterbatch_edit", False)
                                End If

                                typEditMasterBatch.SalesOrderDetailHasChanged = True
                                ' Edit screens are given the existing batch or job ID rather than
                                ' the sales order line.
                                typEditMasterBatch.ReferenceID = lstRec(idx).MasterBatchID
                                typEditMasterBatch.Quantity = lstRec(idx).Quantity
                                typEditMasterBatch.DateWanted = lstRec(idx).DateWanted

                                typEditMasterBatch.Show()

                            ElseIf bModInst_MFG Then

                                Dim typEditMFGJob As clsSalesOrderMakeProductInterface
                                typEditMFGJob = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumfgjob_edit", False)

                                typEditMFGJob.SalesOrderDetailHasChanged = True
                                typEditMFGJob.ReferenceID = lstRec(idx).MFGJobID
                                typEditMFGJob.Quantity = lstRec(idx).Quantity
                                typEditMFGJob.DateWanted = lstRec(idx).DateWanted

                                typEditMFGJob.Show()

                            End If

                            Application.DoEvents()

                            intEditWindowsOpened = intEditWindowsOpened + 1

                        End If    'LSTREC(IDX).JOBORBATCHEXISTS AND NOT JOBORBATCHUNCHANGED

                    Next    'NEXT IDX

                End If    'IF RES IS YES?

            End If    'IF BHASMAKEEXISTINGPRODUCTS

            If intEditWindowsOpened > 0 Then
                If bModInst_BAK Then
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_87", MsgBoxStyle.Information, intEditWindowsOpened)
                ElseIf bModInst_MFG Then
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_88", MsgBoxStyle.Information, intEditWindowsOpened)
                End If
            End If

            ' Returns True whenever changed make lines were found, even if the user answered No to
            ' both prompts.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Used when changes have been made to a SalesOrder to see if the PR_SalesOrderLine products are in fact removed
    ''' </summary>
    ''' <param name="typSalesOrder">REQUIRED    :   The sales order being processed</param>
    ''' <param name="dtsProductDetail">REQUIRED    :   Dataset for the sales order line details</param>
    ''' <param name="typConnection">REQUIRED    :   Connection Class</param>
    ''' <returns>False or True</returns>
    Public Shared Function HasMakeProductBeenRemoved(ByRef typSalesOrder As cls_SalesOrder, _
                                                     ByRef dtsProductDetail As DataSet, _
                                                     ByVal typConnection As IConnectionVars) As Boolean
        Dim typProduct As cls_Product
        Dim bProductsExists As Boolean

        Dim idx As Integer
        Dim idxStockOnOrder As Integer

        Dim lstNewProdCodes As List(Of String)
        Dim lstExistingProdCodes As List(Of String)

        Dim lstNewJob As List(Of cls_MakeOrderLine)
        Dim lstExistingJob As List(Of cls_MakeOrderLine)

        Dim strAllNewProductCodes As String
        Dim strAllExistingProductCodes As String

        Dim intNewDeletedCount As Long
        Dim intExistingDeletedCount As Long

        intNewDeletedCount = 0
        intExistingDeletedCount = 0

        ' The result starts as True and becomes False only on missing input, a Cancel answer, a
        ' failed delete or cancel, or an unexpected error.
        HasMakeProductBeenRemoved = True

        Try

            If dtsProductDetail Is Nothing OrElse dtsProductDetail.Tables.Count < 1 OrElse typSalesOrder.SalesOrderLines Is Nothing Then
                Return False
            End If

            lstNewProdCodes = New List(Of String)
            lstExistingProdCodes = New List(Of String)

            lstNewJob = New List(Of cls_MakeOrderLine)
            lstExistingJob = New List(Of cls_MakeOrderLine)

            Dim typDeleteMFGJob As New clsMFGJob(typConnection)

            For idx = 0 To typSalesOrder.SalesOrderLines.Length - 1

                bProductsExists = False

                ' Empty slots in the lines array are treated as still present and are never
                ' cancelled.
                If typSalesOrder.SalesOrderLines(idx) Is Nothing Then
                    bProductsExists = True
                    Continue For
                End If

                ' A line counts as removed only when no row in the detail table has the same
                ' ProductID. If the product is still ordered on any other row, the line is kept.
                For idxStockOnOrder = 0 To dtsProductDetail.Tables(0).Rows.Count - 1
                    If Val(dtsProductDetail.Tables(0).Rows(idxStockOnOrder).Item("ProductID")) = typSalesOrder.SalesOrderLines(idx).ProductID Then
                        bProductsExists = True
                        Exit For
                    End If
                Next

                'NOT ONE OF THE ITEMS IN PR_SALESORDERLINE EXISTS IN THE PARENTS SALES_ORD_LINE PRODUCTS
                If bProductsExists = False Then

                    Dim typMakeOrderLine As cls_MakeOrderLine

                    typMakeOrderLine = New cls_MakeOrderLine

                    typProduct = clsProduct.GetProduct(typConnection, typSalesOrder.SalesOrderLines(idx).ProductID, False, False)

                    'CHECK IF THE PRODUCT HAS AN ASSOCIATED FORMULATION
                    If typProduct.MakeItem = YesNoType.Yes Then

                        typMakeOrderLine.SalesOrderLineID = typSalesOrder.SalesOrderLines(idx).ID
                        typMakeOrderLine.ProductID = typProduct.ID
                        typMakeOrderLine.Quantity = typSalesOrder.SalesOrderLines(idx).QtyOrdered
                        typMakeOrderLine.ProductCode = typProduct.Code

                        ' The batch lookup is tried first. Lines with a master batch go to
                        ' lstNewJob, and only lines without one are checked for a manufacturing
                        ' job and put in lstExistingJob.
                        If CheckFormulationsIfBatchExists(typMakeOrderLine, typConnection) Then

                            If lstNewProdCodes.Contains(typProduct.Code) = False Then
                                lstNewProdCodes.Add(typProduct.Code)
                            End If

                            lstNewJob.Add(typMakeOrderLine)

                        Else    'CHECK FORMULATION IF BATCH EXISTS

                            If CheckManufacturingIfJobExists(typMakeOrderLine, typConnection) Then

                                If lstExistingProdCodes.Contains(typProduct.Code) = False Then
                                    lstExistingProdCodes.Add(typProduct.Code)
                                End If

                                lstExistingJob.Add(typMakeOrderLine)

                            End If    'CHECK NEW JOB IF EXISTS

                        End If    'CHECK FORMULATION IF BATCH EXISTS

                    End If    'CHECK PRODUCT HAS MATCHING FORMULATION

                End If    'IF BPRODEXISTS = FALSE

            Next    'NEXT IDX

            'ARE THERE ANY NEW FORMULATIONS OR MAKE ITEMS AFFECTED
            If lstNewJob.Count > 0 Then
                Dim resp As MsgBoxResult
                Dim idxNum As Integer

                strAllNewProductCodes = String.Join(", ", lstNewProdCodes.ToArray())

                'MASTER BATCHES
                resp = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_89", _
                                                                             MsgBoxStyle.Critical + _
                                                                             MsgBoxStyle.OkCancel + _
                                                                             MsgBoxStyle.AbortRetryIgnore + _
                                                                             MsgBoxStyle.Question, _
                                                                             lstNewJob.Count, _
                                                                             strAllNewProductCodes)

                If resp = MsgBoxResult.Cancel Then
                    Return False
                ElseIf resp = MsgBoxResult.Yes Then

                    For idxNum = 0 To lstNewJob.Count - 1

                        Dim intMasterBatchID As Long
                        Dim intParentFormID As Long
                        Dim bIsParentFormNew As Boolean

                        intMasterBatchID = lstNewJob(idxNum).MasterBatchID
                        intParentFormID = 0
                        bIsParentFormNew = False

                        If clsMasterBatch.DeleteMasterBatch(intMasterBatchID, intParentFormID, bIsParentFormNew, typConnection, Nothing, Nothing) Then

                            intNewDeletedCount = intNewDeletedCount + 1

                        Else

                            ' A failed delete does not stop the loop. The remaining batches are
                            ' still tried, and only the overall result becomes False.
                            HasMakeProductBeenRemoved = False 'FAILED TO CANCEL MAKE PRODUCT FORMULATION

                        End If    'IF CLSMASTERBATCH.DELETEMASTERBATCH

                    Next    'IDXNUM

                End If

            End If    'IF lstNewJob.Count > 0

            If lstExistingJob.Count > 0 Then
                Dim resp As MsgBoxResult
                Dim idxNum As Integer

                strAllExistingProductCodes = String.Join(", ", lstExistingProdCodes.ToArray())

                'MANUFACTURING JOBS
                resp = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_90", _
                                                                             MsgBoxStyle.Critical + _
                                                                             MsgBoxStyle.OkCancel + _
                                                                             MsgBoxStyle.AbortRetryIgnore + _
                                                                             MsgBoxStyle.Question, _
                                                                             lstExistingJob.Count, _
                                                                             strAllExistingProductCodes)

                ' Cancel here returns False even if batches were already deleted by the prompt
                ' above.
                If resp = MsgBoxResult.Cancel Then
                    Return False
                ElseIf resp = MsgBoxResult.Yes Then

                    For idxNum = 0 To lstExistingJob.Count - 1

                        If typDeleteMFGJob.CancelJob(lstExistingJob(idxNum).MFGJobID, False) Then

                            intExistingDeletedCount = intExistingDeletedCount + 1

                        Else

                            ' A failed cancel does not stop the loop. The remaining jobs are still
                            ' tried, and only the overall result becomes False.
                            HasMakeProductBeenRemoved = False 'FAILED TO CANCEL MAKE PROD MFGJOB

                        End If    'IF CLSMFGJOB.CANCELJOB

                    Next    'IDXNUM

                End If

            End If    'IF lstExistingJob.Count > 0

            ' The summary messages come after both prompts, so each one reports only what actually
            ' succeeded.
            If intNewDeletedCount > 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_91", MsgBoxStyle.Information, intNewDeletedCount)
            End If

            If intExistingDeletedCount > 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_92", MsgBoxStyle.Information, intExistingDeletedCount)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            HasMakeProductBeenRemoved = False
        End Try
    End Function

    ''' <summary>
    ''' CHECKS THE PRODUCT IS FOR MAKING OR SELLING AND ADD TO A LIST OF THOSE CODES TO BE DISPLAYED AFTER SOME ADDITIONAL CHECKS
    ''' </summary>
    ''' <param name="typSalesOrder">The sales order being processed</param>
    ''' <returns>Returns true if the product is a make product</returns>
    Public Shared Function OrderedAMakeProduct(ByVal typSalesOrder As cls_SalesOrder, _
                                               ByRef hstMakeProductCodes As Hashtable, _
                                               ByVal lOperationalStatusID_Forecast As Long, _
                                               ByVal typConnection As IConnectionVars) As Boolean

        Dim typSalesLine As cls_SalesOrderLine
        Dim typMakeOrderLine As cls_MakeOrderLine
        Dim typProduct As cls_Product
        Dim bHasMakeProduct As Boolean

        OrderedAMakeProduct = False

        Try

            With typSalesOrder
                If .SalesOrderLines Is Nothing Then
                    Exit Function
                End If

                For Each typSalesLine In .SalesOrderLines

                    With typSalesLine

                        ' Only lines whose quantity or despatch date differ from the values held
                        ' in _OrigQtyOrdered and _OrigDespatchDate are considered. Untouched lines
                        ' never reach the prompts.
                        If (.QtyOrdered <> ._OrigQtyOrdered) OrElse (.DespatchDate <> ._OrigDespatchDate) Then

                            typProduct = clsProduct.GetProduct(typConnection, typSalesLine.ProductID, False, False)

                            'CHECK IF THE PRODUCT HAS AN ASSOCIATED FORMULATION
                            If typProduct.MakeItem = YesNoType.Yes Then

                                bHasMakeProduct = True

                                typMakeOrderLine = New cls_MakeOrderLine

                                typMakeOrderLine.SalesOrderLineID = typSalesLine.ID
                                typMakeOrderLine.Quantity = typSalesLine.QtyOrdered
                                typMakeOrderLine.ProductID = typSalesLine.ProductID
                                typMakeOrderLine.DateWanted = typSalesLine.DespatchDate
                                typMakeOrderLine.ProductCode = typProduct.Code

                                ' Marks the line as forecast when the whole order has the forecast
                                ' status. The batch screens then open in their forecast variants.
                                typMakeOrderLine.IsForecast = typSalesOrder.OperationalStatusID = lOperationalStatusID_Forecast

                                ' The key is order ID and line ID. Hashtable.Add throws on a key
                                ' that is already present, which goes to the error handler and
                                ' makes this function return False for the whole order.
                                hstMakeProductCodes.Add(CStr(typSalesOrder.ID) & "|" & CStr(typSalesLine.ID), typMakeOrderLine)

                            End If    'IF OF MAKE ITEM (COMPLEX FORMULATION)

                        End If    'IF QTY ORDER OR DESPATCH DATE CHANGED

                    End With    'TSALESORDERLINE

                Next    'NEXT TSALESORDERLINE

            End With    'TSALESORDER

            ' Set only after every line has been looked at, so an exception part way through
            ' leaves the result False.
            OrderedAMakeProduct = bHasMakeProduct

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' One changed make-item sales order line, together with what is known about its linked master
    ''' batch or manufacturing job. Sorted by DateWanted through CompareTo.
    ''' </summary>
    Public Class cls_MakeOrderLine
        Implements IComparable(Of cls_MakeOrderLine)

        Public SalesOrderLineID As Long
        Public ProductID As Long
        Public Quantity As Decimal
        Public JobOrBatchAlreadyExists As Boolean
        Public bJobOrBatchUnchanged As Boolean
        Public DateWanted As Nullable(Of Date)
        Public ProductCode As String
        Public MasterBatchID As Long
        Public MFGJobID As Long
        Public IsForecast As Boolean = False    'ADDED 5/4/2011

        ''' <summary>
        ''' Orders by DateWanted descending: a line wanted later sorts before one wanted earlier. If
        ''' either side has no date the pair counts as equal, so lines without a date keep no set
        ''' place in the sorted list.
        ''' </summary>
        Public Function CompareTo(ByVal other As cls_MakeOrderLine) As Integer Implements System.IComparable(Of cls_MakeOrderLine).CompareTo
            'SORTS IN DESCENDING ORDER
            If DateWanted.HasValue = False Or other.DateWanted.HasValue = False Then
                Return 0
            Else
                Return other.DateWanted.Value.CompareTo(DateWanted.Value)
            End If
        End Function
    End Class

    ''' <remarks>
    ''' SalesOrderLine, DateWanted added
    '''</remarks>
    Private Shared Function CheckFormulationsIfBatchExists(ByVal typMakeDetails As cls_MakeOrderLine, ByVal typConnection As IConnectionVars) As Boolean

        CheckFormulationsIfBatchExists = False

        Try
            Dim strSQL As String = ""
            Dim strCrt As String = ""
            Dim dvDetails As DataView
            Dim lStatusID As Long

            lStatusID = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", -1, ReturnTypes.NumField1, False)

            ' Reset before the query so values from an earlier lookup on the same record never
            ' carry over. MFGJobID is zeroed because this record now describes a batch, not a job.
            typMakeDetails.bJobOrBatchUnchanged = False
            typMakeDetails.MFGJobID = 0

            strCrt = " WHERE [SalesOrderLineID] = " & typMakeDetails.SalesOrderLineID.ToString()
            ' Batches whose status matches this parameter ID are treated as if they do not exist,
            ' so a new batch can be offered for the line.
            strCrt &= " AND StatusID <> " & lStatusID

            'GET ANY MASTER BATCH WITH THIS sales ORDER LINE ID IF ONE EXISTS IT WILL BE FROM THAT SAME SAME SalesOrderID and Line so the quantity will be the quantity required.

            strSQL = clsMasterBatch.GetSQL_VALLATRO_MasterBatch(typConnection, strCrt)

            dvDetails = typConnection.dbcConnector.GetDataView(strSQL)

            If dvDetails IsNot Nothing AndAlso dvDetails.Count > 0 Then
                ' If several batches match this line, only the first row returned is used and
                ' compared.
                typMakeDetails.MasterBatchID = CLng(dvDetails(0)("ID"))

                'CHECKING VARIABLES HAVE CHANGED
                If typMakeDetails.ProductID = dvDetails(0)("ProductID") AndAlso
                     typMakeDetails.Quantity = dvDetails(0)("Quantity") AndAlso
                     IsDBNull(dvDetails(0)("ScheduleDueDate")) = False AndAlso
                    typMakeDetails.DateWanted IsNot Nothing Then

                    ' Only the date parts are compared. For example, a line wanted at 10:30 on a
                    ' given day matches a batch due at midnight on that same day.
                    If CDate(typMakeDetails.DateWanted.Value.Date) = CDate(dvDetails(0)("ScheduleDueDate")).Date Then
                        typMakeDetails.bJobOrBatchUnchanged = True
                    End If
                End If

                CheckFormulationsIfBatchExists = True
            End If

            typMakeDetails.JobOrBatchAlreadyExists = CheckFormulationsIfBatchExists

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <remarks>
    ''' SalesOrderLine, DateWanted added
    '''</remarks>
    Private Shared Function CheckManufacturingIfJobExists(ByVal typMakeDetails As cls_MakeOrderLine, ByVal typConnection As IConnectionVars) As Boolean

        CheckManufacturingIfJobExists = False

        Try
            Dim strSQL As String = ""
            Dim dvDetails As DataView
            Dim lStatusID As Long

            lStatusID = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", -1, ReturnTypes.NumField1, False)

            ' Reset before the query so values from an earlier lookup never carry over.
            ' MasterBatchID is zeroed because this record now describes a job, not a batch.
            typMakeDetails.bJobOrBatchUnchanged = False
            typMakeDetails.MasterBatchID = 0

            strSQL = clsMFGJob.GetSQL_MFG_Job(" WHERE [SalesOrderLineID] = " & typMakeDetails.SalesOrderLineID.ToString() & " AND StatusID <> " & lStatusID, typConnection)

            dvDetails = typConnection.dbcConnector.GetDataView(strSQL)

            If dvDetails IsNot Nothing AndAlso dvDetails.Count > 0 Then
                ' If several jobs match this line, only the first row returned is used and
                ' compared.
                typMakeDetails.MFGJobID = CLng(dvDetails(0)("ID"))

                'CHECKING VARIABLES HAVE CHANGED
                If typMakeDetails.ProductID = dvDetails(0)("ProductID") AndAlso
                     typMakeDetails.Quantity = dvDetails(0)("Quantity") AndAlso
                     IsDBNull(dvDetails(0)("DateRequired")) = False AndAlso
                    typMakeDetails.DateWanted IsNot Nothing Then

                    If CDate(typMakeDetails.DateWanted.Value.Date) = CDate(dvDetails(0)("DateRequired")).Date Then
                        typMakeDetails.bJobOrBatchUnchanged = True
                    End If
                End If

                CheckManufacturingIfJobExists = True

            End If

            typMakeDetails.JobOrBatchAlreadyExists = CheckManufacturingIfJobExists

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Cancels any associated MasterBatches with the input SalesOrder object. This will now replace the previous version which depended
    ''' on PARENT_TYPE_ID and PARENT_ID fields on the VALLATRO_MasterBatches
    ''' </summary>
    ''' <param name="typSalesOrder">REQUIRED    : The sales_order being processed</param>
    ''' <param name="typConnection">REQUIRED    : Connection class</param>
    Public Shared Function CancelAssocMasterBatches(ByVal typSalesOrder As cls_SalesOrder, _
                                         ByVal typConnection As IConnectionVars) As Boolean

        CancelAssocMasterBatches = True

        Try
            Dim strOrderLineIDs As String = ""
            Dim strSQL As String
            Dim dtsData As DataSet

            'TRANSFER ALL THE SALES ORDER LINE IDS FOR PRODUCTS AFFECTING
            'FORMULATION BATCHES TO A STRING
            With typSalesOrder
                'WITH THE NEW MASTER BATCH STRUCTURE THERE IS NO SALES
                'ORDER HEADER RECORD, SO THE ID WILL PROBABLY BE ZERO
                'HOWEVER, WE NEED TO STORE THE ID SO THAT IF THE SALES
                'ORDER IS CANCELLED WE CAN UPDATE ALL THE ASSOCIATED
                'MASTER BATCHES
                If .SalesOrderLines Is Nothing Then
                    Exit Function
                End If

                ' Line IDs are numeric, so the list builds as plain comma-separated numbers, for
                ' example "12,15", ready for the IN clause.
                For Each typSOLine As cls_SalesOrderLine In .SalesOrderLines
                    If clsProduct.GetProduct(typConnection, typSOLine.ProductID, False, False).MakeItem = YesNoType.Yes Then
                        'MASTER BATCH EXISTS
                        If strOrderLineIDs <> "" Then
                            strOrderLineIDs = strOrderLineIDs + ","
                        End If
                        strOrderLineIDs = strOrderLineIDs + typSOLine.ID.ToString
                    End If    'IF IT IS A MAKE ITEM
                Next
            End With

            'IF NO FORMULATIONS AFFECTED
            If strOrderLineIDs = "" Then
                Exit Function
            End If

            ' No status filter is applied, so every batch linked to these lines is listed and
            ' offered for cancelling.
            strSQL = ""
            strSQL = " SELECT "
            strSQL &= " ID, BatchNumber "
            strSQL &= " FROM VALLATRO_MasterBatch "
            strSQL &= " WHERE SalesOrderLineID IN ("
            strSQL &= strOrderLineIDs
            strSQL &= ")"

            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    CancelAssocMasterBatches = False

                Case TrueFalseErrorType.Dataset_Has_Data
                    Dim strList As String = ""
                    Dim vRow As DataRowView

                    For Each vRow In dtsData.Tables(0).DefaultView
                        If strList <> "" Then
                            strList &= vbNewLine
                        End If
                        ' Column 1 is BatchNumber, from the order of the SELECT list above.
                        strList &= vRow(1).ToString
                    Next

                    ' Answering No returns the starting True with nothing cancelled.
                    If typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_97", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strList) = MsgBoxResult.No Then
                        Exit Function
                    End If

                    Dim lMasterBatchID As Long
                    Dim lParentFormID As Long
                    Dim bParentFormIsNew As Boolean
                    Dim prgBar As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar
                    Dim lblProgressInfo As LANTAVIA_DX_Controls.LANTAVIA_DX_Label

                    For Each vRow In dtsData.Tables(0).DefaultView
                        ' Column 0 is the batch ID, from the order of the SELECT list above.
                        lMasterBatchID = vRow(0)
                        lParentFormID = 0
                        bParentFormIsNew = False
                        prgBar = Nothing
                        lblProgressInfo = Nothing
                        CancelAssocMasterBatches = clsMasterBatch.CancelMasterBatch(lMasterBatchID, lParentFormID, typConnection, bParentFormIsNew, prgBar, lblProgressInfo) AndAlso CancelAssocMasterBatches
                    Next

                Case TrueFalseErrorType.Dataset_Is_Empty
                    CancelAssocMasterBatches = True

            End Select    'TDBCONNECTOR.DATASETISEMPTY

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            CancelAssocMasterBatches = False
        End Try

    End Function

    ''' <summary>
    ''' This function is used when the Sales Order is changed to activated to find the Master Batch from the sales order line
    ''' and set the Master Batch from PROVISION TO PRODUCTION by calling clsMasterBatch.ConfirmMasterBatch
    ''' </summary>
    ''' <param name="typSalesOrder">REQUIRED    : The sales_order being processed, has both the old values (_OrigOperationalStatusID) and the new (OperationalStatusID)</param>
    ''' <param name="bDoNotCheckStatus">
    ''' True - Do not check the sales order operational status, just change the Master Batch Status
    ''' False - only change when the sales order operational status goes from ABSORBED PRODUCTION to CREATE NEW or NOT APPROVED
    ''' </param>
    ''' <param name="typConnection">REQUIRED    : Connection Class</param>
    ''' <returns>
    ''' True - All Master Batches confirmed
    ''' False - Error Occurred
    ''' </returns>
    ''' <remarks>
    ''' At the point this function is called _OrigOperationalStatusID holds the old value and
    ''' OperationalStatusID holds the new value. If a sales order of status ABSORBED PRODUCTION is
    ''' changed to CREATE NEW or NOT APPROVED the associated Masterbatches, which are of status
    ''' PROVISION, are changed to PRODUCTION.
    ''' </remarks>
    Public Shared Function ChangeStatusOfAssocMasterBatches(ByVal typSalesOrder As cls_SalesOrder, _
                                               bDoNotCheckStatus As Boolean, _
                                         ByVal typConnection As IConnectionVars) As Boolean

        ChangeStatusOfAssocMasterBatches = True

        Try
            Dim strOrderLineIDs As String = ""
            Dim strSQL As String
            Dim dtsData As DataSet

            ' With bDoNotCheckStatus False, batches are confirmed only when the order moves from
            ' ABSORBED PRODUCTION to CREATE NEW or NOT APPROVED. Any other transition returns True
            ' untouched. And and Or do not short-circuit, so every status lookup runs.
            If bDoNotCheckStatus OrElse _
                (typSalesOrder._OrigOperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.ABSORBED_PRODUCTION, typConnection) And _
                (typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.CREATE_NEW, typConnection) Or typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.NOT_APPROVED, typConnection))) Then

                'TRANSFER ALL THE SALES ORDER LINE IDS FOR PRODUCTS AFFECTING FORMULATION BATCHES TO A STRING
                With typSalesOrder

                    If .SalesOrderLines Is Nothing Then
                        Exit Function
                    End If

                    ' Only make-item lines can have a master batch, so only their IDs are
                    ' collected.
                    For Each typSOLine As cls_SalesOrderLine In .SalesOrderLines
                        With typSOLine
                            If clsProduct.GetProduct(typConnection, .ProductID, False, False).MakeItem = YesNoType.Yes Then
                                'MASTER BATCH EXISTS
                                If strOrderLineIDs <> "" Then
                                    strOrderLineIDs = strOrderLineIDs + ","
                                End If
                                strOrderLineIDs = strOrderLineIDs + .ID.ToString
                            End If
                        End With
                    Next

                End With

                If strOrderLineIDs = "" Then
                    ' NO FORMULATIONS AFFECTED
                    Exit Function
                End If

                strSQL = ""
                strSQL = " SELECT "
                strSQL &= " ID "
                strSQL &= " FROM VALLATRO_MasterBatch "
                strSQL &= " WHERE SalesOrderLineID IN ("
                strSQL &= strOrderLineIDs
                strSQL &= ")"

                dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                    Case TrueFalseErrorType.Error_Occured
                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ChangeStatusOfAssocMasterBatches = False

                    Case TrueFalseErrorType.Dataset_Has_Data

                        For Each vRow As DataRowView In dtsData.Tables(0).DefaultView
                            ' Column 0 is the ID, the only column selected above.
                            ChangeStatusOfAssocMasterBatches = clsMasterBatch.ConfirmMasterBatch(CLng(vRow(0)), typConnection, False) AndAlso ChangeStatusOfAssocMasterBatches
                        Next

                    Case TrueFalseErrorType.Dataset_Is_Empty
                        ChangeStatusOfAssocMasterBatches = True

                End Select

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ChangeStatusOfAssocMasterBatches = False
        End Try
    End Function
End Class
