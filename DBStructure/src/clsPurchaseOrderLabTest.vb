' Maps rows of the PurchaseOrderLabTest table to cls_PurchaseOrderLabTest objects and builds the
' SQL text that selects, inserts, updates and deletes them. Reads go from GetPurchaseOrderLabTest
' to GetSQL_PurchaseOrderLabTest, then through dbcConnector.GetDataView, and
' Populate_PurchaseOrderLabTest copies the first row into an object. Writes pair a GetSQL_ builder
' with an executor: Insert and Update use ExecSQL, and SavePurchaseOrderLabTests inserts a line's
' lab tests one by one with ExecTransaction. All members are Shared and get everything they need
' from the IConnectionVars argument. Errors are passed to its chlHandler instead of being thrown,
' so callers get default objects, empty views, empty strings or False.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPurchaseOrderLabTest

#Region "Private"
#Region "Populate Functions"

    ''' <summary>
    ''' Copies one row of the view into a new object, reading each column by name with a hard
    ''' conversion. If the view or its table is Nothing, the connector's last error is reported and
    ''' the object comes back with default values. With zero rows, or iRow past the end, the row
    ''' access throws; the handler is called and the default object is still returned. A DBNull or
    ''' unconvertible column also throws, leaving fields after that column at their defaults.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderLabTest(ByVal dtvLines As DataView, 
            ByVal typConnection As IConnectionVars,
            Optional iRow As Integer = 0) As cls_PurchaseOrderLabTest

        Populate_PurchaseOrderLabTest = New cls_PurchaseOrderLabTest
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If

            ' Only the single row at iRow is read, which is the first row unless the caller passes
            ' another index.
            With dtvLines(iRow)
                Populate_PurchaseOrderLabTest.ID = CLng(.Item("ID"))
                Populate_PurchaseOrderLabTest.PurchaseOrderLineID = CLng(.Item("PurchaseOrderLineID"))
                Populate_PurchaseOrderLabTest.TestID = CLng(.Item("TestID"))
                Populate_PurchaseOrderLabTest.QtyOrdered = CDbl(.Item("QtyOrdered"))
                Populate_PurchaseOrderLabTest.UnitCost = CDbl(.Item("UnitCost"))
                Populate_PurchaseOrderLabTest.ExtCost = CDbl(.Item("ExtCost"))
                Populate_PurchaseOrderLabTest.TaxAmount = CDbl(.Item("TaxAmount"))
                Populate_PurchaseOrderLabTest.TaxID = CLng(.Item("TaxID"))
                Populate_PurchaseOrderLabTest.PurchaseCategoryID = CLng(.Item("PurchaseCategoryID"))
                Populate_PurchaseOrderLabTest.Notes = .Item("Notes").ToString()
                Populate_PurchaseOrderLabTest.LineTotal = CDbl(.Item("LineTotal"))
                ' ManualPrice is stored as an Integer, unlike the Double quantity and cost columns
                ' around it.
                Populate_PurchaseOrderLabTest.ManualPrice = CInt(.Item("ManualPrice"))
                Populate_PurchaseOrderLabTest.QtyReceived = CDbl(.Item("QtyReceived"))
                Populate_PurchaseOrderLabTest.QtyBackOrder = CDbl(.Item("QtyBackOrder"))

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#End Region

    'All Public functions
#Region "Public"

    ''' <summary>
    ''' Runs the UPDATE text from GetSQL_Update_PurchaseOrderLabTest and returns the ExecSQL result.
    ''' A False result sends the connector's error to the handler, and an exception is handled
    ''' without being rethrown.
    ''' </summary>
    Public Shared Function UpdatePurchaseOrderLabTest(ByVal typPurchaseOrderLabTest As cls_PurchaseOrderLabTest, ByVal typConnection As IConnectionVars) As Boolean
        UpdatePurchaseOrderLabTest = False
        Try
            Dim sSQL As String = ""
            ' If the builder fails it returns an EXEC LogCriticalError statement rather than an
            ' UPDATE, and ExecSQL then runs that text.
            sSQL = GetSQL_Update_PurchaseOrderLabTest(typPurchaseOrderLabTest, typConnection)
            UpdatePurchaseOrderLabTest = typConnection.dbcConnector.ExecSQL(sSQL)

            If UpdatePurchaseOrderLabTest = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as UpdatePurchaseOrderLabTest but with the INSERT text. It returns False both
    ''' when ExecSQL fails and when an exception is caught.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderLabTest(ByVal typPurchaseOrderLabTest As cls_PurchaseOrderLabTest, ByVal typConnection As IConnectionVars) As Boolean
        InsertPurchaseOrderLabTest = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PurchaseOrderLabTest(typPurchaseOrderLabTest, typConnection)
            InsertPurchaseOrderLabTest = typConnection.dbcConnector.ExecSQL(sSQL)

            If InsertPurchaseOrderLabTest = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a single INSERT statement from the object's fields. The column list and the VALUES
    ''' list must stay in the same order, so a new column has to be added at the same position in
    ''' both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderLabTest(ByVal typPurchaseOrderLabTest As cls_PurchaseOrderLabTest, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_PurchaseOrderLabTest = ""
        Try
            With typPurchaseOrderLabTest
                GetSQL_Insert_PurchaseOrderLabTest = " INSERT INTO [PurchaseOrderLabTest] "
                GetSQL_Insert_PurchaseOrderLabTest += " ( "
                ' ID is left out of the column list, so the object's ID value is never written by
                ' this statement.
                GetSQL_Insert_PurchaseOrderLabTest += "  [PurchaseOrderLineID] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [TestID] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [QtyOrdered] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [UnitCost] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [ExtCost] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [TaxAmount] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [TaxID] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [PurchaseCategoryID] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [Notes] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [LineTotal] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [ManualPrice] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [QtyReceived] "
                GetSQL_Insert_PurchaseOrderLabTest += ", [QtyBackOrder] "
                GetSQL_Insert_PurchaseOrderLabTest += " ) "
                GetSQL_Insert_PurchaseOrderLabTest += " VALUES "
                GetSQL_Insert_PurchaseOrderLabTest += " ( "
                ' Numeric fields are appended with VB's default string conversion. Only Notes is
                ' passed through Str2SQL.
                GetSQL_Insert_PurchaseOrderLabTest += "  " & .PurchaseOrderLineID
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .TestID
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .QtyOrdered
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .UnitCost
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .ExtCost
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .TaxAmount
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .TaxID
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .PurchaseCategoryID
                GetSQL_Insert_PurchaseOrderLabTest += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .LineTotal
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .ManualPrice
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .QtyReceived
                GetSQL_Insert_PurchaseOrderLabTest += ", " & .QtyBackOrder
                GetSQL_Insert_PurchaseOrderLabTest += " ) "

            End With
        Catch ex As Exception
            ' On any exception the returned text is an EXEC LogCriticalError call naming this
            ' method, not an empty string, so executors that run the result will send that call to
            ' the database.
            GetSQL_Insert_PurchaseOrderLabTest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Builds an UPDATE that writes every column except ID and identifies the row by the object's
    ''' ID. For an object with ID 42, the statement ends with " WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderLabTest(ByVal typPurchaseOrderLabTest As cls_PurchaseOrderLabTest, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_PurchaseOrderLabTest = ""
        Try
            With typPurchaseOrderLabTest
                GetSQL_Update_PurchaseOrderLabTest = " UPDATE [PurchaseOrderLabTest] "
                GetSQL_Update_PurchaseOrderLabTest += " SET "
                GetSQL_Update_PurchaseOrderLabTest += "  [PurchaseOrderLineID] = " & .PurchaseOrderLineID
                GetSQL_Update_PurchaseOrderLabTest += ", [TestID] = " & .TestID
                GetSQL_Update_PurchaseOrderLabTest += ", [QtyOrdered] = " & .QtyOrdered
                GetSQL_Update_PurchaseOrderLabTest += ", [UnitCost] = " & .UnitCost
                GetSQL_Update_PurchaseOrderLabTest += ", [ExtCost] = " & .ExtCost
                GetSQL_Update_PurchaseOrderLabTest += ", [TaxAmount] = " & .TaxAmount
                GetSQL_Update_PurchaseOrderLabTest += ", [TaxID] = " & .TaxID
                GetSQL_Update_PurchaseOrderLabTest += ", [PurchaseCategoryID] = " & .PurchaseCategoryID
                GetSQL_Update_PurchaseOrderLabTest += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_PurchaseOrderLabTest += ", [LineTotal] = " & .LineTotal
                GetSQL_Update_PurchaseOrderLabTest += ", [ManualPrice] = " & .ManualPrice
                GetSQL_Update_PurchaseOrderLabTest += ", [QtyReceived] = " & .QtyReceived
                GetSQL_Update_PurchaseOrderLabTest += ", [QtyBackOrder] = " & .QtyBackOrder
                GetSQL_Update_PurchaseOrderLabTest += " WHERE "
                GetSQL_Update_PurchaseOrderLabTest += " [ID] "
                GetSQL_Update_PurchaseOrderLabTest += " = "
                ' The ID is appended without trailing text, so the statement ends with the number
                ' and nothing may follow it.
                GetSQL_Update_PurchaseOrderLabTest &= .ID

            End With
        Catch ex As Exception
            GetSQL_Update_PurchaseOrderLabTest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns, but does not run, a DELETE of the lab tests attached to any line of the given
    ''' purchase order. The parameter is a purchase order ID, not a lab test ID. For example, 7
    ''' produces "WHERE [PurchaseOrderLineID] IN (SELECT ID FROM PurchaseOrderLine WHERE
    ''' PurchaseOrderID = 7)", which removes the lab tests of every line on order 7.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderLabTest(ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_PurchaseOrderLabTest = ""
        Try
            GetSQL_Delete_PurchaseOrderLabTest = " DELETE [PurchaseOrderLabTest] "
            GetSQL_Delete_PurchaseOrderLabTest += " WHERE "
            GetSQL_Delete_PurchaseOrderLabTest += " [PurchaseOrderLineID] IN (SELECT ID FROM PurchaseOrderLine WHERE PurchaseOrderID = " & lPurchaseOrderID & ")"
        Catch ex As Exception
            GetSQL_Delete_PurchaseOrderLabTest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Lists the same columns, by the same names, that Populate_PurchaseOrderLabTest reads, so a
    ''' column changed in one place must be changed in the other. The condition is appended right
    ''' after the FROM clause with no separator. The caller therefore supplies the leading space and
    ''' the WHERE keyword, and an empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderLabTest(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_PurchaseOrderLabTest = ""
        Try
            GetSQL_PurchaseOrderLabTest = " SELECT "
            GetSQL_PurchaseOrderLabTest += "  [ID] "
            GetSQL_PurchaseOrderLabTest += ", [PurchaseOrderLineID] "
            GetSQL_PurchaseOrderLabTest += ", [TestID] "
            GetSQL_PurchaseOrderLabTest += ", [QtyOrdered] "
            GetSQL_PurchaseOrderLabTest += ", [UnitCost] "
            GetSQL_PurchaseOrderLabTest += ", [ExtCost] "
            GetSQL_PurchaseOrderLabTest += ", [TaxAmount] "
            GetSQL_PurchaseOrderLabTest += ", [TaxID] "
            GetSQL_PurchaseOrderLabTest += ", [PurchaseCategoryID] "
            GetSQL_PurchaseOrderLabTest += ", [Notes] "
            GetSQL_PurchaseOrderLabTest += ", [LineTotal] "
            GetSQL_PurchaseOrderLabTest += ", [ManualPrice] "
            GetSQL_PurchaseOrderLabTest += ", [QtyReceived] "
            GetSQL_PurchaseOrderLabTest += ", [QtyBackOrder] "
            GetSQL_PurchaseOrderLabTest += " FROM [PurchaseOrderLabTest] "
            GetSQL_PurchaseOrderLabTest += sCondition

        Catch ex As Exception
            GetSQL_PurchaseOrderLabTest = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Turns the ID into a search clause and hands it to the String overload. For example, 42
    ''' becomes " WHERE [ID] = 42". An ID with no matching row yields a default object and a handler
    ''' call from Populate_PurchaseOrderLabTest.
    ''' </summary>
    Public Shared Function GetPurchaseOrderLabTest(ByVal lPurchaseOrderLabTestID As Long, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderLabTest
        GetPurchaseOrderLabTest = New cls_PurchaseOrderLabTest
        Try
            ' The argument is a String after concatenation, so this call resolves to the
            ' sSearchClause overload rather than back to this method.
            GetPurchaseOrderLabTest = GetPurchaseOrderLabTest(" WHERE [ID] = " & lPurchaseOrderLabTestID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the SELECT with the caller's clause and returns only the first matching row, because
    ''' Populate_PurchaseOrderLabTest is called with its default row index of 0.
    ''' </summary>
    Public Shared Function GetPurchaseOrderLabTest(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderLabTest
        GetPurchaseOrderLabTest = New cls_PurchaseOrderLabTest

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PurchaseOrderLabTest(typConnection, sSearchClause)
            GetPurchaseOrderLabTest = Populate_PurchaseOrderLabTest(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts every lab test held on the line, one INSERT per item, each through ExecTransaction.
    ''' A line with no lab tests returns True immediately. The loop stops at the first False and
    ''' returns it without calling the handler, and inserts that already ran are not undone by this
    ''' method. Items are always inserted, never matched to existing rows.
    ''' </summary>
    Public Shared Function SavePurchaseOrderLabTests(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typLine As cls_PurchaseOrderLine, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim bResult As Boolean
            Dim sSQL As String = ""
            ' The early return matters because bResult would otherwise stay False when the loop
            ' body never runs.
            If typLine.PurchaseOrderLabTest.Count = 0 Then Return True

            For i As Integer = 0 To typLine.PurchaseOrderLabTest.Count - 1
                sSQL = GetSQL_Insert_PurchaseOrderLabTest(typLine.PurchaseOrderLabTest(i), typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bResult = False Then
                    Exit For
                End If
            Next
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the lab test lines shown in the purchase order grid using the SQL stored for the grid
    ''' named grdPurchaseOrder_LabTest. On failure it returns a DataView that has no Table.
    ''' </summary>
    Public Shared Function GetPurchaseOrderLabTestLines(ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars) As DataView
        GetPurchaseOrderLabTestLines = New DataView
        Try
            Dim sSQL As String = ""
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdPurchaseOrder_LabTest'", typConnection).SQL_Statement
            ' The stored statement holds %LangID% and %PurchaseOrderID% placeholders. Both are
            ' replaced here by plain text substitution before the query runs.
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            sSQL = sSQL.Replace("%PurchaseOrderID%", lPurchaseOrderID)

            Dim dstTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim vReturn As LANTAVIA.Enums.TrueFalseErrorType
            vReturn = typConnection.dbcConnector.DatasetIsEmpty(dstTemp)

            ' Only the Fail result aborts. An empty result set still reaches the next step and
            ' produces a DataView over the empty first table.
            If vReturn = TrueFalseErrorType.Fail Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
            GetPurchaseOrderLabTestLines = New DataView(dstTemp.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
