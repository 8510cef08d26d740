' Maps bill-of-materials process lines between the [MFG_BOMProcess] table and cls_MFG_BOMProcess.
' ProcessColumns and GetSQL_ProcessValues must list the stored columns in the same order. The
' insert places the names and the values side by side, and the update splits the value list back
' apart with SplitValues to pair each name with its value. Populate_FromRow reads rows leniently,
' so rows from GetBOMProcesses, plain selects and job tables all load through it. The insert,
' update and delete builders only return text for the caller to run.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The lines (processes) of a bill of materials ([MFG_BOMProcess]): a product and quantity under
''' a parent line, or another BOM (OtherBOMID) nested in. A job's copy of them is
''' [MFG_JobProcess] (clsMFGJobProcess), whose JobID stands in BOMID.
''' </summary>
Public Class clsBOMProcess

    ''' <summary>The stored columns of a process, after [ID] and the BOM (or job) key.</summary>
    Friend Shared ReadOnly ProcessColumns() As String = {"OtherBOMID", "DrawingReference", "OtherBOMName", "ParentID", "StatusID", "TopLevel", "SortingPosition", "ProductID", "Quantity", "UOMID", "Level", "DebitAssemblyOnly", "WorkCentreID", "UnitLength", "UnitWidth", "UnitCount", "SOHQuantity", "IsAddedProduct", "ReplaceProductID", "AppliedToSubJobID", "ExpectedBinID", "ExpectedQtyToPick", "ExpectedStockDate", "ReplenIsManual", "ReplenishMethodID", "WastagePercentApplied", "OriginalProductID", "SubstituteProductColourObjectID", "ApplyProductGrainOrientation", "BOMProcessID"}

    ''' <summary>
    ''' The values of ProcessColumns for an insert, in the same order.
    ''' </summary>
    Friend Shared Function GetSQL_ProcessValues(ByVal typProcess As cls_MFG_BOMProcess, ByVal typConnection As IConnectionVars) As String
        ' The invariant culture keeps "." as the decimal point, so 2.5 is written as 2.5 in the
        ' SQL even under a comma-decimal locale.
        Dim ciInv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        With typProcess
            ' Each value must sit at the same position as its name in ProcessColumns. A new column
            ' has to be added to both lists at the same place, or the update pairs names with the
            ' wrong values. The YesNoType flags go through CInt so that they are written as
            ' numbers.
            Return .OtherBOMID & ", " & typConnection.dbcConnector.Str2SQL(.DrawingReference) & ", " & typConnection.dbcConnector.Str2SQL(.OtherBOMName) &
                ", " & .ParentID & ", " & .StatusID & ", " & .TopLevel & ", " & .SortingPosition & ", " & .ProductID & ", " & .Quantity.ToString(ciInv) &
                ", " & .UOMID & ", " & .Level & ", " & CInt(.DebitAssemblyOnly) & ", " & .WorkCentreID & ", " & .UnitLength.ToString(ciInv) &
                ", " & .UnitWidth.ToString(ciInv) & ", " & .UnitCount.ToString(ciInv) & ", " & .SOHQuantity.ToString(ciInv) & ", " & .IsAddedProduct &
                ", " & .ReplaceProductID & ", " & .AppliedToSubJobID & ", " & .ExpectedBinID & ", " & .ExpectedQtyToPick.ToString(ciInv) &
                ", " & If(.ExpectedStockDate = Date.MinValue, "NULL", typConnection.dbcConnector.Date2SQL(.ExpectedStockDate)) &
                ", " & CInt(.ReplenIsManual) & ", " & .ReplenishMethodID & ", " & .WastagePercentApplied.ToString(ciInv) & ", " & .OriginalProductID &
                ", " & .SubstituteProductColourObjectID & ", " & CInt(.ApplyProductGrainOrientation) & ", " & .BOMProcessID
        End With
    End Function

    ''' <summary>
    ''' Returns Nothing both for a column the table lacks and for a NULL value, so callers treat the
    ''' two cases alike.
    ''' </summary>
    Private Shared Function RowValue(ByVal dtrRow As DataRow, ByVal sColumn As String) As Object
        If dtrRow.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(dtrRow(sColumn)) Then Return dtrRow(sColumn)
        Return Nothing
    End Function

    ''' <summary>
    ''' A process from a row of any select or grid table that holds some of its columns (BOMID or
    ''' JobID, the stored columns, and the product/UOM/work-centre details under the names of
    ''' GetBOMProcesses); missing or NULL columns leave the defaults.
    ''' </summary>
    Friend Shared Function Populate_FromRow(ByVal dtrRow As DataRow) As cls_MFG_BOMProcess
        Dim typProcess As New cls_MFG_BOMProcess
        ' N gives 0 for a missing, NULL or non-numeric column (Val of empty text is 0) and S gives
        ' empty text, so the casts below never see DBNull.
        Dim N = Function(sColumn As String) Val(If(RowValue(dtrRow, sColumn), "").ToString)
        Dim S = Function(sColumn As String) If(RowValue(dtrRow, sColumn), "").ToString
        With typProcess
            .ID = CLng(N("ID"))
            ' Job process rows carry JobID in place of BOMID; when a JobID column exists it is
            ' used even if BOMID is also present.
            .BOMID = CLng(If(dtrRow.Table.Columns.Contains("JobID"), N("JobID"), N("BOMID")))
            .OtherBOMID = CLng(N("OtherBOMID")) : .DrawingReference = S("DrawingReference") : .OtherBOMName = S("OtherBOMName")
            .ParentID = CLng(N("ParentID")) : .StatusID = CLng(N("StatusID")) : .TopLevel = CLng(N("TopLevel"))
            .SortingPosition = CLng(N("SortingPosition")) : .ProductID = CLng(N("ProductID")) : .Quantity = CDec(N("Quantity"))
            .UOMID = CLng(N("UOMID")) : .Level = CInt(N("Level")) : .DebitAssemblyOnly = CType(CInt(N("DebitAssemblyOnly")), YesNoType)
            .WorkCentreID = CLng(N("WorkCentreID")) : .UnitLength = CDec(N("UnitLength")) : .UnitWidth = CDec(N("UnitWidth"))
            .UnitCount = CDec(N("UnitCount")) : .SOHQuantity = CDec(N("SOHQuantity")) : .IsAddedProduct = CInt(N("IsAddedProduct"))
            .ReplaceProductID = CInt(N("ReplaceProductID")) : .AppliedToSubJobID = CLng(N("AppliedToSubJobID"))
            .ExpectedBinID = CLng(N("ExpectedBinID")) : .ExpectedQtyToPick = CDec(N("ExpectedQtyToPick"))
            ' The date is read only when the column is present and not NULL; otherwise the
            ' object's default stays.
            If RowValue(dtrRow, "ExpectedStockDate") IsNot Nothing Then .ExpectedStockDate = CDate(dtrRow("ExpectedStockDate"))
            .ReplenIsManual = CType(CInt(N("ReplenIsManual")), YesNoType) : .ReplenishMethodID = CLng(N("ReplenishMethodID"))
            .WastagePercentApplied = CDec(N("WastagePercentApplied")) : .OriginalProductID = CLng(N("OriginalProductID"))
            .SubstituteProductColourObjectID = CLng(N("SubstituteProductColourObjectID"))
            .ApplyProductGrainOrientation = CType(CInt(N("ApplyProductGrainOrientation")), YesNoType)
            .BOMProcessID = CLng(N("BOMProcessID"))
            ._ProductCode = S("ProductCode") : ._ProductDesc = S("ProductDesc") : ._ProductShortDesc = S("ProductShortDesc")
            ' _Description takes the long product description too.
            ._Description = S("ProductDesc")
            ' These underscore fields come from joined tables (see GetBOMProcesses) and are not in
            ' ProcessColumns, so the insert and update never write them.
            ._ProductMakeItem = CInt(N("MakeItem")) : ._ProductBuyItem = CInt(N("BuyItem"))
            ._ProductNonInventory = CType(CInt(N("NonInventoryItem")), YesNoType)
            ._ProductWastagePercent = CDec(N("ProductWastagePercent"))
            ._UOMCode = S("UOMCode") : ._UOMDescription = S("UOMDesc")
            ._WorkCentreCode = S("WorkCentreCode") : ._WorkCentreDescription = S("WorkCentreDesc")
            ._IsAddedBOM = CType(CInt(N("IsAddedBOM")), YesNoType)
        End With
        Return typProcess
    End Function

#Region "SQL Functions"

    ''' <summary>
    ''' On an exception, the returned text is a call to LogCriticalError in place of the insert, so
    ''' the caller's batch receives that call instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_BOMProcess(ByVal typProcess As cls_MFG_BOMProcess, ByVal typConnection As IConnectionVars) As String
        Try
            ' BOMID leads the column list, followed by ProcessColumns joined as "[OtherBOMID],
            ' [DrawingReference], ..." with the values in matching order.
            Return " INSERT INTO [MFG_BOMProcess] ([BOMID], [" & String.Join("], [", ProcessColumns) & "]) VALUES (" & typProcess.BOMID & ", " & GetSQL_ProcessValues(typProcess, typConnection) & ") "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
        End Try
    End Function

    Public Shared Function GetSQL_Update_MFG_BOMProcess(ByVal typProcess As cls_MFG_BOMProcess, ByVal typConnection As IConnectionVars) As String
        Try
            ' Reusing the insert's value list keeps the insert and update alike. SplitValues must
            ' yield one part per ProcessColumns entry, which holds while no value outside quotes
            ' contains a comma; the invariant-culture numbers contain none.
            Dim sValues() As String = SplitValues(GetSQL_ProcessValues(typProcess, typConnection))
            Dim sSQL As String = " UPDATE [MFG_BOMProcess] SET [BOMID] = " & typProcess.BOMID
            ' sValues(i) pairs with ProcessColumns(i) by position, and [ID] itself is never in the
            ' SET list.
            For i As Integer = 0 To ProcessColumns.Length - 1
                sSQL &= ", [" & ProcessColumns(i) & "] = " & sValues(i)
            Next
            Return sSQL & " WHERE [ID] = " & typProcess.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
        End Try
    End Function

    ''' <summary>
    ''' Splits a VALUES list at the commas that lie outside quoted texts.
    ''' </summary>
    Friend Shared Function SplitValues(ByVal sValues As String) As String()
        Dim lstValues As New List(Of String)
        Dim bInQuote As Boolean = False
        Dim iStart As Integer = 0
        For i As Integer = 0 To sValues.Length - 1
            ' Each apostrophe flips the quote state, and a doubled '' inside text flips it twice.
            ' For example, "1, 'O''Neil, J', 2" splits into "1", "'O''Neil, J'" and "2".
            If sValues(i) = "'"c Then bInQuote = Not bInQuote
            If sValues(i) = ","c AndAlso Not bInQuote Then
                lstValues.Add(sValues.Substring(iStart, i - iStart).Trim)
                iStart = i + 1
            End If
        Next
        ' The last value has no comma after it, so it is added after the loop; empty input gives
        ' one empty element.
        lstValues.Add(sValues.Substring(iStart).Trim)
        Return lstValues.ToArray
    End Function

    Public Shared Function GetSQL_Delete_MFG_BOMProcess(ByVal typProcess As cls_MFG_BOMProcess, ByVal typConnection As IConnectionVars) As String
        ' Only the row with this process's ID is deleted.
        Return " DELETE FROM [MFG_BOMProcess] WHERE [ID] = " & typProcess.ID
    End Function

    ''' <summary>
    ''' The processes of a BOM with their product, UOM and work-centre details, in sOrderBy (an
    ''' ORDER BY clause; blank gives SortingPosition). lMaxPosition returns the highest
    ''' SortingPosition; bIsAddedBOM marks every row as coming from an added BOM.
    ''' </summary>
    Public Shared Function GetBOMProcesses(ByVal lBOMID As Long, ByRef lMaxPosition As Long, ByVal bIsAddedBOM As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal sOrderBy As String = " ") As DataSet
        ' Stays Nothing if an exception is thrown before GetDataSet returns.
        Dim dtsResult As DataSet = Nothing
        Try
            Dim sSQL As String = " SELECT [MFG_BOMProcess].* "
            sSQL &= ", [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDesc], [Product].[ShortDescription] AS [ProductShortDesc] "
            sSQL &= ", ISNULL([Product].[MakeItem],0) AS [MakeItem], ISNULL([Product].[BuyItem],0) AS [BuyItem], ISNULL([Product].[NonInventoryItem],0) AS [NonInventoryItem] "
            sSQL &= ", ISNULL([Product].[Wastage],0) AS [ProductWastagePercent] "
            sSQL &= ", [P_UOM].[Code] AS [UOMCode], [P_UOM].[Description] AS [UOMDesc] "
            sSQL &= ", [MFG_WorkCentre].[Code] AS [WorkCentreCode], [MFG_WorkCentre].[Description] AS [WorkCentreDesc] "
            ' @IsAddedBOM is selected as a constant column so that Populate_FromRow can set
            ' _IsAddedBOM from each row.
            sSQL &= ", @IsAddedBOM AS [IsAddedBOM] "
            sSQL &= " FROM [MFG_BOMProcess] "
            sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [MFG_BOMProcess].[ProductID] "
            sSQL &= " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [MFG_BOMProcess].[UOMID] "
            sSQL &= " LEFT JOIN [MFG_WorkCentre] ON [MFG_WorkCentre].[ID] = [MFG_BOMProcess].[WorkCentreID] "
            sSQL &= " WHERE [MFG_BOMProcess].[BOMID] = @BOMID"
            ' The default of one space trims to blank and gives SortingPosition order; any other
            ' text is appended as it is and must be a full ORDER BY clause.
            sSQL &= If(sOrderBy.Trim = "", " ORDER BY [MFG_BOMProcess].[SortingPosition] ", " " & sOrderBy)
            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@BOMID", lBOMID}, {"@IsAddedBOM", If(bIsAddedBOM, 1, 0)}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = TrueFalseErrorType.False Then
                For Each dtrRow As DataRow In dtsResult.Tables(0).Rows
                    ' lMaxPosition is only ever raised, never reset, so the caller's starting
                    ' value acts as a floor. Starting at 10 with positions 3 and 7 leaves 10,
                    ' while starting at 0 gives 7.
                    lMaxPosition = Math.Max(lMaxPosition, CLng(Val(dtrRow("SortingPosition").ToString)))
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsResult
    End Function

#End Region

    Public Shared Function Populate_MFG_BOMProcess(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Long = 0) As cls_MFG_BOMProcess
        Try
            ' iRow is cast to Integer. An index past the last row throws, is reported, and gives
            ' an empty process.
            Return Populate_FromRow(dtsDataset.Tables(0).Rows(CInt(iRow)))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_MFG_BOMProcess
    End Function

    ''' <summary>
    ''' The first process that sCondition (" WHERE ... [ORDER BY ...]") selects, or an empty one.
    ''' </summary>
    Public Shared Function GetMFG_BOMProcess(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_MFG_BOMProcess
        Try
            ' sCondition is appended as text, so it must begin with a space; only the first row it
            ' returns is used.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [MFG_BOMProcess] " & sCondition)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return Populate_FromRow(dtsDataset.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' An empty result, a connector error and an exception all end here with a new, empty
        ' process.
        Return New cls_MFG_BOMProcess
    End Function

End Class
