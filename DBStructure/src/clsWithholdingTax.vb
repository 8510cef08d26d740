' Manages withholding-tax lines attached to a referenced record. Shared functions build SQL text
' to select, total, delete and insert FMS_WithholdingTax rows, map result rows into
' cls_FMS_WithholdingTax objects, and move lines between the database, a DataView and a grid.
' Saving replaces a reference's lines wholesale: one batch deletes every row for the RefID/RefType
' pair and then inserts one row per list item. On the instance side, SetTableStyle_WithholdingTax
' must run first, because it stores the grid, view, connection and change callback in the
' module-level fields and wires the grid events that every private handler reads. Editing the tax
' code looks up a WTAX parameter and fills rate and description, editing either amount recomputes
' the other from the rate, and a blank line is kept at the bottom for new entries.
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports LANTAVIAGrid
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsWithholdingTax

#Region "Module Level Variable(s)"
    ' ** Grid Variables
    Dim _grdXtraGrid As LANTAVIAGrid.XtraDBGrid
    ''' <summary>
    ''' The grid's main view, used for editor state, focused column and the Editable/ReadOnly
    ''' options checked by the event handlers.
    ''' </summary>
    Dim _gdvXtraGrid As LANTAVIAGrid.XtraDBGridView
    ''' <summary>
    ''' Re-entrancy flag: set while a cell change or browse key is being processed so that events
    ''' raised by the handlers' own cell writes return at once.
    ''' </summary>
    Dim _bIsLoading As Boolean
    ''' <summary>
    ''' Caller's callback, invoked after an amount edit has been recalculated so the owner can react
    ''' to the new values.
    ''' </summary>
    Dim _ValueChangedHandler As EventHandler
    ' **
    Dim _typConnection As IConnectionVars
#End Region


#Region "Populate LANTAVIA.Entities Class Subroutine(s)"
    ''' <summary>
    ''' Populate the cls_FMS_WithholdingTax Class based on a dataset passed in, and a row number within the dataset.
    ''' </summary>
    ''' <param name="dtsDataset">The dataset containing the fields (expected to be derived from the table with relevant fields, or at least aliased relevantly)</param>
    ''' <param name="typConnection">LANTAVIA.Interfaces.ConnectionVars</param>
    ''' <param name="lRow">The Row number within the dataset to map to the class</param>
    ''' <remarks></remarks>
    Shared Function Populate_FMS_WithholdingTax(ByVal dtsDataset As DataSet, _
                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                       Optional ByVal lRow As Long = 0) As cls_FMS_WithholdingTax

        ' A new object is returned even when the dataset is empty or mapping fails, so callers
        ' always get an instance; its fields stay at their defaults in those cases.
        Dim typFMS_WithholdingTax As New cls_FMS_WithholdingTax
        Try
            With typConnection
                ' DatasetIsEmpty gives a three-way result; only False_ (rows present) maps fields,
                ' and the True_ (empty) case has no branch, leaving the object blank.
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error_
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False_
                        ' lRow must lie within the first table's row count; an out-of-range index
                        ' throws, is reported by the Catch below, and the blank object is still
                        ' returned.
                        Dim DTRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                        With typFMS_WithholdingTax
                            .ID = DTRow("ID")
                            .RefType = DTRow("RefType")
                            .RefID = DTRow("RefID")
                            .TaxID = DTRow("TaxID")
                            .TaxRate = DTRow("TaxRate")
                            .WTAmount = DTRow("WTAmount")
                            .PaymentAmount = DTRow("PaymentAmount")
                            .InvoiceID = DTRow("InvoiceID")
                            ' TaxCode and TaxDesc exist only as aliases from the Param join in
                            ' GetSQL_FMS_WithholdingTax, so a dataset built without that join
                            ' throws on these two lines.
                            ._TaxCode = DTRow("TaxCode")
                            ._TaxDesc = DTRow("TaxDesc")
                        End With

                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_WithholdingTax
    End Function

#End Region


#Region "SQL Command Generation Functions"
    ''' <summary>
    ''' Builds a DELETE for every withholding-tax row of one reference, matched on both RefID and
    ''' RefType so the same numeric ID under another reference type is untouched. Example: lRefID 42
    ''' with an enum value of 3 gives "DELETE FROM FMS_WithholdingTax WHERE RefID = 42 AND RefType =
    ''' 3" followed by a newline.
    ''' </summary>
    Shared Function GetSQL_Delete_FMS_WithholdingTax(ByVal lRefID As Long, _
                                               ByVal eType As eWTReferenceType, _
                                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                               Optional ByVal sSQL_RefID As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = "DELETE FROM FMS_WithholdingTax WHERE RefID = "
            ' An empty sSQL_RefID selects the numeric lRefID; any other text is placed unquoted
            ' into the statement in its place, so it must be valid SQL.
            If sSQL_RefID = "" Then
                ' The enum is written as its numeric value, matching the integer RefType written
                ' by the insert.
                sSQL &= CStr(lRefID) & " AND RefType = " & CStr(Val(eType)) & vbNewLine
            Else
                sSQL &= sSQL_RefID & " AND RefType = " & CStr(Val(eType)) & vbNewLine
            End If
        Catch ex As Exception
            ' On failure the returned text becomes a LogCriticalError call naming this method, so
            ' a caller that executes it runs that procedure rather than a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' SQL Command to Insert into table [FMS_WithholdingTax]
    ''' </summary>
    ''' <param name="typFMS_WithholdingTax"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>String - SQL Command</returns>
    ''' <remarks></remarks>
    Shared Function GetSQL_Insert_FMS_WithholdingTax(ByVal typFMS_WithholdingTax As cls_FMS_WithholdingTax, _
                                              ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                              Optional ByVal sSQL_RefID As String = "") As String
        ' The column list below and the VALUES list built after it must stay in the same order; ID
        ' is not written by this statement.
        Dim sSQL As String = ""
        Try
            With typFMS_WithholdingTax
                sSQL = " INSERT INTO [FMS_WithholdingTax] " & _
                       " ( " & _
                       "  [RefType] " & _
                       ", [RefID] " & _
                       ", [TaxID] " & _
                       ", [TaxRate] " & _
                       ", [WTAmount] " & _
                       ", [PaymentAmount] " & _
                       ", [InvoiceID] " & _
                       " ) " & _
                       " VALUES " & _
                       " ( "
                ' RefType is converted with CInt, so it is stored as the enum's integer value.
                sSQL &= "  " & CStr(CInt(.RefType))
                ' Same rule as the delete: sSQL_RefID, when given, is written unquoted instead of
                ' the object's RefID, so saving with one expression keeps delete and inserts on
                ' the same reference.
                If sSQL_RefID = "" Then
                    sSQL &= ", " & .RefID
                Else
                    sSQL &= ", " & sSQL_RefID
                End If
                ' The remaining values are concatenated with their default string conversion and
                ' no quoting.
                sSQL &= ", " & .TaxID
                sSQL &= ", " & .TaxRate
                sSQL &= ", " & .WTAmount
                sSQL &= ", " & .PaymentAmount
                sSQL &= ", " & .InvoiceID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' As in the delete builder, a failure yields a LogCriticalError call instead of
            ' partial INSERT text.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Assembles one batch: the delete for the reference always comes first, then one insert per
    ''' list item, each followed by blank lines. Because the delete runs first, the inserts replace
    ''' rather than add to the stored lines; with bIsWithholdingTax False only the delete is
    ''' produced, which clears the reference's lines. Example: a list of two items yields DELETE,
    ''' INSERT, INSERT.
    ''' </summary>
    Shared Function GetSQL_SaveWithholdingTax(ByVal bIsWithholdingTax As Boolean, _
                                              ByVal lRefID As Long, _
                                              ByVal eType As eWTReferenceType, _
                                              ByVal typWithholdingTax As List(Of cls_FMS_WithholdingTax), _
                                              ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                              Optional ByVal sSQL_RefID As String = "") As String

        Dim sSQL As String = ""
        Try
            Dim sSQLCommand As String = ""
            sSQLCommand = GetSQL_Delete_FMS_WithholdingTax(lRefID, eType, typConnection, sSQL_RefID) & vbNewLine & vbNewLine

            If bIsWithholdingTax Then
                ' Each list item's RefID is reassigned before its insert is built, so this call
                ' modifies the objects the caller passed in.
                For Each WHT As LANTAVIA.Entities.cls_FMS_WithholdingTax In typWithholdingTax
                    WHT.RefID = lRefID & vbNewLine
                    ' The same sSQL_RefID reaches every insert, so all new rows use the reference
                    ' the delete targeted.
                    sSQLCommand &= GetSQL_Insert_FMS_WithholdingTax(WHT, typConnection, sSQL_RefID) & vbNewLine & vbNewLine
                Next
            End If
            ' The batch is copied out only after every part is built, so if anything throws the
            ' function returns an empty string.
            sSQL = sSQLCommand
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' SQL Command to Retrieve a FMS_WithholdingTax from the Table
    ''' </summary>
    ''' <param name="sCondition">The condition to be applied to the retrieval query to refine searching for the required FMS_WithholdingTax</param>
    ''' <param name="typConnection"></param>
    ''' <returns>String - SQL Command</returns>
    ''' <remarks></remarks>
    Shared Function GetSQL_FMS_WithholdingTax(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                              Optional ByVal sCondition As String = "") As String
        ' The INNER JOIN to Param supplies TaxCode and TaxDesc, so a withholding row whose TaxID
        ' has no matching Param row is not returned. sCondition is appended as-is and must be a
        ' complete clause such as " WHERE ..." using the WT alias.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  WT.[ID] "
            sSQL &= ", WT.[RefType] "
            sSQL &= ", WT.[RefID] "
            sSQL &= ", WT.[TaxID] "
            sSQL &= ", Tax.Code AS [TaxCode] "
            sSQL &= ", Tax.Description AS [TaxDesc] "
            sSQL &= ", WT.[TaxRate] "
            sSQL &= ", WT.[WTAmount] "
            sSQL &= ", WT.[PaymentAmount] "
            sSQL &= ", WT.[InvoiceID] "
            sSQL &= " FROM [FMS_WithholdingTax] AS WT "
            sSQL &= " INNER JOIN Param AS Tax ON WT.TaxID = Tax.ID "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' SQL Command to Retrieve the totals of FMS_WithholdingTax from the Table
    ''' </summary>
    ''' <param name="sCondition">The condition to be applied to the retrieval query to refine searching for the required FMS_WithholdingTax</param>
    ''' <param name="typConnection"></param>
    ''' <returns>String - SQL Command</returns>
    ''' <remarks></remarks>
    Shared Function GetSQL_Total_WithholdingTax(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                Optional ByVal sCondition As String = "") As String
        ' With no GROUP BY the query always returns one row; both sums are NULL when no rows
        ' match, which GetTotalWithholdingTax tests for.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  Sum(WT.[WTAmount]) AS WTAmount "
            sSQL &= ", Sum(WT.[PaymentAmount]) AS PaymentAmount "
            sSQL &= " FROM [FMS_WithholdingTax] AS WT "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

    ''' <summary>
    ''' Returns True only when ExecTransaction reports success for the whole batch; a False from it,
    ''' or an exception reported through Err_Handler, yields False. Since the batch starts with the
    ''' delete, passing bIsWithholdingTax False or an empty list removes every stored line for the
    ''' reference.
    ''' </summary>
    Shared Function SaveWithholdingTax(ByVal bIsWithholdingTax As Boolean, _
                                        ByVal lRefID As Long, _
                                        ByVal eType As eWTReferenceType, _
                                        ByVal typWithholdingTax As List(Of cls_FMS_WithholdingTax), _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                        Optional ByVal sSQL_RefID As String = "") As Boolean

        Try
            Dim sSQL As String = ""
            sSQL &= GetSQL_SaveWithholdingTax(bIsWithholdingTax, lRefID, eType, typWithholdingTax, typConnection, sSQL_RefID)

            ' ** EXECUTES the sSQL Command **
            If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                Return False
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads all rows from Withholding Tax Grid and Populates list.
    ''' </summary>
    ''' <param name="grdGrid"></param>
    ''' <param name="eRefType"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>List</returns>
    ''' <remarks></remarks>
    Shared Function GetWithholdingTax(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, _
                                        ByVal eRefType As eWTReferenceType, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_FMS_WithholdingTax)
        ' The result is replaced only after the loop finishes, so a missing DataView or an
        ' exception returns an empty list rather than Nothing or a partial list.
        Dim lstList As New List(Of cls_FMS_WithholdingTax)
        Try
            ' DirectCast throws if the data source is some other type; the Catch then reports it
            ' and the empty list is returned.
            Dim dtvDataview As DataView = DirectCast(grdGrid.DataSource, DataView)
            If IsNothing(dtvDataview) Then
                Return lstList
            End If

            Dim lstWTax As New List(Of cls_FMS_WithholdingTax)
            For iRow As Integer = 0 To dtvDataview.Count - 1
                ' Rows without a positive TaxID are skipped, including the blank line kept at the
                ' bottom by AddNewLine_gdvWithholdingTaxInfo; Val of an empty or null cell's text
                ' gives 0.
                If Val(dtvDataview(iRow).Item("TaxID").ToString) <= 0.0 Then
                    Continue For
                End If
                ' ID and RefID are left at their defaults; RefType comes from the argument, and
                ' RefID is assigned later when the list is passed to GetSQL_SaveWithholdingTax.
                Dim Wtax As New cls_FMS_WithholdingTax
                Wtax.PaymentAmount = Val(dtvDataview(iRow).Item("PaymentAmount").ToString)
                Wtax.RefType = eRefType
                Wtax.TaxID = Val(dtvDataview(iRow).Item("TaxID").ToString)
                Wtax.TaxRate = Val(dtvDataview(iRow).Item("TaxRate").ToString)
                Wtax.WTAmount = Val(dtvDataview(iRow).Item("WTAmount").ToString)
                Wtax.InvoiceID = Val(dtvDataview(iRow).Item("InvoiceID").ToString)
                lstWTax.Add(Wtax)
            Next
            lstList = lstWTax
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstList
    End Function

    ''' <summary>
    ''' Get all records in WithholdingTax based on the reference ID
    ''' </summary>
    ''' <param name="lRefID"></param>
    ''' <param name="eRefType"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>list of WithholdingTax object</returns>
    ''' <remarks></remarks>
    Shared Function GetWithholdingTax(ByVal lRefID As Long, _
                                      ByVal eRefType As eWTReferenceType, _
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_FMS_WithholdingTax)
        ' Uses the same RefID/RefType filter as LoadWithholdingTaxToGrid and maps each result row
        ' by index through Populate_FMS_WithholdingTax. An empty result, a reported dataset error
        ' or an exception all return an empty list.
        Dim lstList As New List(Of cls_FMS_WithholdingTax)
        Try
            Dim lstData As New List(Of cls_FMS_WithholdingTax)
            Dim typWithholdingTax As cls_FMS_WithholdingTax
            Dim dtsData As DataSet

            Dim sSQL As String = ""
            Dim sCondition As String = " WHERE WT.RefID = " & CStr(lRefID) & " AND WT.RefType = " & Val(eRefType)
            sSQL = GetSQL_FMS_WithholdingTax(typConnection, sCondition)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)


            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False_
                    With dtsData
                        For intCounter As Integer = 0 To .Tables(0).Rows.Count - 1
                            ' Populate_FMS_WithholdingTax re-checks the dataset for emptiness on
                            ' each call before reading row intCounter.
                            typWithholdingTax = Populate_FMS_WithholdingTax(dtsData, typConnection, intCounter)
                            lstData.Add(typWithholdingTax)
                        Next
                    End With

            End Select
            lstList = lstData
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstList
    End Function


    ''' <summary>
    ''' Get the total of Withholding Tax amount for selected reference.
    ''' </summary>
    ''' <param name="lRefID"></param>
    ''' <param name="eType"></param>
    ''' <remarks></remarks>
    Shared Sub GetTotalWithholdingTax(ByVal lRefID As Long, _
                                        ByVal eType As eWTReferenceType, _
                                        ByRef decTotalWithholdingTax As Decimal, _
                                        ByRef decTotalPaymentAmount As Decimal, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' Results come back through the ByRef arguments and are assigned only when the sums are
        ' not NULL, so with no matching rows, a dataset error or an exception the caller's values
        ' stay as they were. Example: lines with WT amounts 25 and 10 and payments 1000 and 400
        ' set the totals to 35 and 1400.
        Try
            Dim sSQL As String = "", sCondition As String = ""
            sCondition = " WHERE WT.RefID = " & CStr(lRefID)
            sCondition &= " AND WT.RefType = " & CStr(CInt(eType))
            sSQL = GetSQL_Total_WithholdingTax(typConnection, sCondition)

            Dim dtsData As DataSet
            With typConnection.dbcConnector
                dtsData = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dtsData)
                    Case TrueFalseErrorType.Error_
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        Exit Sub
                    Case TrueFalseErrorType.False_
                        With dtsData.Tables(0)
                            ' Only WTAmount is tested; PaymentAmount is read in the same branch
                            ' because, when no rows match, both SUM results come back NULL
                            ' together.
                            If Not IsDBNull(.Rows(0)("WTAmount")) Then
                                decTotalWithholdingTax = CDec(.Rows(0)("WTAmount"))
                                decTotalPaymentAmount = CDec(.Rows(0)("PaymentAmount"))
                            End If
                        End With
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an empty, unsaved table for a grid with nothing loaded. It is named "Table" to match
    ''' the MappingName set by SetTableStyle_WithholdingTax, and its columns carry the names read by
    ''' GetWithholdingTax, AddRowToGrid and the grid handlers.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim dtsDataset As New DataSet
        Try
            If dtsDataset.Tables("Table") Is Nothing Then
                dtsDataset.Tables.Add("Table")
            End If

            With dtsDataset.Tables("Table").Columns
                .Add("ID", GetType(System.Int64))
                .Add("TaxCode", GetType(System.String))
                .Add("TaxDesc", GetType(System.String))
                .Add("TaxRate", GetType(System.Decimal))
                .Add("TaxID", GetType(System.Int64))
                .Add("WTAmount", GetType(System.Decimal))
                .Add("PaymentAmount", GetType(System.Decimal))
                .Add("InvoiceID", GetType(System.Int64))
            End With
            gcmlFunction.SetDefault(dtsDataset, "Table")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The view wraps the first table, which is the one added above.
        Return New DataView(dtsDataset.Tables(0))
    End Function

#Region "Grid Related Subroutines"


    ''' <summary>
    ''' Updates the Amount with the correct amount (or vice versa) - if amount is changed, then WTAmount would be updated and vice versa.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub WithholdingTaxPaymentAmount_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Recomputes WTAmount on the current row as payment × rate / 100; for example, payment 500
        ' at rate 10 gives 50. It runs after a payment edit and after any tax-code change, so the
        ' WT amount follows the current rate.
        Try
            Dim sPayAmount As String = String.Empty
            With _grdXtraGrid
                ' A negative index means there is no current row, so there is nothing to update.
                If .CurrentRowIndex < 0 Then
                    Exit Sub
                End If
                sPayAmount = .Item(.CurrentRowIndex, .ColIndex("PaymentAmount")).ToString()
            End With
            Dim intIndex As Integer = _grdXtraGrid.CurrentRowIndex
            Dim decWTAmount As Decimal = 0.0
            Dim decPaymentAmount As Decimal = gcmlFunction.GetValue(sPayAmount, -1)
            ' TaxRate is a percentage written by SetTaxDetailToGrid; an empty cell gives rate 0
            ' and therefore a WT amount of 0.
            Dim decTaxRate As Decimal = Val(_grdXtraGrid.Item(intIndex, _grdXtraGrid.ColIndex("TaxRate")).ToString)
            decWTAmount = decPaymentAmount * (decTaxRate * 0.01)

            _grdXtraGrid.Item(intIndex, _grdXtraGrid.ColIndex("WTAmount")) = decWTAmount
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the Amount with the correct amount (or vice versa) - if amount is changed, then PaymentAmount would be updated and vice versa.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub WithholdingTaxAmount_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Works in the other direction: payment = WT amount ÷ (rate / 100); for example, WT amount
        ' 50 at rate 10 gives payment 500.
        Try
            Dim sWTAMount As String = String.Empty
            With _grdXtraGrid
                If .CurrentRowIndex < 0 Then
                    Exit Sub
                End If
                sWTAMount = .Item(.CurrentRowIndex, .ColIndex("WTAmount")).ToString()
            End With
            Dim intIndex As Integer = _grdXtraGrid.CurrentRowIndex
            Dim decWTAmount As Decimal = gcmlFunction.GetValue(sWTAMount, -1)
            Dim decPaymentAmount As Decimal = 0.0
            Dim decTaxRate As Decimal = Val(_grdXtraGrid.Item(intIndex, _grdXtraGrid.ColIndex("TaxRate")).ToString)
            ' A zero rate would divide by zero, so the payment becomes 0; the WT amount cell is
            ' also reset to 0 below, so both amounts read 0 when no rate applies.
            If (decTaxRate * 0.01) = 0 Then
                decPaymentAmount = 0.0
            Else
                decPaymentAmount = decWTAmount / (decTaxRate * 0.01)
            End If
            If decTaxRate = 0 Then
                _grdXtraGrid.Item(intIndex, _grdXtraGrid.ColIndex("WTAmount")) = 0
            Else
                ' The parsed value is written back, so the cell holds the number GetValue produced
                ' rather than the raw typed text.
                _grdXtraGrid.Item(intIndex, _grdXtraGrid.ColIndex("WTAmount")) = decWTAmount
            End If


            _grdXtraGrid.Item(intIndex, _grdXtraGrid.ColIndex("PaymentAmount")) = decPaymentAmount
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the style was built and added. If the grid already has a table style,
    ''' it returns False at once without storing the grid, connection or callback and without
    ''' attaching handlers, so an instance used on such a grid has no grid bound for its handlers.
    ''' </summary>
    Public Function SetTableStyle_WithholdingTax(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal ValueChangedHandler As EventHandler, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bPass As New Boolean()
        SetTableStyle_WithholdingTax = False
        bPass = False
        Try
            With grdGrid
                'If already has a table style do not add again! Unless this function returns false.  
                If .TableStyles.Count() > 0 Then
                    Exit Function
                End If

                ' These fields are shared by every private handler of this instance and are set
                ' before the events below are attached, because the handlers read them as soon as
                ' they fire.
                _grdXtraGrid = grdGrid
                _gdvXtraGrid = DirectCast(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView)
                _ValueChangedHandler = ValueChangedHandler
                _typConnection = typConnection
                Dim grdStyle As New LANTAVIAGrid.clsXtraDBGridTableStyle(grdGrid)
                ' MappingName "Table" must equal the DataTable name in the bound view, which is
                ' the name GetInitialisedDataview gives its table.
                grdStyle.MappingName = "Table"

                ' ** No row headers on this grid
                grdStyle.RowHeadersVisible = False

                With grdStyle
                    Dim ID As New LANTAVIAGrid.DataGridTextColumn
                    Dim TaxCode As New LANTAVIAGrid.DataGridTextColumn
                    Dim TaxDesc As New LANTAVIAGrid.DataGridTextColumn
                    Dim TaxRate As New LANTAVIAGrid.DataGridTextColumn
                    Dim TaxID As New LANTAVIAGrid.DataGridTextColumn
                    Dim WTAmount As New LANTAVIAGrid.DataGridTextColumn
                    Dim PaymentAmont As New LANTAVIAGrid.DataGridTextColumn
                    Dim InvoiceID As New LANTAVIAGrid.DataGridTextColumn

                    ' ** Hidden.
                    With gcmlFunction
                        ' Width 0 and an empty caption keep key columns such as ID, TaxID and
                        ' InvoiceID in the style without showing them; ReadOnly stops edits
                        ' reaching them through the grid.
                        .SetGridCol(ID, "ID", "", 0, HorizontalAlignment.Left, "", 1)
                        DirectCast(ID, LANTAVIAGrid.DataGridTextBoxColumn).ReadOnly = True

                        ' TaxCode stays editable; a typed change triggers the exact-match lookup
                        ' in TaxCode_ValueChanged, and the browse key opens TaxCode_Keydown.
                        .SetGridCol(TaxCode, "TaxCode", "Tax Code", 100, HorizontalAlignment.Left, "", 1)
                        .SetGridCol(TaxDesc, "TaxDesc", "Tax Desc", 100, HorizontalAlignment.Left, "", 1)
                        DirectCast(TaxDesc, LANTAVIAGrid.DataGridTextBoxColumn).ReadOnly = True

                        ' TaxRate is read-only because it is filled only from the WTAX parameter
                        ' by SetTaxDetailToGrid and AddRowToGrid.
                        .SetGridCol(TaxRate, "TaxRate", "Tax Rate", 95, HorizontalAlignment.Right, "", 1)
                        DirectCast(TaxRate, LANTAVIAGrid.DataGridTextBoxColumn).Format = typConnection.chlHandler.Language.Formats("DecimalTwo")
                        DirectCast(TaxRate, LANTAVIAGrid.DataGridTextBoxColumn).ReadOnly = True

                        .SetGridCol(TaxID, "TaxID", "", 0, HorizontalAlignment.Left, "", 1)
                        DirectCast(TaxID, LANTAVIAGrid.DataGridTextBoxColumn).ReadOnly = True

                        ' WTAmount and PaymentAmount are the editable pair; changing either
                        ' recomputes the other from the row's rate.
                        .SetGridCol(WTAmount, "WTAmount", "WT Amount", 95, HorizontalAlignment.Right, "", 1)
                        DirectCast(WTAmount, LANTAVIAGrid.DataGridTextBoxColumn).Format = typConnection.chlHandler.Language.Formats("Currency")

                        .SetGridCol(PaymentAmont, "PaymentAmount", "Payment Amount", 95, HorizontalAlignment.Right, "", 1)
                        DirectCast(PaymentAmont, LANTAVIAGrid.DataGridTextBoxColumn).Format = typConnection.chlHandler.Language.Formats("Currency")

                        .SetGridCol(InvoiceID, "InvoiceID", "", 0, HorizontalAlignment.Left, "", 1)
                        DirectCast(InvoiceID, LANTAVIAGrid.DataGridTextBoxColumn).ReadOnly = True


                    End With
                    ' Handlers are attached only here; the early exit above keeps a second call
                    ' for the same grid from attaching them twice.
                    AddHandler _grdXtraGrid.ProcessGridKey, AddressOf gdvWithholdingTaxInfo_ProcessGridKey
                    AddHandler DirectCast(_grdXtraGrid.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).CellValueChanged, AddressOf gdvWithholdingTaxInfo_CellValueChanged
                    AddHandler DirectCast(_grdXtraGrid.MainView, DevExpress.XtraGrid.Views.Base.ColumnView).ShownEditor, AddressOf gdvWithholdingTaxInfo_ShownEditor

                    ' Column styles are added in display order, with the hidden key columns
                    ' interleaved.
                    .GridColumnStyles.Add(ID)
                    'Browsable Columns
                    .GridColumnStyles.Add(TaxCode)
                    .GridColumnStyles.Add(TaxDesc)
                    .GridColumnStyles.Add(TaxRate)
                    .GridColumnStyles.Add(TaxID)
                    .GridColumnStyles.Add(WTAmount)
                    .GridColumnStyles.Add(PaymentAmont)
                    .GridColumnStyles.Add(InvoiceID)

                End With

                grdGrid.TableStyles.Add(grdStyle)
                bPass = True
            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        SetTableStyle_WithholdingTax = bPass
    End Function

    ''' <summary>
    ''' Adds new line to the grid if required.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddNewLine_gdvWithholdingTaxInfo()
        ' Keeps a blank row at the end: one is appended only when the view is empty or the last
        ' row's TaxCode is filled, so repeated calls do not pile up blank rows. It does nothing
        ' until SetTableStyle_WithholdingTax has stored the grid.
        Try
            If IsNothing(_grdXtraGrid) Then
                Return
            End If

            Dim dtvDataview As DataView = DirectCast(_grdXtraGrid.DataSource, DataView)
            If IsNothing(dtvDataview) Then
                Return
            End If

            ' OrElse short-circuits, so the last-row index is not read when Count is 0.
            If dtvDataview.Count = 0 OrElse dtvDataview(dtvDataview.Count - 1).Item("TaxCode").ToString <> "" Then
                ' The row is added to the underlying table, so the view shows it;
                ' GetWithholdingTax later skips it because its TaxID is empty.
                Dim newRow As DataRow = dtvDataview.Table.NewRow
                dtvDataview.Table.Rows.Add(newRow)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub gdvWithholdingTaxInfo_ShownEditor(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' In a read-only view no editor is recoloured and no line is added.
            If _gdvXtraGrid.OptionsBehavior.ReadOnly = True Then
                Exit Sub
            End If
            Select Case _gdvXtraGrid.FocusedColumn.FieldName
                ' The TaxCode editor gets the browse-field colour from clsSystemColour to mark it
                ' as a lookup column; every other editor gets the normal window colour.
                Case "TaxCode"
                    _gdvXtraGrid.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case Else
                    _gdvXtraGrid.ActiveEditor.BackColor = SystemColors.Window
            End Select

            ' Opening any editor makes sure a blank row exists below for the next entry.
            AddNewLine_gdvWithholdingTaxInfo()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub gdvWithholdingTaxInfo_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs)
        Try
            ' Nested change events exit at once: the recalculations below write other cells of the
            ' same row, and if those writes raise this event again they must not restart the
            ' calculation. A grid with no data source is ignored.
            If _bIsLoading = True Or _grdXtraGrid.DataSource Is Nothing Then
                Exit Sub
            End If

            _bIsLoading = True
            ' ** Force combobox or picture edit etc to update the dataset + list values etc.
            ' ** refreshing the dataview will not update the combo or picture edit etc value changed events
            If _gdvXtraGrid.ActiveEditor IsNot Nothing Then
                _gdvXtraGrid.CloseEditor()
            End If


            Dim sGridColName As String = e.Column.FieldName
            Select Case sGridColName
                Case "TaxCode"
                    ' Tax-code changes do not call the owner's callback; amount changes do, after
                    ' the paired amount has been recomputed, so the owner sees both updated
                    ' values.
                    TaxCode_ValueChanged(sender, New EventArgs)
                Case "PaymentAmount"
                    WithholdingTaxPaymentAmount_Changed(sender, New EventArgs())
                    _ValueChangedHandler(sender, e)
                Case "WTAmount"
                    WithholdingTaxAmount_Changed(sender, New EventArgs())
                    _ValueChangedHandler(sender, e)
            End Select

            AddNewLine_gdvWithholdingTaxInfo()

            ' The flag is cleared both here and in the Catch, so a failure does not leave the grid
            ' ignoring later edits.
            _bIsLoading = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _bIsLoading = False
        End Try
    End Sub

    Private Sub gdvWithholdingTaxInfo_ProcessGridKey(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            ' Keys are ignored while a change is being processed or when the view cannot be
            ' edited.
            If _bIsLoading = True Or _gdvXtraGrid.OptionsBehavior.Editable = False Or _gdvXtraGrid.OptionsBehavior.ReadOnly = True Then
                Exit Sub
            End If

            ' Only the browse key is acted on; every other key falls through to the grid's normal
            ' handling.
            If gcmlFunction.IsBrowseKeyPressed(e) = True Then
                If _gdvXtraGrid.ActiveEditor IsNot Nothing Then
                    _gdvXtraGrid.CloseEditor()
                End If

                _bIsLoading = True

                ' Marking the key handled stops the grid's own processing of it, so only the
                ' lookup runs.
                e.Handled = True

                Dim sGridColName As String = _gdvXtraGrid.FocusedColumn.FieldName
                Select Case sGridColName
                    Case "TaxCode"
                        TaxCode_Keydown(sender, e)
                End Select

                ' The flag is cleared before AddNewLine_gdvWithholdingTaxInfo so later cell edits
                ' are processed again.
                _bIsLoading = False

                AddNewLine_gdvWithholdingTaxInfo()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _bIsLoading = False
        End Try
    End Sub


#End Region

#Region "Combobox Related Subroutines"


    ''' <summary>
    ''' If browse key is pressed display the relative item.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TaxCode_Keydown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Runs the WTAX lookup seeded with the current cell text using LookupCode(True); only when
        ' it returns an ID above zero are the code, details and WT amount updated, so a lookup
        ' with no result leaves the row unchanged.
        Try
            If _grdXtraGrid.ReadOnly Then
                Exit Sub
            End If
            Dim sTaxCode As String = String.Empty
            With _grdXtraGrid
                sTaxCode = .Item(.CurrentRowIndex, .ColIndex("TaxCode")).ToString
            End With
            Dim clsTaxCode As New AdvancedTextBox.AdvancedTextBox
            Dim lID As Int64 = 0

            ' The browse key is checked again here through clsCommonFunctions, which also receives
            ' the connection.
            If clsCommonFunctions.IsBrowseKeyPressed(e, _typConnection) = True Then
                With clsTaxCode
                    .CentralHandler = _typConnection.chlHandler
                    .MenuName = ""
                    .ParamName = "WTAX"
                    .Code = ""
                    .Text = sTaxCode
                    .LookupCode(True)
                    If .ID > 0 Then
                        With _grdXtraGrid
                            ' The code is written first and then overwritten by SetTaxDetailToGrid
                            ' with the parameter's own code for the same ID.
                            .Item(.CurrentRowIndex, .ColIndex("TaxCode")) = clsTaxCode.Code
                        End With
                        lID = .ID
                        SetTaxDetailToGrid(lID, _grdXtraGrid)
                        ' The WT amount is recomputed from the row's payment at the newly set
                        ' rate.
                        WithholdingTaxPaymentAmount_Changed(sender, e)
                    End If
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Clears the tax code details of the current row in the Withholding Tax grid.
    ''' </summary>
    ''' <param name="grdGrid"></param>
    ''' <param name="iRow"></param>
    ''' <remarks></remarks>
    Private Sub ClearTaxCodeInformationOnGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal iRow As Integer)
        ' Always acts on the grid's current row: code and description become empty, and rate and
        ' ID become 0, so GetWithholdingTax treats the row as blank until a tax is set again.
        Try
            With grdGrid
                .Item(.CurrentRowIndex, .ColIndex("TaxCode")) = ""
                .Item(.CurrentRowIndex, .ColIndex("TaxDesc")) = ""
                .Item(.CurrentRowIndex, .ColIndex("TaxRate")) = 0
                .Item(.CurrentRowIndex, .ColIndex("TaxID")) = 0
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the Tax Code cell with the correct code (e.g. if they enter C it is upped to the full code)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TaxCode_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim sTaxCode As String = String.Empty
            With _grdXtraGrid
                sTaxCode = .Item(.CurrentRowIndex, .ColIndex("TaxCode")).ToString
            End With
            Dim clsTaxCode As New AdvancedTextBox.AdvancedTextBox
            Dim lID As Int64 = 0
            ' Clearing first means a code that no longer matches leaves no stale rate or ID from
            ' the previous tax.
            ClearTaxCodeInformationOnGrid(_grdXtraGrid, _grdXtraGrid.CurrentRowIndex)

            ' An emptied code ends with the row cleared; its amounts are not recomputed.
            If sTaxCode.Trim = "" Then
                Exit Sub
            Else
                With clsTaxCode
                    .CentralHandler = _typConnection.chlHandler
                    .MenuName = ""
                    .ParamName = "WTAX"
                    .Text = sTaxCode
                    ' The lookup is set to an exact match and run with False, unlike the browse
                    ' path in TaxCode_Keydown, which passes True.
                    .AlwaysExactMatch = True
                    .LookupCode(False)

                    If .ID <= 0 Then
                        ClearTaxCodeInformationOnGrid(_grdXtraGrid, _grdXtraGrid.CurrentRowIndex)
                    End If

                    ' The returned ID goes to SetTaxDetailToGrid, and the WT amount is then
                    ' recomputed from the payment at the new rate.
                    lID = .ID
                    SetTaxDetailToGrid(lID, _grdXtraGrid)
                    WithholdingTaxPaymentAmount_Changed(sender, e)

                End With
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Maps values from the tax parameter to relevent field in the Withholding Tax grid.
    ''' </summary>
    ''' <param name="lTaxID"></param>
    ''' <param name="grdGrid"></param>
    ''' <remarks></remarks>
    Private Sub SetTaxDetailToGrid(ByVal lTaxID As Long, ByRef grdGrid As LANTAVIAGrid.XtraDBGrid)
        Try
            ' Reads the WTAX parameter for the ID and writes its ID, code, description and
            ' NumField1 into the current row. NumField1 is the rate that the amount calculations
            ' treat as a percentage, and the code cell is replaced with the parameter's own value.
            Dim paramClass As cls_Param = _typConnection.prmParameters.GetParamClass("WTAX", lTaxID)
            With grdGrid
                .Item(.CurrentRowIndex, .ColIndex("TaxID")) = paramClass.ID
                .Item(.CurrentRowIndex, .ColIndex("TaxCode")) = paramClass.Code
                .Item(.CurrentRowIndex, .ColIndex("TaxDesc")) = paramClass.Description
                .Item(.CurrentRowIndex, .ColIndex("TaxRate")) = paramClass.NumField1
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Load values to the Withholding Tax grid based on the reference ID.
    ''' </summary>
    ''' <param name="grdGrid"></param>
    ''' <param name="lRefID"></param>
    ''' <param name="eType"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Shared Function LoadWithholdingTaxToGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, _
                                    ByVal lRefID As Long, _
                                    ByVal eType As eWTReferenceType, _
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Binds the grid to a new DataView on each call. A reference ID below 1 has no stored
        ' lines, so an empty initialised view is bound without querying; otherwise the stored
        ' lines for the RefID/RefType pair are bound. Returns True when a view was assigned and
        ' False if an exception occurred.
        Dim bIsDone As Boolean = False
        Try
            If lRefID < 1 Then
                grdGrid.DataSource = GetInitialisedDataview(typConnection)
                bIsDone = True
                Return bIsDone
            End If
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            sCondition = " WHERE WT.RefID = " & CStr(lRefID) & " AND WT.RefType = " & Val(eType)
            sSQL = GetSQL_FMS_WithholdingTax(typConnection, sCondition)
            ' The bound view has no blank trailing row; one is added later by
            ' AddNewLine_gdvWithholdingTaxInfo when an editor opens or a cell changes.
            grdGrid.DataSource = typConnection.dbcConnector.GetDataView(sSQL)

            bIsDone = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsDone
    End Function

    ''' <summary>
    ''' Add New Row to the grid from WithholdingTaxInfo table.
    ''' </summary>
    ''' <param name="grdGrid"></param>
    ''' <param name="decPaymentAmount"></param>
    ''' <param name="lInvoiceID"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Shared Function AddRowToGrid(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, _
                            ByVal decPaymentAmount As Decimal, _
                            ByVal lInvoiceID As Long, _
                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal
        ' Returns the WT amount of the added row, or 0 when the grid is read-only, the lookup
        ' yields no WTAX parameter, the amount rounds to 0 or an error occurs, so callers can add
        ' the returned values up.
        Dim decWTAmount As Decimal = 0
        Try
            If grdGrid.ReadOnly Then
                Exit Function
            End If
            Dim clsTaxCode As New AdvancedTextBox.AdvancedTextBox
            Dim WTax As cls_Param
            With clsTaxCode
                .CentralHandler = typConnection.chlHandler
                .MenuName = ""
                .ParamName = "WTAX"
                .Text = ""
                .AlwaysExactMatch = True
                ' The lookup runs on the WTAX parameter with exact matching; only an ID above 0
                ' lets a row be added.
                .LookupCode(False)

                If .ID > 0 Then
                    WTax = typConnection.prmParameters.GetParamClass("WTAX", .ID)
                Else
                    Exit Function
                End If
            End With
            ' WT amount = payment × rate / 100, then rounded by RoundNumber; for example, payment
            ' 1000 at rate 2.5 gives 25 before rounding.
            decWTAmount = gcmlFunction.RoundNumber(decPaymentAmount * WTax.NumField1 / 100, -1)
            If decWTAmount = 0 Then
                Exit Function
            End If
            ' AddNew on the bound view creates a pending row; EndEdit below commits it to the
            ' table so it appears in the grid.
            Dim dtrDataRow As DataRowView = grdGrid.DataSource.AddNew()
            dtrDataRow("TaxID") = WTax.ID
            dtrDataRow("TaxCode") = WTax.Code
            dtrDataRow("TaxDesc") = WTax.Description
            dtrDataRow("TaxRate") = WTax.NumField1
            dtrDataRow("WTAmount") = decWTAmount
            dtrDataRow("PaymentAmount") = decPaymentAmount
            ' InvoiceID ties the row to one invoice, which is what the InvoiceID overload of
            ' DeleteRowFromGrid matches on.
            dtrDataRow("InvoiceID") = lInvoiceID
            dtrDataRow.EndEdit()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decWTAmount
    End Function

    ''' <summary>
    ''' Delete Row from the grid.
    ''' </summary>
    ''' <param name="grdGrid"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Shared Function DeleteRowFromGrid(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, _
                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Returns True only when the user confirms and the current row is deleted; a read-only
        ' grid, no data source, no current row, a No answer or an error all return False.
        DeleteRowFromGrid = False
        Try
            If grdGrid.ReadOnly Then
                Exit Function
            End If
            If grdGrid.DataSource Is Nothing Then
                Exit Function
            End If
            If grdGrid.CurrentRowIndex < 0 Then
                Exit Function
            End If

            ' The prompt uses DefaultButton2, so No is the default answer and accepting the
            ' default leaves the row in place.
            If typConnection.chlHandler.MLMsg_Handler("clsWithholdingTax_1", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, New String() {}) = MsgBoxResult.No Then
                Exit Function
            End If
            With grdGrid
                ' The grid's current row index is used directly as the DataView index; Delete
                ' removes the row from the view, so GetWithholdingTax no longer reads it.
                DirectCast(.DataSource, DataView)(.CurrentRowIndex).Delete()
            End With
            DeleteRowFromGrid = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Delete Row from the grid.
    ''' </summary>
    ''' <param name="grdGrid"></param>
    ''' <param name="lInvoiceID"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Shared Function DeleteRowFromGrid(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, _
                                      ByVal lInvoiceID As Long, _
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Removes the first row whose InvoiceID equals lInvoiceID, without a prompt, and stops;
        ' other rows with the same InvoiceID remain. It returns True whether or not a match was
        ' found; only a read-only grid, a missing view or an error return False.
        DeleteRowFromGrid = False
        Try
            If grdGrid.ReadOnly Then
                Exit Function
            End If
            Dim dtvDataView As DataView = DirectCast(grdGrid.DataSource, DataView)
            If IsNothing(dtvDataView) Then
                Exit Function
            End If
            ' The function exits right after the delete, so the loop never continues over the view
            ' after its count has changed.
            For iRow As Integer = 0 To dtvDataView.Count - 1
                If Val(dtvDataView(iRow).Item("InvoiceID").ToString) = lInvoiceID Then
                    DirectCast(grdGrid.DataSource, DataView)(iRow).Delete()
                    DeleteRowFromGrid = True
                    Exit Function
                End If
            Next

            DeleteRowFromGrid = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
