' Loads every line of one pre-invoice and returns them as an array of entities. The header ID goes
' in as a query parameter, and the rows come back ordered by [ID]. Each row is copied field by
' field: a null in a typed column is skipped, leaving the entity's default, while text columns
' always get a string. Failures are passed to the connection's error handler rather than thrown,
' so callers always receive an array, which may be empty or partly filled.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The lines of a pre-invoice ([FMS_PreInvoiceLines], by PreInvoiceHeaderID).
''' </summary>
Public Class clsPreInvoiceLines

    ''' <summary>
    ''' The lines of one pre-invoice, in the order they were made (empty when none).
    ''' </summary>
    Public Shared Function GetPreInvoiceLines(ByVal lPreInvoiceID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_PreInvoiceLines()
        Dim lstLines As New List(Of cls_FMS_PreInvoiceLines)
        Try
            ' The header ID travels in the parameter table under the key "@PreInvoiceHeaderID" and
            ' is never spliced into the SQL text. ORDER BY [ID] fixes the order of the returned
            ' array.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_PreInvoiceLines] WHERE [PreInvoiceHeaderID] = @PreInvoiceHeaderID ORDER BY [ID] ", "Table", New Hashtable From {{"@PreInvoiceHeaderID", lPreInvoiceID}})
            ' Only two outcomes are handled: Error reports the connector's stored exception, and
            ' False reads the rows. Any other result adds nothing and leaves the list empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first table of the data set is read.
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typLine As New cls_FMS_PreInvoiceLines
                        ' A null ID, amount, date, flag or number skips the assignment, so the
                        ' property keeps the value a new entity starts with.
                        If Not IsDBNull(dtrRow("ID")) Then typLine.ID = CLng(dtrRow("ID"))
                        If Not IsDBNull(dtrRow("Amount")) Then typLine.Amount = CDbl(dtrRow("Amount"))
                        If Not IsDBNull(dtrRow("DateField1")) Then typLine.DateField1 = CDate(dtrRow("DateField1"))
                        If Not IsDBNull(dtrRow("DateField2")) Then typLine.DateField2 = CDate(dtrRow("DateField2"))
                        ' The flags are stored as integers and cast to YesNoType without checking
                        ' them against the enum's members.
                        If Not IsDBNull(dtrRow("FlagField1")) Then typLine.FlagField1 = CType(CInt(dtrRow("FlagField1")), YesNoType)
                        If Not IsDBNull(dtrRow("FlagField2")) Then typLine.FlagField2 = CType(CInt(dtrRow("FlagField2")), YesNoType)
                        If Not IsDBNull(dtrRow("FlagField3")) Then typLine.FlagField3 = CType(CInt(dtrRow("FlagField3")), YesNoType)
                        If Not IsDBNull(dtrRow("LineID")) Then typLine.LineID = CLng(dtrRow("LineID"))
                        ' Notes and the TextField columns use ToString, so a DBNull becomes an
                        ' empty string rather than Nothing.
                        typLine.Notes = dtrRow("Notes").ToString
                        If Not IsDBNull(dtrRow("NumField1")) Then typLine.NumField1 = CDbl(dtrRow("NumField1"))
                        If Not IsDBNull(dtrRow("NumField10")) Then typLine.NumField10 = CDbl(dtrRow("NumField10"))
                        If Not IsDBNull(dtrRow("NumField2")) Then typLine.NumField2 = CDbl(dtrRow("NumField2"))
                        If Not IsDBNull(dtrRow("NumField3")) Then typLine.NumField3 = CDbl(dtrRow("NumField3"))
                        If Not IsDBNull(dtrRow("NumField4")) Then typLine.NumField4 = CDbl(dtrRow("NumField4"))
                        If Not IsDBNull(dtrRow("NumField5")) Then typLine.NumField5 = CDbl(dtrRow("NumField5"))
                        If Not IsDBNull(dtrRow("NumField6")) Then typLine.NumField6 = CDbl(dtrRow("NumField6"))
                        If Not IsDBNull(dtrRow("NumField7")) Then typLine.NumField7 = CDbl(dtrRow("NumField7"))
                        If Not IsDBNull(dtrRow("NumField8")) Then typLine.NumField8 = CDbl(dtrRow("NumField8"))
                        If Not IsDBNull(dtrRow("NumField9")) Then typLine.NumField9 = CDbl(dtrRow("NumField9"))
                        If Not IsDBNull(dtrRow("PreInvoiceHeaderID")) Then typLine.PreInvoiceHeaderID = CLng(dtrRow("PreInvoiceHeaderID"))
                        If Not IsDBNull(dtrRow("Qty")) Then typLine.Qty = CDbl(dtrRow("Qty"))
                        typLine.TextField1 = dtrRow("TextField1").ToString
                        typLine.TextField10 = dtrRow("TextField10").ToString
                        typLine.TextField11 = dtrRow("TextField11").ToString
                        typLine.TextField12 = dtrRow("TextField12").ToString
                        typLine.TextField13 = dtrRow("TextField13").ToString
                        typLine.TextField14 = dtrRow("TextField14").ToString
                        typLine.TextField15 = dtrRow("TextField15").ToString
                        typLine.TextField2 = dtrRow("TextField2").ToString
                        typLine.TextField3 = dtrRow("TextField3").ToString
                        typLine.TextField4 = dtrRow("TextField4").ToString
                        typLine.TextField5 = dtrRow("TextField5").ToString
                        typLine.TextField6 = dtrRow("TextField6").ToString
                        typLine.TextField7 = dtrRow("TextField7").ToString
                        typLine.TextField8 = dtrRow("TextField8").ToString
                        typLine.TextField9 = dtrRow("TextField9").ToString
                        ' A line is added only after all of its fields have been copied, so a
                        ' conversion failure on a row drops that row and every later one.
                        lstLines.Add(typLine)
                    Next
            End Select
        Catch ex As Exception
            ' The lines read before the exception are still returned below.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The result is never Nothing; with no rows or an early error it is an empty array.
        Return lstLines.ToArray
    End Function

End Class
