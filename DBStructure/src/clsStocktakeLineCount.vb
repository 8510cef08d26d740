' Stores stocktake counts, each a counted quantity recorded against a stocktake line, and keeps
' the parent line's CountQty equal to the sum of its counts. Insert and update each run inside one
' transaction. First the parent line's bin location is filled in, then the parent line is found by
' its product attributes or created, then the count row is written and the parent total is
' recomputed, and only then is the work committed. Populate turns a DataView row into a count
' object and remembers the parent line ID it was loaded with, so that an update can also refresh a
' parent the count has moved away from. The GetSQL functions only build statement text, and on an
' exception they return a LogCriticalError call in place of the statement.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary

''' <summary>
''' Holds only Shared members. Each one takes the connection holder, whose connector runs the SQL
''' and whose handler reports errors and messages.
''' </summary>
Public Class clsStocktakeLineCount

    #Region "Populate Functions"
    ''' <summary>
    ''' Builds a count object from row iRow of the view. Columns are read by name, so the view needs
    ''' every column that GetSQL_StocktakeLineCount selects. On any failure the object built so far
    ''' is still returned.
    ''' </summary>
    Public Shared Function Populate_StocktakeLineCount(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional iRow As Integer = 0) As cls_StocktakeLineCount

        Dim typStocktakeLineCount As New cls_StocktakeLineCount

        Try
            ' A missing view or table is reported using the connector's last stored exception, and
            ' a blank object is returned.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typStocktakeLineCount
            End If
            ' A row index past the end, for example iRow 1 on a one-row view (1 <= 1), returns a
            ' blank object whose ID is left at its default. GetStocktakeLineCount reads that
            ' default ID as "not found".
            If dtvView.Count <= iRow Then Return typStocktakeLineCount
            With dtvView(iRow)
                ' Non-date columns are converted with no DBNull check, so a NULL in any of them
                ' throws and ends up in the Catch with the object only partly filled.
                typStocktakeLineCount.ID = CLng(.Item("ID"))
                typStocktakeLineCount.StocktakeID = CLng(.Item("StocktakeID"))
                typStocktakeLineCount.StocktakeLineID = CLng(.Item("StocktakeLineID"))
                typStocktakeLineCount.CountQty = CDbl(.Item("CountQty"))
                typStocktakeLineCount.EnteredByID = CLng(.Item("EnteredByID"))
                ' A NULL date leaves the property at its default Date value.
                If Not IsDBNull(.Item("EnteredDate")) Then typStocktakeLineCount.EnteredDate = CDate(.Item("EnteredDate"))
                typStocktakeLineCount.LastUserID = CLng(.Item("LastUserID"))
                If Not IsDBNull(.Item("LastUpdated")) Then typStocktakeLineCount.LastUpdated = CDate(.Item("LastUpdated"))
                typStocktakeLineCount.UOMID = CLng(.Item("UOMID"))
                typStocktakeLineCount.EnteredQty = CDbl(.Item("EnteredQty"))
                typStocktakeLineCount.LocationID = CLng(.Item("LocationID"))
                typStocktakeLineCount.Reference = .Item("Reference").ToString

                ' Records the parent line as loaded, so UpdateStocktakeLineCount can tell when a
                ' save has moved this count to a different StocktakeLine.
                typStocktakeLineCount._OrigStocktakeLineID = typStocktakeLineCount.StocktakeLineID

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeLineCount
    End Function
    #End Region

    #Region "Update Functions"
    ''' <summary>
    ''' Saves an existing count in one transaction and returns True only if every step and the
    ''' commit succeed; otherwise it rolls back and reports. The parent line is resolved again from
    ''' its attributes first, so editing those attributes can move the count to another line or to a
    ''' newly created one.
    ''' </summary>
    Public Shared Function UpdateStocktakeLineCount(ByVal typStocktakeLineCount As cls_StocktakeLineCount, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""
        Dim lStLineIDsToUpdate As New List(Of Long)
        Try
            lStLineIDsToUpdate.Add(typStocktakeLineCount.StocktakeLine.ID)

            ' Everything below uses ExecTransaction inside this transaction, including the
            ' statements run by the two Populate helpers.
            bResult = typConnection.dbcConnector.BeginTransaction
            If bResult Then bResult = PopulateBinLocationID(typStocktakeLineCount, typConnection)
            ' Can replace StocktakeLine.ID and StocktakeLineID with the matched or newly inserted
            ' line, so the UPDATE built next writes the resolved parent.
            If bResult Then bResult = PopulateStocktakeLineID(typStocktakeLineCount, typConnection)
            If typStocktakeLineCount.StocktakeLine.ID <> lStLineIDsToUpdate(0) Then lStLineIDsToUpdate.Add(typStocktakeLineCount.StocktakeLine.ID)

            If bResult Then
                sSQL = clsStocktakeLineCount.GetSQL_Update_StocktakeLineCount(typStocktakeLineCount, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bResult Then
                ' Sets the parent's CountQty to the sum of all its count rows. The INNER JOIN
                ' limits the change to that one line, and the line always has at least the row
                ' just saved.
                sSQL = "UPDATE StocktakeLine SET CountQty = CountLines.CountQty FROM StocktakeLine "
                sSQL &= " INNER JOIN (SELECT SUM(CountQty) AS CountQty, StocktakeLineID FROM StocktakeLineCount WHERE StocktakeLineID =" & CStr(typStocktakeLineCount.StocktakeLine.ID)
                sSQL &= " GROUP BY StocktakeLineCount.StocktakeLineID "
                sSQL &= ") AS CountLines ON CountLines.StocktakeLineID = StocktakeLine.ID "
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bResult And typStocktakeLineCount._OrigStocktakeLineID <> typStocktakeLineCount.StocktakeLineID And typStocktakeLineCount._OrigStocktakeLineID > 0 Then
                sSQL = "UPDATE StocktakeLine SET CountQty = CountLines.CountQty FROM StocktakeLine "
                ' LEFT JOIN together with the WHERE clause always hits the old line. If it has no
                ' counts left, CountQty becomes NULL rather than keeping the stale total.
                sSQL &= " LEFT JOIN (SELECT SUM(CountQty) AS CountQty, StocktakeLineID FROM StocktakeLineCount WHERE StocktakeLineID =" & CStr(typStocktakeLineCount._OrigStocktakeLineID)
                sSQL &= " GROUP BY StocktakeLineCount.StocktakeLineID "
                sSQL &= ") AS CountLines ON CountLines.StocktakeLineID = StocktakeLine.ID "
                sSQL &= " WHERE StocktakeLine.ID = " & CStr(typStocktakeLineCount._OrigStocktakeLineID)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            ' Any failed step, including a failed commit, ends here and reports the connector's
            ' stored exception.
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    #End Region

    #Region "Insert Functions"
    ''' <summary>
    ''' Adds a new count in one transaction: fill in the bin, resolve or create the parent line,
    ''' insert the count, recompute the parent total, then commit. Any failure rolls all of it back
    ''' and returns False.
    ''' </summary>
    Public Shared Function InsertStocktakeLineCount(ByVal typStocktakeLineCount As cls_StocktakeLineCount, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""
        Try
            bResult = typConnection.dbcConnector.BeginTransaction
            If bResult Then bResult = PopulateBinLocationID(typStocktakeLineCount, typConnection)  'Not expecting users to populate Bin Location in Stock Take
            If bResult Then bResult = PopulateStocktakeLineID(typStocktakeLineCount, typConnection)
            If bResult Then
                sSQL = clsStocktakeLineCount.GetSQL_Insert_StocktakeLineCount(typStocktakeLineCount, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bResult Then
                'Update Counted Qty in Parent StocktakeLine Record
                sSQL = "UPDATE StocktakeLine SET CountQty = CountLines.CountQty FROM StocktakeLine "
                sSQL &= " INNER JOIN (SELECT SUM(CountQty) AS CountQty, StocktakeLineID FROM StocktakeLineCount WHERE StocktakeLineID =" & CStr(typStocktakeLineCount.StocktakeLine.ID)
                sSQL &= " GROUP BY StocktakeLineCount.StocktakeLineID "
                sSQL &= ") AS CountLines ON CountLines.StocktakeLineID = StocktakeLine.ID "
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction
            End If
            ' Reports only when the connector holds an exception, then clears it so the same error
            ' is not reported again by a later call.
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Makes sure the parent line has a bin. A positive BinLocationID is kept as it is. Otherwise
    ''' the product-warehouse record for the line's warehouse, principal and product supplies one,
    ''' and the line's BinLocationID is overwritten with it.
    ''' </summary>
    Private Shared Function PopulateBinLocationID(ByVal typCountLine As cls_StocktakeLineCount, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            If typCountLine.StocktakeLine.BinLocationID > 0 Then
                Return True
            End If
            Dim typProdWH As cls_WMS_ProdWH
            With typCountLine.StocktakeLine
                typProdWH = clsProductWarehouse.GetWMS_ProdWH(.WarehouseID, .PrincipalID, .ProductID, typConnection)
                If typProdWH.ID = 0 Then
                    ' No matching product-warehouse record (ID 0) shows the message keyed
                    ' clsStocktakeLineCount_1 and fails the save.
                    typConnection.chlHandler.MLMsg_Handler("clsStocktakeLineCount_1", MsgBoxStyle.Exclamation)
                    Return False
                End If
                .BinLocationID = typProdWH.BinLocationID
            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Points the count at the StocktakeLine whose product, batch, dates, grade, bin, stocktake,
    ''' batch card and job all match the attached line, and inserts such a line when none exists.
    ''' The bin is part of the match, so PopulateBinLocationID must run first.
    ''' </summary>
    Private Shared Function PopulateStocktakeLineID(ByVal typCountLine As cls_StocktakeLineCount, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dsStockLines As DataSet
            With typCountLine.StocktakeLine
                sSQL = "SELECT ID FROM StocktakeLine "
                sSQL &= " WHERE ProductID = " & CStr(.ProductID)
                sSQL &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                ' A Date with year 1 is the unset default value, so it is matched as SQL NULL; an
                ' equality test against NULL would never match.
                If .UseByDate.Year = 1 Then
                    sSQL &= " AND UseByDate IS NULL "
                Else
                    sSQL &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                End If
                If .MfgDate.Year = 1 Then
                    sSQL &= " AND MfgDate IS NULL "
                Else
                    sSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                End If
                sSQL &= " AND GradeID = " & CStr(.GradeID)
                sSQL &= " AND BinLocationID = " & CStr(.BinLocationID)
                sSQL &= " AND StocktakeID = " & CStr(.StocktakeID)
                sSQL &= " AND BatchCardID = " & CStr(.BatchCardID)
                sSQL &= " AND JobID = " & CStr(.JobID)
                ' Only lines with PackageID 0 are considered.
                sSQL &= " AND PackageID = 0 "
            End With

            dsStockLines = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Result 1 leads to inserting a new line, 0 reads the first row, and -1 fails. Any
            ' other value returns True without changing either ID.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsStockLines)
                Case 1
                    sSQL = clsStocktakeLineCount.GetSQL_InsertStockLineFromCount(typCountLine, typConnection)
                    If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                        ' The connector's Identity value becomes the new line's ID, and it is
                        ' copied to the count so the count row references it.
                        typCountLine.StocktakeLine.ID = typConnection.dbcConnector.Identity
                        typCountLine.StocktakeLineID = typCountLine.StocktakeLine.ID
                        Return True
                    End If
                    Return False
                Case 0
                    ' If several lines match, the first row returned is used.
                    typCountLine.StocktakeLine.ID = CLng(dsStockLines.Tables(0).Rows(0).Item("ID"))
                    typCountLine.StocktakeLineID = typCountLine.StocktakeLine.ID
                    Return True
                Case -1
                    Return False
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds an INSERT…SELECT that creates a stocktake line from the count's attached line. Its
    ''' page and line numbers come from the lines already in the same stocktake.
    ''' </summary>
    Private Shared Function GetSQL_InsertStockLineFromCount(ByVal typCountLine As cls_StocktakeLineCount, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typCountLine.StocktakeLine
                sSQL = " INSERT INTO [StocktakeLine] "
                sSQL &= " ( "
                sSQL &= "  [StocktakeID] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [PrincipalID] "
                sSQL &= ", [BinLocationID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [Serial_Batch] "
                sSQL &= ", [UseByDate] "
                sSQL &= ", [MfgDate] "
                sSQL &= ", [GradeID] "
                sSQL &= ", [SOHQty] "
                sSQL &= ", [CountQty] "
                sSQL &= ", [PageNo] "
                sSQL &= ", [LineNo] "
                sSQL &= ", [AssignedToID] "
                sSQL &= ", [BatchCardID] "
                sSQL &= ", [JobID] "
                sSQL &= " ) "
                sSQL &= " SELECT "
                sSQL &= "  " & CStr(.StocktakeID)
                sSQL &= ", " & CStr(.WarehouseID)
                sSQL &= ", " & CStr(.PrincipalID)
                sSQL &= ", " & CStr(.BinLocationID)
                sSQL &= ", " & CStr(.ProductID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL &= ", " & CStr(.GradeID)
                ' SOHQty and CountQty both start at 0; the caller recomputes CountQty from the
                ' counts straight after.
                sSQL &= ", 0 "
                sSQL &= ", 0 "
                sSQL &= ", MAX(PageNo) AS PageNo "
                sSQL &= ", MAX([LineNo]) + 1 AS [LineNo] "
                sSQL &= ", 0 "
                sSQL &= ", " & CStr(.BatchCardID)
                sSQL &= ", " & CStr(.JobID)
                sSQL &= " FROM StocktakeLine "
                sSQL &= " WHERE StocktakeID = " & CStr(.StocktakeID)
            End With
        Catch ex As Exception
            ' On an exception the caller receives this stored-procedure call as its statement
            ' text.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds the INSERT for a count row. StocktakeLineID is taken from the count itself, so it
    ''' must already be resolved.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StocktakeLineCount(ByVal typStocktakeLineCount As cls_StocktakeLineCount, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStocktakeLineCount
            sSQL = " INSERT INTO [StocktakeLineCount] "
            sSQL &= " ( "
            sSQL &= "  [StocktakeID] "
            sSQL &= ", [StocktakeLineID] "
            sSQL &= ", [CountQty] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [EnteredDate] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UOMID] "
            sSQL &= ", [EnteredQty] "
            sSQL &= ", [LocationID] "
            sSQL &= ", [Reference] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            sSQL &= "  " & CStr(.StocktakeID)
            sSQL &= ", " & CStr(.StocktakeLineID)
            ' Invariant culture always writes a point decimal separator, so 12.5 stays 12.5 in the
            ' SQL whatever the machine's locale.
            sSQL &= ", " & .CountQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", " & CStr(.EnteredByID)
            ' Both EnteredDate and LastUpdated come from the server clock; the object's own date
            ' values are ignored on insert.
            sSQL &= ", GetDate() "
            sSQL &= ", " & CStr(.LastUserID)
            sSQL &= ", GetDate() "
            sSQL &= ", " & CStr(.UOMID)
            sSQL &= ", " & .EnteredQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", " & CStr(.LocationID)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
            sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    #End Region

    #Region "SQL Functions"
    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the count row identified by ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_StocktakeLineCount(ByVal typStocktakeLineCount As cls_StocktakeLineCount, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStocktakeLineCount
            sSQL = " UPDATE [StocktakeLineCount] "
            sSQL &= " SET "
            sSQL &= "  [StocktakeID] = " & CStr(.StocktakeID)
            sSQL &= ", [StocktakeLineID] = " & CStr(.StocktakeLineID)
            sSQL &= ", [CountQty] = " & .CountQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", [EnteredByID] = " & CStr(.EnteredByID)
            ' Unlike insert, EnteredDate is written back from the object, while LastUpdated is
            ' again taken from the server clock.
            sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
            sSQL &= ", [LastUserID] = " & CStr(.LastUserID)
            sSQL &= ", [LastUpdated] = getdate() "
            sSQL &= ", [UOMID] = " & CStr(.UOMID)
            sSQL &= ", [EnteredQty] = " & .EnteredQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", [LocationID] = " & CStr(.LocationID)
            sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds a DELETE for the count row with this ID. It does not recompute the parent line's
    ''' CountQty.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StocktakeLineCount(ByVal typStocktakeLineCount As cls_StocktakeLineCount, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [StocktakeLineCount] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(typStocktakeLineCount.ID)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space, as in
    ''' " WHERE ID = 5".
    ''' </summary>
    Public Shared Function GetSQL_StocktakeLineCount(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [StocktakeID] "
            sSQL &= ", [StocktakeLineID] "
            sSQL &= ", [CountQty] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [EnteredDate] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UOMID] "
            sSQL &= ", [EnteredQty] "
            sSQL &= ", [LocationID] "
            sSQL &= ", [Reference] "
            sSQL &= " FROM [StocktakeLineCount] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    #End Region

    #Region "Additional Functions"
    ''' <summary>
    ''' Writes every count of the line at iLineNo, inserting those with ID 0 and updating the rest.
    ''' It only calls ExecTransaction; it never begins, commits or rolls back a transaction, and it
    ''' leaves the parent CountQty unchanged.
    ''' </summary>
    Public Shared Function SaveCountLines(ByVal typStocktakeLines() As cls_StocktakeLine, ByVal iLineNo As Integer, ByVal typConnection As IConnectionVars) As Boolean

        Dim iCount As Integer
        Dim sSQL As String = ""
        Dim bResult As Boolean = True

        Try
            ' An empty CountLines list runs no statements and returns True. An out-of-range
            ' iLineNo throws, is reported, and returns False.
            For iCount = 0 To typStocktakeLines(iLineNo).CountLines.Count - 1
                With typStocktakeLines(iLineNo)
                    ' Each count is stamped with its parent's stocktake and line IDs before its
                    ' SQL is built, so the saved rows always point at this line.
                    .CountLines(iCount).StocktakeID = .StocktakeID
                    .CountLines(iCount).StocktakeLineID = .ID
                    If .CountLines(iCount).ID = 0 Then
                        sSQL = clsStocktakeLineCount.GetSQL_Insert_StocktakeLineCount(.CountLines(iCount), typConnection)
                    Else
                        sSQL = clsStocktakeLineCount.GetSQL_Update_StocktakeLineCount(.CountLines(iCount), typConnection)
                    End If
                    ' The loop stops at the first failure, and statements that already ran are
                    ' left for the caller's transaction handling.
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' A newly inserted count takes the connector's Identity value as its ID, so
                    ' saving again issues an UPDATE rather than a second INSERT.
                    If bResult AndAlso .CountLines(iCount).ID = 0 Then .CountLines(iCount).ID = typConnection.dbcConnector.Identity
                    If Not bResult Then
                        Return False
                    End If
                End With
            Next
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs the SummariseCountLines stored procedure for this stocktake's ID through
    ''' ExecTransaction and returns whether it succeeded.
    ''' </summary>
    Public Shared Function SummariseCountLines(ByVal typStocktake As cls_Stocktake, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "EXEC dbo.SummariseCountLines " & CStr(typStocktake.ID)
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads one count by ID together with its parent StocktakeLine. A missing row gives a blank
    ''' object with no line attached.
    ''' </summary>
    Public Shared Function GetStocktakeLineCount(ByVal lStocktakeLineCountID As Long, ByVal typConnection As IConnectionVars) As cls_StocktakeLineCount

        Dim typStocktakeLineCount As New cls_StocktakeLineCount

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_StocktakeLineCount(typConnection, " WHERE ID = " & CStr(lStocktakeLineCountID))
            ' Reads the first row of the result through Populate_StocktakeLineCount.
            typStocktakeLineCount = Populate_StocktakeLineCount(New DataView(typConnection.dbcConnector.GetDataSet(sSQL).Tables(0)), typConnection)
            ' The parent line is fetched only when a row was found, because Populate leaves the ID
            ' at its default otherwise.
            If typStocktakeLineCount.ID > 0 Then typStocktakeLineCount.StocktakeLine = clsStocktakeLine.GetStocktakeLine(typStocktakeLineCount.StocktakeLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeLineCount
    End Function
    #End Region
End Class
