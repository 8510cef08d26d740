Imports CommonLibrary
Imports DBConnector
Imports LANTAVIAGrid

''' <summary>
''' Adds subtotal, sub-subtotal and grand-total rows to a DataView's table. The table must have the
''' Sort, IsSubTotal and IsGrandTotal columns, plus IsSubSubTotal and SubSubTotalSort when a
''' sub-group column is set. ColourCode is optional.
''' </summary>
Public Class clsAddSubtotalsToDataView

    Dim _lstAllSubTotalRowHashTable As List(Of DataRow) '-- stores the sub total rows.
    Dim _lstSubDivisionRows As List(Of DataRow) '-- stores the sub total rows.
    Dim _typConnection As LANTAVIA.Interfaces.IConnectionVars

    Dim sSpecialSortColumn As String
    Public Property SpecialSortColumn() As String
        Get
            Return sSpecialSortColumn
        End Get
        Set(ByVal value As String)
            sSpecialSortColumn = value
        End Set
    End Property

    ''' <summary>
    ''' The sub-group column and the special sort column may be empty strings. Either one then drops
    ''' its sort key and its extra rows.
    ''' </summary>
    Public Sub New(ByVal lstColumnsToAdd As List(Of String), ByVal enmSubTotalLocation As LANTAVIA.Enums.eSubTotalLocation, ByVal sColumnToGroupBy As String, ByVal sSubColumnToGroupBy As String, ByVal sSpecialSortColumn As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection

            ColumnsToAdd = lstColumnsToAdd
            Me.enmSubTotalLocation = enmSubTotalLocation
            Me.sColumnToGroupBy = sColumnToGroupBy
            Me.sSpecialSortColumn = sSpecialSortColumn
            Me.sSubColumnToGroupBy = sSubColumnToGroupBy
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' initialises class from string constant 
    ''' </summary>
    ''' <param name="sLstOfColumnsCode">param var that stores variables</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sLstOfColumnsCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection
            ' All five settings come from one parameter record, keyed by sLstOfColumnsCode. The
            ' param value holds the columns to sum, the field code holds the location, and
            ' ExtraInfo, ExtraInfo2 and ExtraInfo3 hold the group, sub-group and special sort
            ' columns.
            Dim sColumnsToAdd As String = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", LANTAVIA.Enums.ReturnTypes.Code, sLstOfColumnsCode, LANTAVIA.Enums.ReturnTypes.NumField1, False, False)
            ColumnsToAdd = GenerateColumnListFromCommaSeparatedList(sColumnsToAdd)

            enmSubTotalLocation = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", LANTAVIA.Enums.ReturnTypes.Code, sLstOfColumnsCode, LANTAVIA.Enums.ReturnTypes.Code, False, False)
            sColumnToGroupBy = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", LANTAVIA.Enums.ReturnTypes.Code, sLstOfColumnsCode, LANTAVIA.Enums.ReturnTypes.ID, False, False)
            sSubColumnToGroupBy = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", LANTAVIA.Enums.ReturnTypes.Code, sLstOfColumnsCode, LANTAVIA.Enums.ReturnTypes.ID, False, False)
            sSpecialSortColumn = clsParamVar.GetValue(typConnection, "LIST_OF_COLUMNS_FOR_ADD_COLUMNS_TO_SUBTOTAL", LANTAVIA.Enums.ReturnTypes.Code, sLstOfColumnsCode, LANTAVIA.Enums.ReturnTypes.ID, False, False)
        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' "Amount, Vat" gives {"Amount", "Vat"}. An empty string gives one empty entry. Nothing goes
    ''' to the error handler and gives an empty list.
    ''' </summary>
    Private Function GenerateColumnListFromCommaSeparatedList(ByVal sList As String) As List(Of String)
        Dim lstColumns As New List(Of String)
        Try
            Dim sColumns As String() = sList.Split(",")
            For Each sColumn As String In sColumns
                lstColumns.Add(sColumn.Trim())
            Next
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstColumns
    End Function


    Dim lstColumnsToAdd As List(Of String)
    Public Property ColumnsToAdd() As List(Of String)
        Get
            Return lstColumnsToAdd
        End Get
        Set(ByVal value As List(Of String))
            lstColumnsToAdd = value
        End Set
    End Property

    Dim enmSubTotalLocation As LANTAVIA.Enums.eSubTotalLocation
    Public Property SubTotalLocation() As LANTAVIA.Enums.eSubTotalLocation
        Get
            Return enmSubTotalLocation
        End Get
        Set(ByVal value As LANTAVIA.Enums.eSubTotalLocation)
            enmSubTotalLocation = value
        End Set
    End Property

    Dim sColumnToGroupBy As String
    Public Property ColumnToGroupBy() As String
        Get
            Return sColumnToGroupBy
        End Get
        Set(ByVal value As String)
            sColumnToGroupBy = value
        End Set
    End Property

    Dim sSubColumnToGroupBy As String
    Public Property SubColumnToGroupBy() As String
        Get
            Return sSubColumnToGroupBy
        End Get
        Set(ByVal value As String)
            sSubColumnToGroupBy = value
        End Set
    End Property

    ''' <summary>
    ''' Call this once per table. The loop walks every row of the view, so a second call would
    ''' sum the subtotal rows added by the first.
    ''' </summary>
    Public Function AddSubTotalsToDataView(ByVal dtvView As DataView)
        Try
            ' An empty view gets no rows at all, not even a grand total.
            If dtvView.Count < 1 Then Exit Function
            'Setup the variables that will store the sub total information in
            Dim rowSubTotalValueForRow As DataRow = GenerateBlankRow(dtvView.Table.NewRow)
            Dim rowSubSubTotalValueForRow As DataRow = GenerateBlankRow(dtvView.Table.NewRow)
            Dim rowGrandTotal As DataRow = GenerateGrandTotalRow(dtvView.Table.NewRow)

            _lstAllSubTotalRowHashTable = New List(Of DataRow)
            _lstSubDivisionRows = New List(Of DataRow)

            'Sort dataview in correct sort
            dtvView.Sort = GetSort()

            ' These hold the previous row's values. They are seeded from row 0 so that the first
            ' row never closes a group.
            Dim sGroupedBy As Object = dtvView(0).Item(ColumnToGroupBy)
            Dim sSubGroupedBy As Object = Nothing
            If SubColumnToGroupBy <> "" Then sSubGroupedBy = dtvView(0).Item(SubColumnToGroupBy)
            Dim iSpecialSortVal As Integer = GetSpecialSortValue(0, dtvView)
            For icount As Integer = 0 To dtvView.Count - 1

                ''--------------- Store the sub total from the before hand ---------------
                'If the group by item is different got value in subtotals
                If icount <> 0 AndAlso Not dtvView(icount).Item(ColumnToGroupBy).Equals(sGroupedBy) Then
                    'If NOT different leave where AgedDebtors are - means that the grouped 
                    'by field is still the same but the subgrouped by field is different
                    StoreSubTotalRowInOverallResults(rowSubTotalValueForRow, sGroupedBy, _lstAllSubTotalRowHashTable, iSpecialSortVal)
                    rowSubTotalValueForRow = GenerateBlankRow(dtvView.Table.NewRow)
                End If
                If sSubColumnToGroupBy <> "" AndAlso icount <> 0 Then
                    'If NOT different leave where AgedDebtors are - means that the grouped 
                    'by field is still the same but the subgrouped by field is different
                    If (Not dtvView(icount).Item(ColumnToGroupBy).Equals(sGroupedBy) OrElse Not dtvView(icount).Item(SubColumnToGroupBy).Equals(sSubGroupedBy)) Then
                        If Not sSubGroupedBy.Equals(DBNull.Value) Then StoreSubSubTotalRowInOverallResults(rowSubSubTotalValueForRow, sGroupedBy, sSubGroupedBy, _lstSubDivisionRows, iSpecialSortVal)
                        rowSubSubTotalValueForRow = GenerateBlankRow(dtvView.Table.NewRow)
                    End If
                End If

                '--------------- add to the sub total row ---------------
                'At top Of loOKs At a row And adds values 
                rowSubTotalValueForRow = AddToSubTotalValuesForRow(dtvView, rowSubTotalValueForRow, icount)
                rowGrandTotal = AddToSubTotalValuesForRow(dtvView, rowGrandTotal, icount)
                ' The return value is not needed here, because the row is changed in place.
                If SubColumnToGroupBy <> "" Then AddToSubTotalValuesForRow(dtvView, rowSubSubTotalValueForRow, icount)

                '--------------- Store values ---------------
                'Needs to be done At end because things change during the loop [sort/group by] hence rows added individually in loop.
                'If is the last row then create another sub total row.
                'This proc stores the total after the primary values of the previous group
                HandleFinalRowInsertIfLastRow(icount, dtvView, rowSubTotalValueForRow, rowSubSubTotalValueForRow)

                'For the next loop 
                'The values stored in these variables must be the values of the previous row when looped through.
                sGroupedBy = dtvView(icount).Item(ColumnToGroupBy)
                If SubColumnToGroupBy <> "" Then sSubGroupedBy = dtvView(icount).Item(SubColumnToGroupBy)
                ' This is read after the store above, so a subtotal stored on the next pass
                ' carries its own group's special sort value.
                iSpecialSortVal = GetSpecialSortValue(icount, dtvView)
            Next

            'Needs to be done at the end because the group by loses its 
            'position in the dataview
            PutFinalResultsIntoDataView(dtvView, _lstAllSubTotalRowHashTable)
            PutFinalResultsIntoDataView(dtvView, _lstSubDivisionRows)

            StoreGrandTotalInFinalResults(rowGrandTotal, dtvView)

        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Sub HandleFinalRowInsertIfLastRow(ByVal iRow As Integer, ByVal dtvView As DataView, ByVal rowSubTotalValueForRow As DataRow, ByVal rowSubSubTotalValueForRow As DataRow)
        Try
            'Then set up the variables for the next row - only ever 1 sub total row per group by item
            'This procedure does not change the ordering of the dataview
            'Only needed when using sub totals.  Can only change ordering of data view
            'when   iRow <=  dtvView.Table.Rows.Count - 1 then messes up totals - Adds a bit at end.
            Dim iSpecialSortVal As Integer = GetSpecialSortValue(iRow, dtvView)
            ' This is true only for the last row, so each group is stored exactly once.
            If iRow = dtvView.Count - 1 Then
                StoreSubTotalRowInOverallResults(rowSubTotalValueForRow, dtvView(iRow).Item(ColumnToGroupBy), _lstAllSubTotalRowHashTable, iSpecialSortVal)

                'If the subtotal for this item has Changed FROM GETTING A TOTAL WITH NO Sort Value ALSO TOTAL with a subtotal from a previous item - i.e. this row needs to be added to the _lstSubDivisionRows
                ' AND this is the last row of the dataview/report - each row of the unique value (of its field) that no longer has the same subtotal (each unique value of the field in between these values compared to the values of the field in the preceding group) - needs a total added after the group - if no sub totals which of the sub group - if subtotals that of the previous subgroup) so that the group has a total.

                'Or in circumstance where groups are displayed with no Sort Value example be FROM having previously got a total amount with a subtotal from a previous item - i.e. this row needs to be added to the _lstSubDivisionRows
                ' AND this is the last row of the dataview/report - each row of the unique value (of its field) that no longer has the same subtotal (each unique value of the field in between these values compared to the values of the field in the preceding group) - needs a total added after the group - if no sub totals which of the sub group - if subtotals that of the previous subgroup) so that the group has a total.
                If SubColumnToGroupBy <> "" AndAlso Not dtvView(iRow).Item(SubColumnToGroupBy).Equals(DBNull.Value) Then
                    StoreSubSubTotalRowInOverallResults(rowSubSubTotalValueForRow, dtvView(iRow).Item(ColumnToGroupBy), dtvView(iRow).Item(SubColumnToGroupBy), _lstSubDivisionRows, iSpecialSortVal)
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when no special sort column is set. The value is converted to Integer, and a
    ''' failed conversion goes to the error handler and returns 0.
    ''' </summary>
    Public Function GetSpecialSortValue(iCounter As Integer, ByVal dtvView As DataView) As Integer
        Dim iSpecialSortVal As Integer = 0
        Try
            If SpecialSortColumn <> "" Then
                iSpecialSortVal = dtvView(iCounter).Item(sSpecialSortColumn)
            End If
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iSpecialSortVal
    End Function

    ''' <summary>
    ''' Example with group "Client", sub-group "Branch" and no special column: "IsGrandTotal asc,
    ''' Client asc , Sort  asc,Branch asc , SubSubTotalSort asc".
    ''' </summary>
    Public Function GetSort() As String
        Dim sReturn As String = ""
        Try
            'place Grand Total Row First In The Listing.
            sReturn = "IsGrandTotal asc, "

            'If sort column passed then add to sort - mainly used for special orders. 
            If SpecialSortColumn <> "" Then sReturn &= SpecialSortColumn & " desc , "

            ' Sort comes straight after the group column. A subtotal row shares the group value,
            ' so its Sort value places it before or after the group's detail rows.
            sReturn &= ColumnToGroupBy & " asc , Sort  asc"
            If SubColumnToGroupBy <> "" Then
                sReturn &= "," & SubColumnToGroupBy & " asc , SubSubTotalSort asc"
            End If

        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    Private Function AddToSubTotalValuesForRow(ByVal dtvView As DataView, ByVal rowSubTotalValueForRow As DataRow, ByVal iRow As Integer) As DataRow
        Try
            For Each sColumn As String In ColumnsToAdd
                ' Val turns the running value into a Double before the detail value is added. For
                ' example, 10 plus 5.5 gives 15.5.
                If Not IsDBNull(dtvView(iRow)(sColumn)) Then rowSubTotalValueForRow(sColumn) = Val(rowSubTotalValueForRow(sColumn)) + dtvView(iRow)(sColumn)
            Next
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rowSubTotalValueForRow
    End Function

    Private Function GenerateBlankRow(ByVal rowRow As DataRow) As DataRow
        Try
            For Each sColumn As String In lstColumnsToAdd
                ' Starting the summed columns at 0 keeps the first addition from starting on
                ' DBNull.
                rowRow(sColumn) = 0
            Next
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rowRow
    End Function

    Private Function StoreSubTotalRowInOverallResults(ByVal rowSubTotalValueForRow As DataRow, ByVal sDivisorValue As Object, ByVal lstList As List(Of DataRow), ByVal iSpecialSortValue As Integer)
        Try
            'Add into datarow the values for divisor.
            rowSubTotalValueForRow(sColumnToGroupBy) = sDivisorValue
            rowSubTotalValueForRow("Sort") = enmSubTotalLocation
            rowSubTotalValueForRow("IsSubTotal") = 1
            ' These columns are only written when a sub-group is used, since the table may not
            ' have them otherwise.
            If SubColumnToGroupBy <> "" Then
                rowSubTotalValueForRow("IsSubSubTotal") = 0
                rowSubTotalValueForRow("SubSubTotalSort") = 0
            End If
            rowSubTotalValueForRow("IsGrandTotal") = 0
            'Colour
            If rowSubTotalValueForRow.Table.Columns.Contains("ColourCode") Then
                rowSubTotalValueForRow("ColourCode") = LANTAVIA.Enums.enumRowName.SubTotal
            End If

            'special - for soae prev first subtotal
            If SpecialSortColumn <> "" Then rowSubTotalValueForRow(SpecialSortColumn) = iSpecialSortValue

            lstList.Add(rowSubTotalValueForRow)
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function StoreSubSubTotalRowInOverallResults(ByVal rowSubTotalValueForRow As DataRow, ByVal sDivisorValue As Object, ByVal sSubDivisorValue As Object, ByVal lstList As List(Of DataRow), ByVal iSpecialSortValue As Integer)
        Try
            'Add into datarow the values for divisor.
            rowSubTotalValueForRow(sColumnToGroupBy) = sDivisorValue
            rowSubTotalValueForRow(sSubColumnToGroupBy) = sSubDivisorValue
            ' Sort is 0 and the location goes into SubSubTotalSort. This places the row within its
            ' sub-group, not at group level.
            rowSubTotalValueForRow("Sort") = 0
            rowSubTotalValueForRow("SubSubTotalSort") = enmSubTotalLocation
            rowSubTotalValueForRow("IsSubTotal") = 0
            rowSubTotalValueForRow("IsSubSubTotal") = 1
            rowSubTotalValueForRow("IsGrandTotal") = 0
            'Colour
            If rowSubTotalValueForRow.Table.Columns.Contains("ColourCode") Then
                rowSubTotalValueForRow("ColourCode") = LANTAVIA.Enums.enumRowName.SubSubTotal
            End If

            'special - for soae prev first subtotal
            If SpecialSortColumn <> "" Then rowSubTotalValueForRow(SpecialSortColumn) = iSpecialSortValue

            lstList.Add(rowSubTotalValueForRow)
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function PutFinalResultsIntoDataView(ByVal dtvView As DataView, ByVal lstList As List(Of DataRow))
        Try
            For iCounter As Integer = 0 To lstList.Count - 1
                Dim rowSubTotal As DataRow = lstList(iCounter)
                ' Inserting at 0 upward keeps the list's order at the start of the table. The
                ' view's Sort still decides where the rows are shown.
                dtvView.Table.Rows.InsertAt(rowSubTotal, iCounter)
            Next
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function GenerateGrandTotalRow(ByVal rowResult As DataRow) As DataRow
        Try
            rowResult = GenerateBlankRow(rowResult)
            ' Only IsGrandTotal is set. The grouping columns stay unset on this row.
            rowResult("IsGrandTotal") = 1
            If rowResult.Table.Columns.Contains("ColourCode") Then
                rowResult("ColourCode") = LANTAVIA.Enums.enumRowName.GrandTotal
            End If
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rowResult
    End Function

    Private Function StoreGrandTotalInFinalResults(ByVal rowGrandTotal As DataRow, ByVal dtvView As DataView)
        Try
            dtvView.Table.Rows.InsertAt(rowGrandTotal, 0)
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Takes a colour variable and if = '' assigns it the colour.
    ''' '' Then shades the grid rows.
    ''' </summary>
    ''' <param name="dgListing">listing</param>
    ''' <param name="sColourParamCode">if + param var to be used.</param>
    ''' <param name="eRowName">Row name</param>
    ''' <param name="typConnection">connection</param>
    ''' <remarks></remarks>
    Public Shared Sub ColourSubTotalRows(ByVal dgListing As XtraDBGrid, ByVal sColourParamCode As String, ByVal eRowName As LANTAVIA.Enums.enumRowName, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim sColour As String = clsParamVar.GetValue(typConnection, "LANTAVIA_SYSTEM_COLOUR", LANTAVIA.Enums.ReturnTypes.Code, sColourParamCode, LANTAVIA.Enums.ReturnTypes.TextField1, False, False)

            dgListing.ColourRows = True
            dgListing.ColourField = "ColourCode"

            ' Gray is used when the parameter has no ExtraInfo colour.
            If sColour = "" Then sColour = "Gray"
            dgListing.SetColourValues(CStr(CInt(eRowName)), sColour)

        Catch ex As Exception
            typConnection.chlHandler().Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
