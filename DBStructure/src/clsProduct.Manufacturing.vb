' Shared manufacturing helpers for products: they decide whether a product's receipt test is still
' current, work out and display its target weight, find the formulas and open batch cards that
' involve it, compute use-by dates, fetch its toll breakup, recompute procedure labour hours and
' check whether a WMS product is linked. Target weight passes up through three methods:
' GetDefaultProductTargetAmount picks an alternate UOM from the cached list,
' GetTargetWeightUOMHeader formats it, and SetTargetAmountColumn puts it into the caption of a
' grid's TargetAmount column. Database work goes through typConnection.dbcConnector, using SQL
' built by concatenating IDs, and DatasetIsEmpty classifies each result before any row is read.
' Exceptions go to typConnection.chlHandler.Err_Handler, after which each method falls back to a
' default return value.
Imports DBConnector.DBConnection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin.iConnectionVars
Imports LANTAVIA.InterfacesWin.iProcessor
Imports LANTAVIAGrid
Partial Public Class clsProduct
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Returns True when the product's last receipt test plus its test interval lies after the
    ''' current time. Product ID 0, and a zero or negative interval, count as valid without any date
    ''' check. An exception is reported and yields False. Example: a last test ten days ago with
    ''' interval 2 and unit WEEK gives a limit four days ahead, so the result is True.
    ''' </summary>
    Public Shared Function CheckReceiptTestDate(lProductID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bIsValid As Boolean = False

        Try
            Dim dteReceiptValidUntil As DateTime
            Dim typParam As cls_Param
            If lProductID = 0 Then
                Return True
            End If
            'Get the test date interval of the product
            Dim typProduct As cls_Product = GetProduct(typConnection, lProductID, False, False)
            'Test date interval Parameter
            typParam = typConnection.prmParameters.GetParamClass("INTERVAL", typProduct.RcptTestIntervalID)
            'If no or 0 test interval has been defined then return true even without validating the days
            If typProduct.RcptTestInterval <= 0 Then
                Return True
            End If
            Select Case typParam.Code
                Case "DAY"
                    dteReceiptValidUntil = typProduct.LastRcptTestDate.AddDays(typProduct.RcptTestInterval)
                Case "WEEK"
                    dteReceiptValidUntil = typProduct.LastRcptTestDate.AddDays(typProduct.RcptTestInterval * 7)
                Case "MONTH"
                    dteReceiptValidUntil = typProduct.LastRcptTestDate.AddMonths(typProduct.RcptTestInterval)
                Case "YEAR"
                    dteReceiptValidUntil = typProduct.LastRcptTestDate.AddYears(typProduct.RcptTestInterval)
                ' An unrecognised unit code adds nothing, so the test counts as valid only while
                ' the last test date itself is still in the future.
                Case Else
                    dteReceiptValidUntil = typProduct.LastRcptTestDate
            End Select
            typProduct = Nothing
            ' The comparison is strict, so a limit equal to the current instant already counts as
            ' expired.
            If dteReceiptValidUntil > Now Then
                bIsValid = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsValid

    End Function

    ''' <summary>
    ''' Builds the text shown after "Target" in grid captions: the formatted target weight of the
    ''' chosen alternate UOM followed by its UOM code. It returns an empty string when
    ''' GetDefaultProductTargetAmount finds no usable target.
    ''' </summary>
    Public Shared Function GetTargetWeightUOMHeader(lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim typTargetUOM As New cls_ProdAltUOM
            Dim strTargetUOM As String = ""
            If GetDefaultProductTargetAmount(lPrincipalID, lProductID, typTargetUOM, typConnection) Then
                ' The weight is formatted with the Round_3 format, and the code comes from the
                ' entry that GetDefaultProductTargetAmount wrote back into typTargetUOM.
                strTargetUOM = typConnection.mlpProcessor.FormatNumber(typTargetUOM.TargetWeight, "Round_3") & " " & typTargetUOM._UOM_Code
            Else
                strTargetUOM = ""
            End If
            Return strTargetUOM
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Scans the product's cached alternate UOMs and, on success, sets typTargetUOM to the entry
    ''' with the smallest nonzero conversion quantity seen so far whose target weight is positive
    ''' and not below a positive declared weight. It returns False for product 0, a Nothing list, no
    ''' qualifying entry or an exception, and in those cases typTargetUOM is left as passed.
    ''' </summary>
    Public Shared Function GetDefaultProductTargetAmount(lPrincipalID As Long, ByVal lProductID As Long, ByRef typTargetUOM As cls_ProdAltUOM, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            If lProductID = 0 Then Return False
            Dim typProdUOMs As cls_ProdAltUOM() = clsProdAltUOM.Populate_ProdAltUOM_Cached(lPrincipalID, lProductID, typConnection)
            If typProdUOMs Is Nothing Then Return False
            Dim lowestLevelIndex As Integer
            Dim lowestLevel As Decimal
            Dim targetIsSet As Boolean = False
            ' lowestLevel starts at 0, so the i = 0 clauses force the first entry in. After that,
            ' an entry is considered only if its ConversionQty is nonzero and lower than the
            ' lowest so far. Example with quantities 12, 1, 6: entry 0 sets 12, entry 1 lowers it
            ' to 1, and entry 2 is skipped because 6 is not below 1.
            For i As Integer = 0 To typProdUOMs.Count - 1
                If ((typProdUOMs(i).ConversionQty <> 0) Or (i = 0)) AndAlso ((typProdUOMs(i).ConversionQty < lowestLevel) Or (i = 0)) Then
                    ' The lowest level moves even when this entry's weights fail the check below,
                    ' so any later entry must beat it. If the smallest entry lacks a valid target,
                    ' an earlier, larger entry that qualified keeps its index.
                    lowestLevel = typProdUOMs(i).ConversionQty
                    'If this has a declared weight and is not 
                    If typProdUOMs(i).DeclaredWeight > 0 And typProdUOMs(i).TargetWeight > 0 Then
                        If typProdUOMs(i).TargetWeight >= typProdUOMs(i).DeclaredWeight Then
                            targetIsSet = True
                            lowestLevelIndex = i
                        End If
                    End If
                End If
            Next
            If targetIsSet = True Then
                If typProdUOMs.Length > 0 Then
                    ' The whole selected record is handed back through the ByRef argument,
                    ' including the TargetWeight and _UOM_Code read by GetTargetWeightUOMHeader.
                    typTargetUOM = typProdUOMs(lowestLevelIndex)
                End If
                Return If(typProdUOMs.Count > 0, True, False)
            Else
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets the caption of the TargetAmount column on the grid's main view to "Target" plus the
    ''' bracketed header, then shows or hides that column. It returns whether a target was found.
    ''' Principal ID -1 is passed through to the cached UOM lookup.
    ''' </summary>
    Public Shared Function SetTargetAmountColumn(lProductID As Long, grdGrid As XtraDBGrid, bHideColumnIfNoTarget As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bTargetFound As Boolean = False
        Try
            Dim strTargetHeading As String = ""
            strTargetHeading = clsProduct.GetTargetWeightUOMHeader(-1, lProductID, typConnection)
            If strTargetHeading <> "" Then
                ' Example: a header made of a formatted weight and the code KG becomes " (weight
                ' KG)", giving the caption "Target (weight KG)"; with no header the caption is
                ' just "Target".
                strTargetHeading = " (" & strTargetHeading & ")"
                bTargetFound = True
            Else
                bTargetFound = False
            End If
            ' The cast needs MainView to be an XtraDBGridView with a column named TargetAmount. If
            ' it fails, the exception is reported and the value already held in bTargetFound is
            ' returned.
            CType(grdGrid.MainView, XtraDBGridView).Columns("TargetAmount").Caption = "Target" & strTargetHeading
            ' The column is hidden only when bHideColumnIfNoTarget is set and no target exists.
            ' Both other branches make it visible at width 90, and in every case the caption above
            ' has already been applied.
            If bHideColumnIfNoTarget And Not bTargetFound Then
                'only remove the column if the user has requested it be hidden
                clsCommonFunctions.HideColumn(grdGrid, "TargetAmount", typConnection)
            ElseIf bTargetFound Then
                'make the target column visible if a target was found
                clsCommonFunctions.MakeColumnVisible(grdGrid, "TargetAmount", typConnection, 90, "")
            ElseIf Not bTargetFound Then
                'Also make the target column visible if a target was not found. No target causes the heading to be blank
                'So even if we have not found a target we still want to show an empty heading and an empty column
                clsCommonFunctions.MakeColumnVisible(grdGrid, "TargetAmount", typConnection, 90, "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bTargetFound
    End Function

    ''' <summary>
    ''' Formats an amount with the Round_3 format and always appends the unit "Kg", unlike
    ''' GetTargetWeightUOMHeader, which uses the UOM's own code.
    ''' </summary>
    Public Shared Function CreateTargetAmountDisplayValue(decTargetAmount As Decimal, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Return typConnection.mlpProcessor.FormatNumber(decTargetAmount, "Round_3") & " " & "Kg"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Counts the active formulas tied to a product: those that produce it (Formula.ProductID) and
    ''' formula lines that use it (FormulaLine.ProductID). The result is header rows plus line rows,
    ''' so 2 producing formulas and 3 using lines give 5. dicFormulaCodes is created when Nothing,
    ''' cleared, and refilled with formula code to formula ID. The method returns 0 for a
    ''' non-positive product ID or on exception.
    ''' </summary>
    Public Shared Function AssessFormulasForProduct(ByVal lProductID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal alTopLevelAffectedIDs() As Long = Nothing, Optional ByVal alIncludedAffectedIDs() As Long = Nothing, Optional ByRef dicFormulaCodes As Dictionary(Of String, Long) = Nothing) As Long
        Dim strSql As String = ""
        Dim dsSet As DataSet
        Dim lCounter As Long
        Dim lItemCounter As Long
        Dim eTrueFalseErrorType As TrueFalseErrorType
        Try
            If lProductID <= 0 Then Return 0
            If dicFormulaCodes Is Nothing Then dicFormulaCodes = New Dictionary(Of String, Long)
            dicFormulaCodes.Clear()
            ' Both arrays are resized to a single slot before filling, so any contents passed in
            ' are discarded.
            ReDim alIncludedAffectedIDs(0)
            ReDim alTopLevelAffectedIDs(0)
            strSql = "SELECT ID, [Code] FROM [VALLATRO_Formula] WHERE [Active] = 1 AND ProductID = " & lProductID.ToString
            dsSet = typConnection.dbcConnector.GetDataSet(strSql)
            eTrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsSet)
            Select Case eTrueFalseErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    lCounter = 0
                    For lngItem = 0 To dsSet.Tables(0).Rows.Count - 1
                        lCounter = lCounter + 1
                        ' lCounter is incremented before the resize, so IDs are written from index
                        ' 1 and slot 0 keeps its default. After n rows the array has n + 1 slots.
                        ReDim Preserve alTopLevelAffectedIDs(lCounter)
                        alTopLevelAffectedIDs(lCounter) = dsSet.Tables(0).Rows(lngItem)("ID")
                        ' For a duplicate code, the first ID seen is kept. Producing formulas are
                        ' read first, so their IDs take precedence over formulas found through
                        ' lines.
                        If Not dicFormulaCodes.Keys.Contains(dsSet.Tables(0).Rows(lngItem)("Code").ToString) Then
                            dicFormulaCodes.Add(dsSet.Tables(0).Rows(lngItem)("Code"), dsSet.Tables(0).Rows(lngItem)("ID"))
                        End If
                    Next
            End Select
            strSql = "SELECT FH.Code, FH.ID as FormulaID, FL.ID as FormulaLineID "
            strSql &= " FROM [VALLATRO_Formula] FH "
            strSql &= " LEFT JOIN [VALLATRO_FormulaLine] FL "
            strSql &= " ON FH.ID = FL.FormulaID "
            ' Filtering on FL.ProductID in the WHERE clause drops header rows that have no
            ' matching line, so only formulas containing this product as a line come back. GROUP
            ' BY removes duplicate code, formula and line combinations.
            strSql &= " WHERE [Active] = 1 AND FL.ProductID = " & lProductID.ToString
            strSql &= " GROUP BY FH.Code,FH.ID, FL.ID ORDER BY FH.Code,FH.ID, FL.ID "

            dsSet = typConnection.dbcConnector.GetDataSet(strSql)
            eTrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsSet)
            Select Case eTrueFalseErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.False
                    lItemCounter = 0
                    For lngItem = 0 To dsSet.Tables(0).Rows.Count - 1
                        lItemCounter = lItemCounter + 1
                        ReDim Preserve alIncludedAffectedIDs(lItemCounter)
                        ' Here the index is lItemCounter - 1, so line IDs start at index 0 and the
                        ' last of the n + 1 slots keeps its default.
                        alIncludedAffectedIDs(lItemCounter - 1) = dsSet.Tables(0).Rows(lngItem)("FormulaLineID")
                        If Not dicFormulaCodes.Keys.Contains(dsSet.Tables(0).Rows(lngItem)("Code").ToString) Then
                            dicFormulaCodes.Add(dsSet.Tables(0).Rows(lngItem)("Code"), dsSet.Tables(0).Rows(lngItem)("FormulaID"))
                        End If
                    Next
            End Select
            Return lCounter + lItemCounter
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Follows the same pattern as AssessFormulasForProduct, but for batch cards. It counts the
    ''' product's open batch cards and their lines, returns the sum of both row counts, and fills
    ''' dicBatchNumbers with batch number to batch card ID. A batch card is open when its StatusID
    ''' is none of the IDs stored for the released-for-use, completed and cancelled statuses.
    ''' </summary>
    Public Shared Function AssesBatchCardsForProduct(lProductID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal alTopLevelAffectedIDs() As Long = Nothing, Optional ByVal alIncludedAffectedIDs() As Long = Nothing, Optional ByRef dicBatchNumbers As Dictionary(Of String, Long) = Nothing) As Long
        Dim strSql As String = ""
        Dim strCompletedBatchCardStatuses As String = ""
        Dim dsSet As DataSet
        Dim lCounter As Long
        Dim lItemCounter As Long
        Dim eTrueFalseErrorType As TrueFalseErrorType
        Try
            If lProductID <= 0 Then Return 0
            If dicBatchNumbers Is Nothing Then dicBatchNumbers = New Dictionary(Of String, Long)
            dicBatchNumbers.Clear()
            ReDim alIncludedAffectedIDs(0)
            ReDim alTopLevelAffectedIDs(0)
            'First get all batch cards not marked as completed via Parameter table
            'Batch cards can be marked as completed if the user manually marks them in the batch card
            strCompletedBatchCardStatuses = clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", eBatchCardStatus.RELEASED_FOR_USE, ReturnTypes.NumField1, False)
            strCompletedBatchCardStatuses &= ","
            strCompletedBatchCardStatuses &= clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", eBatchCardStatus.Completed, ReturnTypes.NumField1, False)
            strCompletedBatchCardStatuses &= ", " & clsParamVar.GetID(typConnection, "BATCH_CARD_STATUS", eBatchCardStatus.Cancelled, ReturnTypes.NumField1, False)
            strSql = "SELECT ID, BatchNumber FROM [VALLATRO_BatchCard] WHERE [StatusID] NOT IN (" & strCompletedBatchCardStatuses & ")"
            strSql &= "  AND ProductID = " & lProductID.ToString
            dsSet = typConnection.dbcConnector.GetDataSet(strSql)
            eTrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsSet)
            Select Case eTrueFalseErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' The count is taken from the row count directly rather than accumulated
                    ' inside the loop.
                    lCounter = dsSet.Tables(0).Rows.Count
                    For lngItem = 0 To dsSet.Tables(0).Rows.Count - 1
                        ' Each row grows the array by one and writes to the slot before the new
                        ' upper bound. After n rows, IDs sit at 0 to n - 1 and slot n keeps its
                        ' default.
                        ReDim Preserve alTopLevelAffectedIDs(UBound(alTopLevelAffectedIDs) + 1)
                        alTopLevelAffectedIDs(UBound(alTopLevelAffectedIDs) - 1) = dsSet.Tables(0).Rows(lngItem)("ID")
                        If Not dicBatchNumbers.Keys.Contains(dsSet.Tables(0).Rows(lngItem)("BatchNumber").ToString) Then
                            dicBatchNumbers.Add(dsSet.Tables(0).Rows(lngItem)("BatchNumber"), dsSet.Tables(0).Rows(lngItem)("ID"))
                        End If
                    Next
            End Select
            strSql = "SELECT BH.ID AS [BatchCardID], BH.BatchNumber, BL.ID AS [BatchCardLineID] FROM [VALLATRO_BatchCard] BH "
            strSql &= "LEFT JOIN [VALLATRO_BatchCardLine] BL "
            strSql &= "ON BH.ID = BL.BatchCardID "
            strSql &= ""
            strSql &= "WHERE [StatusID] NOT IN (" & strCompletedBatchCardStatuses & ")"
            strSql &= "  AND BH.ProductID = " & lProductID.ToString
            dsSet = typConnection.dbcConnector.GetDataSet(strSql)
            eTrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsSet)
            Select Case eTrueFalseErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.False
                    lItemCounter = dsSet.Tables(0).Rows.Count
                    For lngItem = 0 To dsSet.Tables(0).Rows.Count - 1
                        ReDim Preserve alIncludedAffectedIDs(UBound(alIncludedAffectedIDs) + 1)
                        alIncludedAffectedIDs(UBound(alIncludedAffectedIDs) - 1) = dsSet.Tables(0).Rows(lngItem)("BatchCardLineID")
                        ' Batch numbers already added by the first query keep their ID, so this
                        ' query adds only batch numbers not seen before.
                        If Not dicBatchNumbers.Keys.Contains(dsSet.Tables(0).Rows(lngItem)("BatchNumber").ToString) Then
                            dicBatchNumbers.Add(dsSet.Tables(0).Rows(lngItem)("BatchNumber"), dsSet.Tables(0).Rows(lngItem)("BatchCardID"))
                        End If
                    Next
            End Select
            Return lItemCounter + lCounter
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    Public Shared Function CorrectTargetWeightsInBatchCards(lProductID As Long, decNewTarget As Decimal, decNewDeclared As Decimal, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim strSql As String = ""
            clsCommonFunctions.DebugWriteline("UPDATE [VALLATRO_BatchCard] SET [TargetAmount] = " & decNewTarget & " WHERE [ID] IN (" & strSql & ")")
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the manufacture date moved forward by the product's shelf life. The interval and its
    ''' unit ID come from typProduct when one is given, which avoids a query; otherwise they come
    ''' from the Product table. The unit is resolved through NumField1 of the INTERVAL parameter to
    ''' EnumIntervalType. An unmatched unit, or an exception before the date is computed, returns
    ''' the manufacture date unchanged. Example: interval 18 with unit Month gives a date 18 months
    ''' after manufacture.
    ''' </summary>
    Public Shared Function GetUseByDate(lProductID As Long, dteMfgDate As DateTime, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional typProduct As cls_Product = Nothing) As DateTime
        Dim dteUseBy As DateTime = dteMfgDate
        Dim intShelfLifeInterval As Integer
        Dim intShelfLifeIntervalID As Long
        Try
            Dim strSql As String = ""

            'Get the product/commodity shelf life details from the product table
            If Not typProduct Is Nothing Then
                intShelfLifeInterval = typProduct.ShelfLifeInterval
                intShelfLifeIntervalID = typProduct.ShelfLifeIntervalID
            Else
                strSql = "SELECT ShelfLifeInterval, ShelfLifeIntervalID FROM Product WHERE ID = " & lProductID
                Dim dsSet As DataSet = typConnection.dbcConnector.GetDataSet(strSql)
                Dim eTrueFalseErrorType As TrueFalseErrorType
                eTrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsSet)
                Select Case eTrueFalseErrorType
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False
                        With dsSet.Tables(0).Rows(0)
                            intShelfLifeInterval = .Item("ShelfLifeInterval")
                            intShelfLifeIntervalID = .Item("ShelfLifeIntervalID")
                        End With
                    ' When no product row exists, both values stay 0, so whichever unit is matched
                    ' adds nothing to the manufacture date.
                    Case TrueFalseErrorType.True
                End Select
            End If
            Select Case clsParamVar.GetEnum(typConnection, "INTERVAL", intShelfLifeIntervalID, ReturnTypes.NumField1, False)
                Case EnumIntervalType.Day
                    dteUseBy = dteMfgDate.AddDays(intShelfLifeInterval)
                Case EnumIntervalType.Month
                    dteUseBy = dteMfgDate.AddMonths(intShelfLifeInterval)
                Case EnumIntervalType.Week
                    dteUseBy = dteMfgDate.AddDays(intShelfLifeInterval * 7)
                Case EnumIntervalType.Year
                    dteUseBy = dteMfgDate.AddYears(intShelfLifeInterval)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dteUseBy
    End Function

    ''' <summary>
    ''' Returns the rows of the database table function dbo.GetTollBreakup as a DataView, for a
    ''' given finished product, formula, effective date and quantity. The finished product is loaded
    ''' only to supply its CustomerID. The quantity is passed twice, and a minimum row count of 1 is
    ''' requested. A query error or an exception returns an empty DataView.
    ''' </summary>
    Public Shared Function GetProductTollBreakUp(lFinishedProductID As Long, lFinishedFormulaID As Long, dteEffectiveDate As DateTime, decProductQty As Decimal, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView

        Dim dvwTollLines As New DataView
        Try
            Dim strSql As String = ""
            Dim dsTollBreakUp As DataSet
            Dim typFinishedProduct As cls_Product = GetProduct(typConnection, lFinishedProductID, False, True)
            Dim intMinimumRows As Integer = 1
            strSql = "SELECT * FROM dbo.GetTollBreakup(" & lFinishedProductID & ", " & typConnection.dbcConnector.Date2SQL(dteEffectiveDate)
            strSql &= ", " & lFinishedFormulaID & ", " & decProductQty & "," & typFinishedProduct.CustomerID & ", " & decProductQty & "," & intMinimumRows & ") "
            dsTollBreakUp = typConnection.dbcConnector.GetDataSet(strSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTollBreakUp)
                Case TrueFalseErrorType.ErrorCondition
                    'ErrorHandler
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return dvwTollLines
                Case TrueFalseErrorType.False
                ' An empty result still reaches the DataView below, so callers get a view over an
                ' empty table rather than the unbound default view.
                Case TrueFalseErrorType.True
            End Select
            dvwTollLines = New DataView(dsTollBreakUp.Tables(0))
            Return dvwTollLines
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dvwTollLines
    End Function

    ''' <summary>
    ''' Recomputes hours for every procedure line of the product's current formula. OverheadHours is
    ''' round(Qty / UnitsPerHour, 6), and LabourHours is that value times NumberOfPersons. Qty is
    ''' the formula's BaseQty times the product's ConversionQty for the formula's UOM. Example:
    ''' BaseQty 100, ConversionQty 12, UnitsPerHour 400 and 2 persons give Qty 1200, OverheadHours 3
    ''' and LabourHours 6. A product with no formula returns True without updating anything.
    ''' </summary>
    Public Shared Function UpdateProcedureLabourRates(typProduct As cls_Product, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            If typProduct.FormulaID = 0 Then Return True

            Dim sqlUpdateProcedure As String = ""
            sqlUpdateProcedure = "UPDATE VALLATRO_ProcedureFinProduct SET OverheadHours  = ROUND(ProcedureLines.Qty / ProcedureLines.UnitsPerHour,6) " & vbNewLine
            sqlUpdateProcedure &= ", LabourHours= ROUND((ProcedureLines.Qty / ProcedureLines.UnitsPerHour) * ProcedureLines.NumberOfPersons,6) " & vbNewLine
            sqlUpdateProcedure &= " FROM VALLATRO_ProcedureFinProduct " & vbNewLine
            sqlUpdateProcedure &= " INNER JOIN ( " & vbNewLine
            sqlUpdateProcedure &= " SELECT VALLATRO_ProcedureFinProduct.ID, VALLATRO_ProcedureFinProduct.UnitsPerHour " & vbNewLine
            sqlUpdateProcedure &= ", VALLATRO_ProcedureFinProduct.NumberOfPersons " & vbNewLine
            sqlUpdateProcedure &= ", VALLATRO_Formula.BaseQty * ISNULL(ProdAltUOM.ConversionQty,0) AS Qty " & vbNewLine
            sqlUpdateProcedure &= " FROM VALLATRO_ProcedureFinProduct " & vbNewLine
            sqlUpdateProcedure &= " INNER JOIN VALLATRO_Procedure ON VALLATRO_Procedure.ID = VALLATRO_ProcedureFinProduct.ProcedureID " & vbNewLine
            sqlUpdateProcedure &= " INNER JOIN VALLATRO_Formula ON VALLATRO_Formula.ID = VALLATRO_Procedure.FormulaID " & vbNewLine
            ' Because ProdAltUOM is inner-joined, lines are updated only when the product has an
            ' alternate UOM matching the formula's UOM.
            sqlUpdateProcedure &= " INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = VALLATRO_ProcedureFinProduct.ProductID AND ProdAltUOM.UOMID = VALLATRO_Formula.UOMID " & vbNewLine
            sqlUpdateProcedure &= " WHERE VALLATRO_ProcedureFinProduct.ProductID = " & typProduct.ID & vbNewLine
            sqlUpdateProcedure &= " AND VALLATRO_Procedure.FormulaID = " & typProduct.FormulaID & vbNewLine
            ' Lines with UnitsPerHour of zero or less are excluded, which keeps the divisions in
            ' the SET clauses from dividing by zero.
            sqlUpdateProcedure &= " AND VALLATRO_ProcedureFinProduct.UnitsPerHour > 0 " & vbNewLine
            sqlUpdateProcedure &= " ) AS ProcedureLines ON ProcedureLines.ID = VALLATRO_ProcedureFinProduct.ID " & vbNewLine
            ' The statement runs through ExecTransaction, and its Boolean result is returned
            ' directly.
            Return typConnection.dbcConnector.ExecTransaction(sqlUpdateProcedure)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns whether any Product row has a WMSProductID equal to the given ID. A query error or
    ''' an exception also returns True, so callers act as if the product were linked whenever the
    ''' check cannot be completed.
    ''' </summary>
    Public Shared Function IsWMSProductLinkedToIMS(lWMSProductID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sqlGetData As String = ""
            sqlGetData = "SELECT TOP 1 ID FROM Product WHERE WMSProductID = " & lWMSProductID
            Dim dsSet As DataSet
            dsSet = typConnection.dbcConnector.GetDataSet(sqlGetData)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsSet)
                Case TrueFalseErrorType.ErrorCondition
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    'data found
                    Return True
                Case TrueFalseErrorType.True
                    'no data
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

End Class
