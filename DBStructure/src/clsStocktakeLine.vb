' Converts rows of the StocktakeLine table to and from cls_StocktakeLine objects by building
' SELECT, INSERT, UPDATE and DELETE text from property values and running it through
' typConnection.dbcConnector. Reads flow from GetStocktakeLine(ID) to GetStocktakeLine(clause),
' then GetSQL_StocktakeLine, GetDataView and Populate_StocktakeLine. Writes flow from
' InsertStocktakeLine or UpdateStocktakeLine to the matching GetSQL_ builder and then ExecSQL.
' Each method catches exceptions and passes them to typConnection.chlHandler.Err_Handler, so
' callers get a default object, False, an empty view or a LogCriticalError statement instead of an
' exception. GetStocktakeLines loads a stored grid query, fills its placeholders and can pass the
' result to clsStocktake.ProcessPackagedStock.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Every member is Shared and the class keeps no state. Each call needs an IConnectionVars, which
''' supplies both the database connector and the error handler.
''' </summary>
Public Class clsStocktakeLine
    ''' <summary>
    ''' Copies row lRow of the view into a new object; the default of 0 takes the first row. With
    ''' zero rows it returns the new object unfilled and reports nothing. An exception part-way
    ''' through is caught, so the returned object may hold only the fields assigned before it.
    ''' </summary>
    Public Shared Function Populate_StocktakeLine(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_StocktakeLine
        Dim typStocktakeLine As New cls_StocktakeLine
        Try
            If dtvView.Table IsNot Nothing Then
                If dtvView.Count > 0 Then
                    With dtvView(lRow)
                        typStocktakeLine.ID = .Item("ID")
                        typStocktakeLine.StocktakeID = .Item("StocktakeID")
                        typStocktakeLine.WHBatchBinID = .Item("WHBatchBinID")
                        typStocktakeLine.WarehouseID = .Item("WarehouseID")
                        typStocktakeLine.PrincipalID = .Item("PrincipalID")
                        typStocktakeLine.BinLocationID = .Item("BinLocationID")
                        typStocktakeLine.ProductID = .Item("ProductID")
                        ' ToString turns a DBNull serial/batch into an empty string instead of
                        ' failing the assignment.
                        typStocktakeLine.Serial_Batch = .Item("Serial_Batch").ToString
                        typStocktakeLine.GradeID = .Item("GradeID")
                        ' Null dates are skipped, so UseByDate and MfgDate keep whatever default
                        ' the new object has.
                        If Not IsDBNull(.Item("UseByDate")) Then typStocktakeLine.UseByDate = .Item("UseByDate")
                        If Not IsDBNull(.Item("MfgDate")) Then typStocktakeLine.MfgDate = .Item("MfgDate")
                        typStocktakeLine.SOHQty = .Item("SOHQty")
                        typStocktakeLine.CountQty = .Item("CountQty")
                        typStocktakeLine.PageNo = .Item("PageNo")
                        typStocktakeLine.LineNo = .Item("LineNo")
                        typStocktakeLine.JobID = .Item("JobID")
                        typStocktakeLine.BatchCardID = .Item("BatchCardID")
                        typStocktakeLine.PackageID = .Item("PackageID")
                        typStocktakeLine.PreCounted = .Item("PreCounted")
                        typStocktakeLine.WIPQty = .Item("WIPQty")
                        typStocktakeLine.ReasonID = .Item("ReasonID")
                        ' Same as Serial_Batch: a null note becomes an empty string.
                        typStocktakeLine.LineNotes = .Item("LineNotes").ToString
                        ' IsManualReason and ReasonDesc only come from queries that join the
                        ' reason data. The select built in this class has neither, so ManualReason
                        ' is read from its stored column there.
                        If dtvView.Table.Columns.Contains("IsManualReason") Then
                            ' When the reason is not flagged as manual, ManualReason keeps its
                            ' default and ReasonDesc is not read.
                            If .Item("IsManualReason") = YesNoType.Yes Then
                                typStocktakeLine.ManualReason = .Item("ReasonDesc").ToString
                            End If
                        ElseIf dtvView.Table.Columns.Contains("ManualReason") Then
                            typStocktakeLine.ManualReason = .Item("ManualReason").ToString
                        End If
                        ' StockNotesID is read without a column check, so every query passed in
                        ' must include it.
                        typStocktakeLine.StockNotesID = .Item("StockNotesID")
                        ' StockNotesText only exists in queries that join the note text; the
                        ' select in this class lacks it, so _StockNotesText stays at its default
                        ' there.
                        If dtvView.Table.Columns.Contains("StockNotesText") Then
                            typStocktakeLine._StockNotesText = .Item("StockNotesText").ToString
                        End If
                    End With
                End If
            Else
                ' A view with no table is treated as a failed query, so the connector's last error
                ' is reported and the empty object is returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                          typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeLine
    End Function

    ''' <summary>
    ''' Builds the update text and executes it, returning ExecSQL's result, or False on an
    ''' exception. If the builder caught an error, the text executed is its LogCriticalError call,
    ''' and the result reflects that call.
    ''' </summary>
    Public Shared Function UpdateStocktakeLine(ByVal typStocktakeLine As cls_StocktakeLine, ByVal typConnection As IConnectionVars) As Boolean
        Dim bRtn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_StocktakeLine(typStocktakeLine, typConnection)

            bRtn = typConnection.dbcConnector.ExecSQL(sSQL)
            ' ExecSQL reports failure only by returning False, so the connector's stored exception
            ' is fetched and passed to the handler.
            If bRtn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                          typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' Same flow as UpdateStocktakeLine but with insert text. ID is not in the column list, so the
    ''' database supplies it, and the object's ID is not changed here.
    ''' </summary>
    Public Shared Function InsertStocktakeLine(ByVal typStocktakeLine As cls_StocktakeLine, ByVal typConnection As IConnectionVars) As Boolean
        Dim bRtn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_StocktakeLine(typStocktakeLine, typConnection)

            bRtn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bRtn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                          typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order, 23 entries each, with the
    ''' same columns as the update builder. Numeric IDs are appended raw, text goes through Str2SQL
    ''' and dates go through Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StocktakeLine(ByVal typStocktakeLine As cls_StocktakeLine, _
                                                ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStocktakeLine
                sSQL = " INSERT INTO [StocktakeLine] "
                sSQL += " ( "
                sSQL += "  [StocktakeID] "
                sSQL += ", [WHBatchBinID] "
                sSQL += ", [WarehouseID] "
                sSQL += ", [PrincipalID] "
                sSQL += ", [BinLocationID] "
                sSQL += ", [ProductID] "
                sSQL += ", [Serial_Batch] "
                sSQL += ", [GradeID] "
                sSQL += ", [UseByDate] "
                sSQL += ", [MfgDate] "
                sSQL += ", [SOHQty] "
                sSQL += ", [CountQty] "
                sSQL += ", [PageNo] "
                sSQL += ", [LineNo] "
                sSQL += ", [JobID] "
                sSQL += ", [BatchCardID] "
                sSQL += ", [PackageID] "
                sSQL += ", [PreCounted] "
                sSQL += ", [WIPQty] "
                sSQL += ", [ReasonID] "
                sSQL += ", [LineNotes] "
                sSQL += ", [ManualReason] "
                sSQL += ", [StockNotesID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .StocktakeID
                sSQL += ", " & .WHBatchBinID
                sSQL += ", " & .WarehouseID
                sSQL += ", " & .PrincipalID
                sSQL += ", " & .BinLocationID
                sSQL += ", " & .ProductID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL += ", " & .GradeID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                ' InvariantCulture keeps '.' as the decimal separator. Under a comma-decimal
                ' culture, 12.5 would become "12,5" and add an extra value to the VALUES list, so
                ' the insert would fail.
                sSQL += ", " & .SOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .CountQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .PageNo
                sSQL += ", " & .LineNo
                sSQL += ", " & .JobID
                sSQL += ", " & .BatchCardID
                sSQL += ", " & .PackageID
                sSQL += ", " & .PreCounted
                sSQL += ", " & .WIPQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .ReasonID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.LineNotes)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                ' StockNotesID is passed through Str2SQL and written as text, unlike the other
                ' IDs. The update builder does the same.
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.StockNotesID)
                sSQL += " ) "

            End With
        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError with this method's name,
            ' so a caller that executes it logs the error instead of running a half-built
            ' statement.
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Sets all 23 data columns from the object and keys the row on its ID, which is not itself in
    ''' SET. The object must therefore carry the ID of an existing row, for example one filled by
    ''' GetStocktakeLine.
    ''' </summary>
    Public Shared Function GetSQL_Update_StocktakeLine(ByVal typStocktakeLine As cls_StocktakeLine, _
                                                ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStocktakeLine
                sSQL = " UPDATE [StocktakeLine] "
                sSQL += " SET "
                sSQL += "  [StocktakeID] = " & .StocktakeID
                sSQL += ", [WHBatchBinID] = " & .WHBatchBinID
                sSQL += ", [WarehouseID] = " & .WarehouseID
                sSQL += ", [PrincipalID] = " & .PrincipalID
                sSQL += ", [BinLocationID] = " & .BinLocationID
                sSQL += ", [ProductID] = " & .ProductID
                sSQL += ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL += ", [GradeID] = " & .GradeID
                sSQL += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL += ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                ' Quantities use InvariantCulture for the same reason as in the insert builder.
                sSQL += ", [SOHQty] = " & .SOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [CountQty] = " & .CountQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [PageNo] = " & .PageNo
                sSQL += ", [LineNo] = " & .LineNo
                sSQL += ", [JobID] = " & .JobID
                sSQL += ", [BatchCardID] = " & .BatchCardID
                sSQL += ", [PackageID] = " & .PackageID
                sSQL += ", [PreCounted] = " & .PreCounted
                sSQL += ", [WIPQty] = " & .WIPQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [ReasonID] = " & .ReasonID
                sSQL += ", [LineNotes] = " & typConnection.dbcConnector.Str2SQL(.LineNotes)
                sSQL += ", [ManualReason] = " & typConnection.dbcConnector.Str2SQL(.ManualReason)
                sSQL += ", [StockNotesID] = " & typConnection.dbcConnector.Str2SQL(.StockNotesID)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The ID goes last, after " [ID]  = ", giving for example "WHERE [ID] = 42".
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the text for removing the single row with the object's ID; the caller must
    ''' execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StocktakeLine(ByVal typStocktakeLine As cls_StocktakeLine, _
                                                ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [StocktakeLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typStocktakeLine.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This overload removes every line belonging to the stocktake lStocktake, for example all
    ''' lines whose StocktakeID is 7.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StocktakeLine(ByVal lStocktake As Long, _
                                                ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [StocktakeLine] "
            sSQL += " WHERE "
            sSQL += " [StocktakeID] = " & lStocktake
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended right after the table name, so it must start with a space and a
    ''' clause such as " WHERE [ID] = 42". With the default empty string, every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_StocktakeLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [StocktakeID] "
            sSQL += ", [WHBatchBinID] "
            sSQL += ", [WarehouseID] "
            sSQL += ", [PrincipalID] "
            sSQL += ", [BinLocationID] "
            sSQL += ", [ProductID] "
            sSQL += ", [Serial_Batch] "
            sSQL += ", [GradeID] "
            sSQL += ", [UseByDate] "
            sSQL += ", [MfgDate] "
            sSQL += ", [SOHQty] "
            ' ISNULL returns 0 for an uncounted line instead of DBNull, because
            ' Populate_StocktakeLine assigns CountQty with no null check.
            sSQL += ", ISNULL([CountQty],0) AS CountQty "
            sSQL += ", [PageNo] "
            sSQL += ", [LineNo] "
            sSQL += ", [JobID] "
            sSQL += ", [BatchCardID] "
            sSQL += ", [PackageID] "
            sSQL += ", [PreCounted] "
            sSQL += ", [WIPQty] "
            sSQL += ", [ReasonID] "
            sSQL += ", [LineNotes] "
            ' This select has ManualReason but not IsManualReason or StockNotesText, so
            ' Populate_StocktakeLine takes its stored-column branch for rows from here.
            sSQL += ", [ManualReason] "
            sSQL += ", [StockNotesID] "
            sSQL += " FROM [StocktakeLine] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Populates the datasource for the stocktake lines grid
    ''' </summary>
    ''' <param name="lStocktakeID">Stocktake ID ( Link to stocktakeline grouping )</param>
    ''' <param name="bUsePackages">If we want to group the stock by packages or not</param>
    ''' <param name="typConnection">DB Connection Object</param>
    ''' <returns>Data View with the grid information</returns>
    Public Shared Function GetStocktakeLines(ByVal lStocktakeID As Long, _
                                             ByVal bUsePackages As Boolean, _
                                             ByVal typConnection As IConnectionVars, _
                                             Optional ByVal bAddFinStockToStocktake As Boolean = False) As DataView
        ' The query text and sort order come from the grid configuration row named
        ' grdStocktakeLines, not from this class.
        Dim dvView As New DataView
        Try
            Dim sSQL As String = ""

            Dim typSQLStatements As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = 'grdStocktakeLines'", typConnection)
            sSQL = typSQLStatements.SQL_Statement
            If bAddFinStockToStocktake = True Then
                ' The AND is appended straight after the stored statement and before any ORDER BY.
                ' The statement must therefore end inside a WHERE clause, and the filter keeps
                ' only lines with PageNo 999.
                sSQL = sSQL & " AND StocktakeLine.PageNo = 999 "
            End If
            If typSQLStatements.Order_By.Trim <> "" Then
                sSQL = sSQL & " ORDER BY " & typSQLStatements.Order_By
            End If
            ' The placeholders are replaced after ORDER BY has been added, so they are also filled
            ' if they appear in Order_By. For a stocktake ID of 42, every %StocktakeID% becomes
            ' 42.
            sSQL = sSQL.Replace("%StocktakeID%", lStocktakeID)
            ' show pre counted dont matter what is constant here
            sSQL = sSQL.Replace("%ShowPreCount%", 0)
            ' The status ID is looked up in the parameter table under STOCKTAKE_STATUS with 3 and
            ' NumField1, so the query does not hold a fixed value.
            sSQL = sSQL.Replace("%EntryCompletedStatusID%", clsParamVar.GetID(typConnection, "STOCKTAKE_STATUS", 3, ReturnTypes.NumField1, False))
            ' Filled with the handler's current language ID, so text the query looks up comes back
            ' in the user's language.
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            'Problem with display if an issue occur: Might mean French is incorrectly set and display languageid instead text
            dvView = typConnection.dbcConnector.GetDataView(sSQL)
            ' A missing table means the query failed. The error is reported and the unprocessed
            ' view is still returned.
            If dvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                          typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' Package processing runs only on a loaded view, and False tells it the stock is
                ' not being counted at the moment.
                If bUsePackages Then
                    'bPostCountStockDisplay = Whether the stock is being counted at the moment, or if the previously counted information from the database is being displayed.
                    'If stock is not being countd, the current counted amounts on these lines will be displayed as the original numbers (SOHQty)
                    '   as opposed to teh DB information used to calculate what was counted.
                    clsStocktake.ProcessPackagedStock(dvView, False, typConnection)

                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' On any failure this is the empty DataView created at the start, or the view as far as it
        ' got.
        Return dvView
    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" from the line ID and delegates to the clause overload; an unknown
    ''' ID gives an unfilled object.
    ''' </summary>
    Public Shared Function GetStocktakeLine(ByVal lStocktakeLineID As Long, ByVal typConnection As IConnectionVars) As cls_StocktakeLine
        Dim typStocktakeLine As New cls_StocktakeLine
        Try
            typStocktakeLine = GetStocktakeLine(" WHERE [ID] = " & lStocktakeLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                          ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeLine
    End Function

    ''' <summary>
    ''' The clause is passed to GetSQL_StocktakeLine verbatim. Only the first returned row is used,
    ''' so a clause matching several lines yields just one of them.
    ''' </summary>
    Public Shared Function GetStocktakeLine(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_StocktakeLine
        Dim typStocktakeLine As New cls_StocktakeLine
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_StocktakeLine(typConnection, sSearchClause)
            ' The view goes straight to Populate_StocktakeLine, which reports a failed query
            ' itself and returns an unfilled object when nothing matched.
            typStocktakeLine = Populate_StocktakeLine(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                          ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeLine
    End Function

End Class
