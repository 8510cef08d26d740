''' <summary>
''' The item lines (one per package or pallet, each with its barcode) of the consignment lines,
''' stored in TMS_CNItemLine, and the checks on where they are tracked (TMS_ConsignmentPlanning).
''' </summary>
Public Class clsCNItemLine

#Region "Get"

    Public Shared Function GetTMS_CNItemLine(ByVal lCNItemLineID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_CNItemLine
        ' The ID is passed as a parameter rather than spliced into the WHERE text.
        Dim lstLines As List(Of cls_TMS_CNItemLine) = GetTMS_CNItemLineList(" WHERE [ID] = @ID", typConnection, New Hashtable From {{"@ID", lCNItemLineID}})
        If lstLines.Count > 0 Then Return lstLines(0)
        ' When nothing is found, a new, unpopulated object is returned instead of Nothing, so
        ' callers test its fields rather than checking for Nothing.
        Return New cls_TMS_CNItemLine
    End Function

    ''' <summary>
    ''' The item lines matching sWhere (a complete clause with its own WHERE), in item number order.
    ''' </summary>
    Public Shared Function GetTMS_CNItemLineList(ByVal sWhere As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As List(Of cls_TMS_CNItemLine)
        Dim lstLines As New List(Of cls_TMS_CNItemLine)
        Try
            ' sWhere is inserted as is, between the table and the ORDER BY, so it must not carry
            ' its own ORDER BY; its values belong in htParameters.
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [TMS_CNItemLine] " & sWhere & " ORDER BY [ItemNo], [ID]", "Table", htParameters)
            ' An empty result has no Case, so it falls through to the empty list. A database error
            ' also ends in an empty list after it is reported, so the result alone does not tell
            ' an error from no rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drwLine As DataRow In dtsLines.Tables(0).Rows
                        lstLines.Add(Populate_TMS_CNItemLine(drwLine))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstLines
    End Function

    Public Shared Function Populate_TMS_CNItemLine(ByVal drwLine As DataRow) As cls_TMS_CNItemLine
        Dim typLine As New cls_TMS_CNItemLine
        With typLine
            ' Val reads only the leading number and gives 0 for empty text, so a missing or empty
            ' column becomes 0 rather than an exception.
            .ID = Val(clsCommonFunctions.ColumnValue(drwLine, "ID"))
            .ConsignmentLineID = Val(clsCommonFunctions.ColumnValue(drwLine, "ConsignmentLineID"))
            .ConsignmentID = Val(clsCommonFunctions.ColumnValue(drwLine, "ConsignmentID"))
            .ItemNo = Val(clsCommonFunctions.ColumnValue(drwLine, "ItemNo"))
            .Items = Val(clsCommonFunctions.ColumnValue(drwLine, "Items"))
            .Pallets = Val(clsCommonFunctions.ColumnValue(drwLine, "Pallets"))
            .PalletSpaces = Val(clsCommonFunctions.ColumnValue(drwLine, "PalletSpaces"))
            .Weight = Val(clsCommonFunctions.ColumnValue(drwLine, "Weight"))
            .Cubic = Val(clsCommonFunctions.ColumnValue(drwLine, "Cubic"))
            .Width = Val(clsCommonFunctions.ColumnValue(drwLine, "Width"))
            .Length = Val(clsCommonFunctions.ColumnValue(drwLine, "Length"))
            .Height = Val(clsCommonFunctions.ColumnValue(drwLine, "Height"))
            .DGWeightValue = Val(clsCommonFunctions.ColumnValue(drwLine, "DGWeightValue"))
            .Barcode = clsCommonFunctions.ColumnValue(drwLine, "Barcode")
            .Barcode2D = clsCommonFunctions.ColumnValue(drwLine, "Barcode2D")
            .ArticleNumber = clsCommonFunctions.ColumnValue(drwLine, "ArticleNumber")
            .SerialBatch = clsCommonFunctions.ColumnValue(drwLine, "SerialBatch")
            ' The date is set only when the column has a value; otherwise LastScanDate keeps its
            ' default.
            If clsCommonFunctions.ColumnValue(drwLine, "LastScanDate") <> "" Then .LastScanDate = CDate(drwLine("LastScanDate"))
            .PODID = Val(clsCommonFunctions.ColumnValue(drwLine, "PODID"))
            .CustomerOrderLineID = Val(clsCommonFunctions.ColumnValue(drwLine, "CustomerOrderLineID"))
            .StockOrderLineID = Val(clsCommonFunctions.ColumnValue(drwLine, "StockOrderLineID"))
            .ChildCNItemLineID = Val(clsCommonFunctions.ColumnValue(drwLine, "ChildCNItemLineID"))
        End With
        Return typLine
    End Function

    ''' <summary>
    ''' The item lines of a consignment as a view (all columns of TMS_CNItemLine), for filtering by
    ''' ConsignmentLineID; an empty view on an error.
    ''' </summary>
    Public Shared Function GetConsignmentItems(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As DataView
        Try
            ' Items are found through their consignment line's ConsignmentID, not through the
            ' ConsignmentID column stored on the item line itself.
            Dim sSQL As String = "SELECT I.* FROM [TMS_CNItemLine] AS I INNER JOIN [TMS_ConsignmentLine] AS L ON L.[ID] = I.[ConsignmentLineID] " &
                                 " WHERE L.[ConsignmentID] = @ConsignmentID ORDER BY I.[ItemNo], I.[ID]"
            Dim dtsItems As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ConsignmentID", lConsignmentID}})
            ' An empty result is not an error here and still returns a view of the (empty) table,
            ' so callers can filter it without checking for Nothing.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsItems) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return New DataView(New DataTable)
            End If
            Return New DataView(dtsItems.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New DataView(New DataTable)
    End Function

    ''' <summary>
    ''' The highest item number among the consignment's item lines; 0 when it has none.
    ''' </summary>
    Public Shared Function GetMaxItemNo(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As Integer
        ' ISNULL covers a consignment with no item lines, and DefaultIfEmpty covers GetNumbers
        ' returning an empty list on error. For example, item numbers 1, 2 and 5 give 5, while no
        ' items give 0.
        Return CInt(GetNumbers("SELECT ISNULL(MAX(I.[ItemNo]), 0) AS [Value] FROM [TMS_CNItemLine] AS I INNER JOIN [TMS_ConsignmentLine] AS L ON L.[ID] = I.[ConsignmentLineID] " &
                               " WHERE L.[ConsignmentID] = @ConsignmentID", typConnection, New Hashtable From {{"@ConsignmentID", lConsignmentID}}).DefaultIfEmpty(0).First)
    End Function

    ''' <summary>
    ''' The distinct PODs recorded against the consignment's item lines.
    ''' </summary>
    Public Shared Function GetPODList(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As List(Of Long)
        ' Item lines without a POD (PODID of 0) are left out, so the list holds only real PODs.
        Return GetNumbers("SELECT DISTINCT I.[PODID] AS [Value] FROM [TMS_CNItemLine] AS I INNER JOIN [TMS_ConsignmentLine] AS L ON L.[ID] = I.[ConsignmentLineID] " &
                          " WHERE L.[ConsignmentID] = @ConsignmentID AND I.[PODID] > 0", typConnection, New Hashtable From {{"@ConsignmentID", lConsignmentID}})
    End Function

    ''' <summary>
    ''' The distinct consignments that have item lines delivered under the POD.
    ''' </summary>
    Public Shared Function GetConsignmentListForPODs(ByVal lPODID As Long, ByVal typConnection As IConnectionVars) As List(Of Long)
        ' DISTINCT collapses the many item lines of one consignment into one entry.
        Return GetNumbers("SELECT DISTINCT L.[ConsignmentID] AS [Value] FROM [TMS_CNItemLine] AS I INNER JOIN [TMS_ConsignmentLine] AS L ON L.[ID] = I.[ConsignmentLineID] " &
                          " WHERE I.[PODID] = @PODID", typConnection, New Hashtable From {{"@PODID", lPODID}})
    End Function
#End Region

#Region "Location checks"

    ''' <summary>
    ''' True when the consignment has item lines and every one of them has an actual planning record
    ''' (in, not yet out) at the location of that type and ID.
    ''' </summary>
    Public Shared Function CheckAllItemsAtLocation(ByVal lConsignmentID As Long, ByVal eLocationType As e_LocationReferenceType, ByVal lLocationID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Return CheckItemsAt(lConsignmentID, eLocationType, lLocationID, False, typConnection)
    End Function

    ''' <summary>
    ''' True when the consignment has container item lines and every one of them is actually in at
    ''' the final (delivery) depot.
    ''' </summary>
    Public Shared Function CheckAllContainersAtFinalLocation(ByVal lConsignmentID As Long, ByVal lDeliveryDepotID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Return CheckItemsAt(lConsignmentID, e_LocationReferenceType.Depot, lDeliveryDepotID, True, typConnection)
    End Function

    Private Shared Function CheckItemsAt(ByVal lConsignmentID As Long, ByVal eLocationType As e_LocationReferenceType, ByVal lLocationID As Long,
                                         ByVal bContainersOnly As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' The enum value is mapped to the TRACKING_LOCATION parameter ID, which is the form in
            ' which planning records store the location type.
            Dim lLocationTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", CInt(eLocationType), ReturnTypes.NumField1, False)
            Dim sItems As String = "FROM [TMS_CNItemLine] AS I INNER JOIN [TMS_ConsignmentLine] AS L ON L.[ID] = I.[ConsignmentLineID] WHERE L.[ConsignmentID] = @ConsignmentID"
            ' With bContainersOnly, only item lines listed in TMS_ConsignmentContainer for the
            ' same consignment are counted.
            If bContainersOnly Then sItems &= " AND I.[ID] IN (SELECT [CNItemLineID] FROM [TMS_ConsignmentContainer] WHERE [ConsignmentID] = @ConsignmentID)"
            ' One query returns two counts: all matching items, then those without a planning
            ' record that is actually in and not yet out at the location. UNION ALL keeps both
            ' rows even when the counts are equal; UNION would merge 0 and 0 into a single row.
            Dim sSQL As String = "SELECT COUNT(*) AS [Value] " & sItems & vbNewLine &
                                 " UNION ALL SELECT COUNT(*) " & sItems & " AND NOT EXISTS (SELECT 1 FROM [TMS_ConsignmentPlanning] AS P WHERE P.[CNItemLineID] = I.[ID]" &
                                 " AND P.[LocationReferenceTypeID] = @LocationTypeID AND P.[LocationReferenceID] = @LocationID" &
                                 " AND P.[InActualFlag] = 1 AND P.[OutActualFlag] = 0)"
            Dim lstCounts As List(Of Long) = GetNumbers(sSQL, typConnection, New Hashtable From {{"@ConsignmentID", lConsignmentID}, {"@LocationTypeID", lLocationTypeID}, {"@LocationID", lLocationID}})
            ' Exactly two counts are required, so an error (empty list) gives False. Counts of 4
            ' and 0 give True; 4 and 1 give False; 0 and 0 give False, because a consignment with
            ' no items is never treated as complete.
            Return lstCounts.Count = 2 AndAlso lstCounts(0) > 0 AndAlso lstCounts(1) = 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region

#Region "SQL"

    ''' <summary>
    ''' The insert of one item line.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNItemLine(ByVal typCNItemLine As cls_TMS_CNItemLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Numbers are written in the invariant culture so decimals always use a point. For
            ' example, a weight of 12.5 is written as 12.5 and not as 12,5 on a machine whose
            ' locale uses commas.
            Dim Num = Function(oValue As Object) Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
            With typCNItemLine
                sSQL = " INSERT INTO [TMS_CNItemLine] ([ConsignmentLineID], [ConsignmentID], [ItemNo], [Items], [Pallets], [PalletSpaces], [Weight], [Cubic]"
                sSQL &= ", [Width], [Length], [Height], [DGWeightValue], [Barcode], [Barcode2D], [ArticleNumber], [SerialBatch], [PODID]"
                ' LastScanDate is not in the column list, so a newly inserted line starts without
                ' a scan date.
                sSQL &= ", [CustomerOrderLineID], [StockOrderLineID], [ChildCNItemLineID] ) VALUES ( "
                sSQL &= Num(.ConsignmentLineID) & ", " & Num(.ConsignmentID) & ", " & Num(.ItemNo) & ", " & Num(.Items) & ", " & Num(.Pallets)
                sSQL &= ", " & Num(.PalletSpaces) & ", " & Num(.Weight) & ", " & Num(.Cubic) & ", " & Num(.Width) & ", " & Num(.Length) & ", " & Num(.Height)
                ' Text values go through the connector's Str2SQL, and Nothing is passed as empty
                ' text.
                sSQL &= ", " & Num(.DGWeightValue) & ", " & typConnection.dbcConnector.Str2SQL(If(.Barcode, "")) & ", " & typConnection.dbcConnector.Str2SQL(If(.Barcode2D, ""))
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(If(.ArticleNumber, "")) & ", " & typConnection.dbcConnector.Str2SQL(If(.SerialBatch, ""))
                ' The statement ends with a newline so that several of these inserts can be joined
                ' into one batch.
                sSQL &= ", " & Num(.PODID) & ", " & Num(.CustomerOrderLineID) & ", " & Num(.StockOrderLineID) & ", " & Num(.ChildCNItemLineID) & " ) " & vbNewLine
            End With
        Catch ex As Exception
            ' On error, the text returned is an EXEC of LogCriticalError with this method's name,
            ' so a batch built from it runs that call instead of a partial insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Helpers"

    ''' <summary>
    ''' The first column of every row of the query as numbers; empty on an error.
    ''' </summary>
    Private Shared Function GetNumbers(ByVal sSQL As String, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As List(Of Long)
        Dim lstValues As New List(Of Long)
        Try
            Dim dtsValues As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
            ' No rows fall through to an empty list, the same result as an error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsValues)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drwValue As DataRow In dtsValues.Tables(0).Rows
                        ' Only the first column is read. ToString followed by Val turns a null
                        ' into 0, and any fraction is rounded by CLng.
                        lstValues.Add(CLng(Val(drwValue(0).ToString)))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstValues
    End Function

#End Region

End Class
