
''' <summary>
''' The [PriceLevel] table: the selling price levels (list price at DiscountLevel 0, then the
''' discount levels) that frmPriceLevel edits and frmProductPriceLevels prices products at.
''' </summary>
Public Class clsPriceLevel

    ''' <summary>
    ''' Columns of the grid and of the entity; IsDefault is 1 for the rows that are not editable.
    ''' </summary>
    Private Shared Function GetSQL_PriceLevel(Optional ByVal sWhere As String = "") As String
        ' IsDefault mirrors Editable: Editable 0 gives 1, Editable 1 gives 0, and a NULL Editable
        ' also gives 0, because NULL = 0 is not true in the CASE.
        Dim sSQL As String = " SELECT [ID], [Code], [Description], [DiscountLevel], [DefaultDiscount], [MarkUpPercent], [Active], [Editable], " &
                             " CASE WHEN [Editable] = 0 THEN 1 ELSE 0 END AS [IsDefault], [LastUpdated], [UserID] " &
                             " FROM [PriceLevel] "
        ' sWhere is inserted raw between FROM and ORDER BY, so it must be a bare WHERE clause such
        ' as " WHERE [ID] = 3", with no ORDER BY of its own.
        If sWhere <> "" Then sSQL &= sWhere & " "
        ' Levels that share a DiscountLevel are ordered by ID, so the list price at level 0 comes
        ' first.
        sSQL &= " ORDER BY [DiscountLevel], [ID] "
        Return sSQL
    End Function

    ''' <summary>An empty value reads as Yes, as the price level and pricing method grids show it.</summary>
    Friend Shared Function YesNoOf(ByVal oValue As Object) As YesNoType
        ' Nothing, DBNull and an empty string all count as Yes, which is how a new grid row with
        ' untouched checkboxes reads.
        If oValue Is Nothing OrElse IsDBNull(oValue) OrElse oValue.ToString = "" Then Return YesNoType.Yes
        ' A bit column arrives as Boolean, and it is tested here because Val("True") would give 0
        ' and wrongly read as No.
        If TypeOf oValue Is Boolean Then Return If(CBool(oValue), YesNoType.Yes, YesNoType.No)
        ' Val takes the leading number: "1" or "2" give Yes, and "0" or "abc" give No.
        Return If(Val(oValue.ToString) <> 0, YesNoType.Yes, YesNoType.No)
    End Function

    ''' <summary>
    ''' Builds an entity from a database row or a grid row. IsDefault, LastUpdated and UserID are
    ''' not copied. Every number goes through Val on its text, so a blank or null becomes 0 instead
    ''' of throwing.
    ''' </summary>
    Public Shared Function Populate_PriceLevel(ByVal drRow As DataRow) As cls_PriceLevel
        Dim typReturn As New cls_PriceLevel
        With drRow
            ' A new grid row with no ID gives 0 here, which SavePriceLevels treats as a row to
            ' insert.
            typReturn.ID = CLng(Val(.Item("ID").ToString))
            typReturn.Code = .Item("Code").ToString
            typReturn.Description = .Item("Description").ToString
            typReturn.DiscountLevel = CLng(Val(.Item("DiscountLevel").ToString))
            typReturn.DefaultDiscount = Val(.Item("DefaultDiscount").ToString)
            ' Val returns a Double, so the markup is converted to Decimal from that Double.
            typReturn.MarkUpPercent = CDec(Val(.Item("MarkUpPercent").ToString))
            typReturn.Active = YesNoOf(.Item("Active"))
            typReturn.Editable = YesNoOf(.Item("Editable"))
        End With
        Return typReturn
    End Function

    ''' <summary>
    ''' All price levels in level order, as the view frmPriceLevel's grid edits (table "Table").
    ''' </summary>
    Public Shared Function GetPriceLevel(ByVal typConnection As IConnectionVars) As DataView
        ' Nothing is returned only when the query reports an error or throws.
        GetPriceLevel = Nothing
        Try
            Dim dtsPriceLevel As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_PriceLevel())
            ' Only ErrorEncountered aborts. A table with no rows still yields a view, so the grid
            ' can start adding levels.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPriceLevel) = TrueFalseErrorType.ErrorEncountered Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
            ' The view is bound to the data set's table, so edits made through the grid change
            ' these rows, which GetPriceLevels(DataView) then reads back.
            GetPriceLevel = dtsPriceLevel.Tables(0).DefaultView
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The first price level that sWhere ("WHERE ...") selects; an empty entity when none does.
    ''' </summary>
    Public Shared Function GetPriceLevel(ByVal sWhere As String, ByVal typConnection As IConnectionVars) As cls_PriceLevel
        Dim typReturn As New cls_PriceLevel
        Try
            Dim dtsPriceLevel As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_PriceLevel(sWhere))
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPriceLevel)
                ' Only the first row is read; any further matches from sWhere are ignored.
                Case TrueFalseErrorType.None
                    typReturn = Populate_PriceLevel(dtsPriceLevel.Tables(0).Rows(0))
                Case TrueFalseErrorType.ErrorEncountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' When nothing matches, the caller gets a blank entity whose ID is 0.
        Return typReturn
    End Function

    ''' <summary>
    ''' The active price levels in level order.
    ''' </summary>
    Public Shared Function GetPriceLevels(ByVal typConnection As IConnectionVars) As cls_PriceLevel()
        Dim lstReturn As New List(Of cls_PriceLevel)
        Try
            ' The filter compares [Active] with the number of YesNoType.Yes, so a row whose Active
            ' is NULL is not selected here, although YesNoOf would read it as Yes.
            Dim dtsPriceLevel As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_PriceLevel(" WHERE [Active] = " & CInt(YesNoType.Yes)))
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPriceLevel)
                Case TrueFalseErrorType.None
                    For Each drRow As DataRow In dtsPriceLevel.Tables(0).Rows
                        lstReturn.Add(Populate_PriceLevel(drRow))
                    Next
                Case TrueFalseErrorType.ErrorEncountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstReturn.ToArray
    End Function

    ''' <summary>
    ''' The rows of frmPriceLevel's grid that have a code, as entities (Active and Editable left
    ''' empty read as Yes, as the grid shows them).
    ''' </summary>
    Public Shared Function GetPriceLevels(ByVal dtvPriceLevel As DataView, ByVal typConnection As IConnectionVars) As cls_PriceLevel()
        Dim lstReturn As New List(Of cls_PriceLevel)
        Try
            For Each drvRow As DataRowView In dtvPriceLevel
                ' Rows whose code is blank or only spaces, such as the grid's empty new row, are
                ' skipped.
                If drvRow("Code").ToString.Trim <> "" Then
                    lstReturn.Add(Populate_PriceLevel(drvRow.Row))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstReturn.ToArray
    End Function

    ''' <summary>
    ''' Updates the levels that have an ID and inserts the others, in one transaction.
    ''' </summary>
    Public Shared Function SavePriceLevels(ByVal typPriceLevel() As cls_PriceLevel, ByVal typConnection As IConnectionVars) As Boolean
        ' Any early exit, including a failed BeginTransaction, returns False without reporting an
        ' error.
        SavePriceLevels = False
        Try
            With typConnection.dbcConnector
                If Not .BeginTransaction() Then Exit Function
                Dim bOK As Boolean = True
                For Each typRow As cls_PriceLevel In typPriceLevel
                    Dim htParameters As New Hashtable
                    htParameters.Add("Code", typRow.Code)
                    htParameters.Add("Description", typRow.Description)
                    htParameters.Add("DiscountLevel", typRow.DiscountLevel)
                    htParameters.Add("DefaultDiscount", typRow.DefaultDiscount)
                    htParameters.Add("MarkUpPercent", typRow.MarkUpPercent)
                    htParameters.Add("Active", CInt(typRow.Active))
                    htParameters.Add("Editable", CInt(typRow.Editable))
                    ' LastUpdated uses the local clock at the time each row is saved, and UserID
                    ' comes from the session, not from the entity.
                    htParameters.Add("LastUpdated", Now)
                    htParameters.Add("UserID", typConnection.chlHandler.UserID)
                    ' An ID of 0 or less inserts a new row. For example, a grid row added without
                    ' an ID reads as 0 and is inserted.
                    If typRow.ID > 0 Then
                        htParameters.Add("ID", typRow.ID)
                        bOK = .ExecTransaction("UPDATE [PriceLevel] SET [Code] = @Code, [Description] = @Description, [DiscountLevel] = @DiscountLevel, [DefaultDiscount] = @DefaultDiscount, " &
                                               "[MarkUpPercent] = @MarkUpPercent, [Active] = @Active, [Editable] = @Editable, [LastUpdated] = @LastUpdated, [UserID] = @UserID WHERE [ID] = @ID", htParameters)
                    Else
                        bOK = .ExecTransaction("INSERT INTO [PriceLevel] ([Code], [Description], [DiscountLevel], [DefaultDiscount], [MarkUpPercent], [Active], [Editable], [LastUpdated], [UserID]) " &
                                               "VALUES (@Code, @Description, @DiscountLevel, @DefaultDiscount, @MarkUpPercent, @Active, @Editable, @LastUpdated, @UserID)", htParameters)
                    End If
                    ' The first failed statement stops the loop, so later rows are not attempted
                    ' and the rollback below discards the earlier ones.
                    If Not bOK Then Exit For
                Next
                ' The commit runs only if every statement succeeded. A failed commit also leads to
                ' the rollback.
                If bOK Then bOK = .CommitTransaction()
                If Not bOK Then
                    .RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
                ' An empty array runs no statements and commits an empty transaction, so it
                ' returns True when the commit succeeds.
                SavePriceLevels = bOK
            End With
        Catch ex As Exception
            ' An exception raised partway through also rolls back the open transaction before it
            ' is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
