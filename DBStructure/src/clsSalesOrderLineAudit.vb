''' <summary>
''' Maps the SalesOrderLineAudit table to and from the audit entity. It builds INSERT, UPDATE,
''' DELETE and SELECT statements as plain SQL text, runs the insert through the connection's
''' transaction executor, and reads records back through a DataSet. Reads go from the Long-key
''' lookup to the clause-based lookup, which builds the SELECT, fetches a DataSet and passes row
''' zero to Populate_SalesOrderLineAudit. The insert takes a sales order line rather than an audit
''' record and pairs its _Orig values with its current values, so one row records price, quantity,
''' unit and discount before and after. Every method reports exceptions through the connection's
''' handler and returns a default result instead of rethrowing.
''' </summary>
Public Class clsSalesOrderLineAudit

    '------------------------------------------------------------------------------
    ' Populates SalesOrderLineAudit table (using LANTAVIA.Entities.cls_SalesOrderLineAudit)
    Public Shared Function Populate_SalesOrderLineAudit(ByVal dtsDataset As DataSet, _
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                    Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_SalesOrderLineAudit

        ' Created before the Try so the caller always receives an object; when the dataset is
        ' empty or an error occurs, its properties keep their defaults.
        Dim typSalesOrderLineAudit As New LANTAVIA.Entities.cls_SalesOrderLineAudit

        Try
            ' DatasetIsEmpty gives a three-way answer; the True (empty) case has no branch, so
            ' nothing is copied and the blank entity is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Unknown
                    ' Unknown means the emptiness check itself failed, so the exception stored on
                    ' the connector is passed on rather than one caught here.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' lRow picks a row in the first table only; CInt overflows above
                    ' Int32.MaxValue and an index past the last row throws, and both land in the
                    ' Catch below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typSalesOrderLineAudit.ID = .Item("ID")
                        typSalesOrderLineAudit.OrderLineID = .Item("OrderLineID")
                        ' DateChange is the only column tested for DBNull here; every other column
                        ' is assigned without that check.
                        If Not IsDBNull(.Item("DateChange")) Then typSalesOrderLineAudit.DateChange = .Item("DateChange")
                        typSalesOrderLineAudit.PreviousPrice = .Item("PreviousPrice")
                        typSalesOrderLineAudit.NewPrice = .Item("NewPrice")
                        typSalesOrderLineAudit.PreviousOrdered = .Item("PreviousOrdered")
                        typSalesOrderLineAudit.OrderedQty = .Item("OrderedQty")
                        typSalesOrderLineAudit.PrevUOMID = .Item("PrevUOMID")
                        typSalesOrderLineAudit.UOMID = .Item("UOMID")
                        typSalesOrderLineAudit.PrevDiscountPrec = .Item("PrevDiscountPrec")
                        typSalesOrderLineAudit.DiscountPerc = .Item("DiscountPerc")
                        typSalesOrderLineAudit.UserID = .Item("UserID")
                    End With
            End Select

        Catch ex As Exception
            ' After reporting, execution falls through to the Return, so the caller gets the
            ' entity as far as it was filled before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderLineAudit

    End Function


    ' Inserts into the SalesOrderLineAudit table using LANTAVIA.Entities.cls_SalesOrderLine
    Public Shared Function InsertSalesOrderLineAudit(typSalesOrderLine As LANTAVIA.Entities.cls_SalesOrderLine, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Starts as False so that any exception before the assignment below leaves the result
        ' False.
        InsertSalesOrderLineAudit = False

        Try
            Dim strSQL As String = ""
            ' If building the statement failed, this string is the LogCriticalError call, and that
            ' call is what gets executed as the transaction.
            strSQL = GetSQL_Insert_SalesOrderLineAudit(typSalesOrderLine, typConnection)
            ' The Boolean result is whatever ExecTransaction reports for this single statement.
            InsertSalesOrderLineAudit = typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Get a insert SQL string for SalesOrderLineAudit table using LANTAVIA.Entities.cls_SalesOrderLine
    Public Shared Function GetSQL_Insert_SalesOrderLineAudit(typSalesOrderLine As LANTAVIA.Entities.cls_SalesOrderLine, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Insert_SalesOrderLineAudit = ""

        Try
            With typSalesOrderLine
                ' The column list must stay in step with the VALUES list below, one for one; ID is
                ' not listed, so the statement supplies no value for it.
                GetSQL_Insert_SalesOrderLineAudit = " INSERT INTO [SalesOrderLineAudit] "
                GetSQL_Insert_SalesOrderLineAudit += " ( "
                GetSQL_Insert_SalesOrderLineAudit += "  [OrderLineID] "
                GetSQL_Insert_SalesOrderLineAudit += ", [DateChange] "
                GetSQL_Insert_SalesOrderLineAudit += ", [PreviousPrice] "
                GetSQL_Insert_SalesOrderLineAudit += ", [NewPrice] "
                GetSQL_Insert_SalesOrderLineAudit += ", [PreviousOrdered] "
                GetSQL_Insert_SalesOrderLineAudit += ", [OrderedQty] "
                GetSQL_Insert_SalesOrderLineAudit += ", [PrevUOMID] "
                GetSQL_Insert_SalesOrderLineAudit += ", [UOMID] "
                GetSQL_Insert_SalesOrderLineAudit += ", [PrevDiscountPrec] "
                GetSQL_Insert_SalesOrderLineAudit += ", [DiscountPerc] "
                GetSQL_Insert_SalesOrderLineAudit += ", [UserID] "
                GetSQL_Insert_SalesOrderLineAudit += " ) "
                GetSQL_Insert_SalesOrderLineAudit += " VALUES "
                GetSQL_Insert_SalesOrderLineAudit += " ( "
                ' The sales order line's own ID becomes OrderLineID; it is joined by implicit
                ' string conversion, not InvariantCulture.
                GetSQL_Insert_SalesOrderLineAudit += "  " & .ID
                ' GetDate() stamps the change time from the database server's clock, not from the
                ' client.
                GetSQL_Insert_SalesOrderLineAudit += ", GetDate() "
                ' InvariantCulture keeps a period as the decimal separator: 12.5 becomes "12.5".
                ' Under a comma culture it would become "12,5", which SQL would read as two values
                ' and shift every later column.
                GetSQL_Insert_SalesOrderLineAudit += ", " & Convert.ToString(._OrigUnitPrice, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderLineAudit += ", " & Convert.ToString(.UnitPrice, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderLineAudit += ", " & Convert.ToString(._OrigQtyOrdered, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderLineAudit += ", " & Convert.ToString(.QtyOrdered, System.Globalization.CultureInfo.InvariantCulture)
                ' Unit-of-measure IDs are joined with default conversion, the same as the order
                ' line ID.
                GetSQL_Insert_SalesOrderLineAudit += ", " & ._OrigProductUOMID
                GetSQL_Insert_SalesOrderLineAudit += ", " & .ProductUOMID
                GetSQL_Insert_SalesOrderLineAudit += ", " & Convert.ToString(._OrigDiscPercentage, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderLineAudit += ", " & Convert.ToString(.DiscPercentage, System.Globalization.CultureInfo.InvariantCulture)
                ' The user is taken from the connection's handler, so the audit row records
                ' whoever is running the session, not a value stored on the order line.
                GetSQL_Insert_SalesOrderLineAudit += ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_SalesOrderLineAudit += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a statement that calls LogCriticalError with this
            ' method's name, so running it logs the error instead of writing a partial row.
            GetSQL_Insert_SalesOrderLineAudit = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Get a update SQL string for SalesOrderLineAudit table using LANTAVIA.Entities.cls_SalesOrderLineAudit
    Public Shared Function GetSQL_Update_SalesOrderLineAudit(typSalesOrderLineAudit As LANTAVIA.Entities.cls_SalesOrderLineAudit, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Update_SalesOrderLineAudit = ""

        Try
            With typSalesOrderLineAudit
                ' Every audit column is overwritten from the entity, so the caller must supply a
                ' fully populated record, typically one read back through
                ' Populate_SalesOrderLineAudit.
                GetSQL_Update_SalesOrderLineAudit = " UPDATE [SalesOrderLineAudit] "
                GetSQL_Update_SalesOrderLineAudit += " SET "
                GetSQL_Update_SalesOrderLineAudit += "  [OrderLineID] = " & .OrderLineID
                ' Date2SQL turns the stored date into SQL text; unlike the insert, the timestamp
                ' here is whatever the entity holds, not the server's current time.
                GetSQL_Update_SalesOrderLineAudit += ", [DateChange] = " & typConnection.dbcConnector.Date2SQL(.DateChange)
                ' Numeric fields use InvariantCulture for the same decimal-separator reason as in
                ' the insert.
                GetSQL_Update_SalesOrderLineAudit += ", [PreviousPrice] = " & Convert.ToString(.PreviousPrice, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderLineAudit += ", [NewPrice] = " & Convert.ToString(.NewPrice, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderLineAudit += ", [PreviousOrdered] = " & Convert.ToString(.PreviousOrdered, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderLineAudit += ", [OrderedQty] = " & Convert.ToString(.OrderedQty, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderLineAudit += ", [PrevUOMID] = " & .PrevUOMID
                GetSQL_Update_SalesOrderLineAudit += ", [UOMID] = " & .UOMID
                GetSQL_Update_SalesOrderLineAudit += ", [PrevDiscountPrec] = " & Convert.ToString(.PrevDiscountPrec, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderLineAudit += ", [DiscountPerc] = " & Convert.ToString(.DiscountPerc, System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderLineAudit += ", [UserID] = " & .UserID
                ' The WHERE limits the update to the row whose ID equals the entity's ID.
                GetSQL_Update_SalesOrderLineAudit += " WHERE "
                GetSQL_Update_SalesOrderLineAudit += " [ID] "
                GetSQL_Update_SalesOrderLineAudit += " = "
                GetSQL_Update_SalesOrderLineAudit += CStr(.ID)
            End With
        Catch ex As Exception
            GetSQL_Update_SalesOrderLineAudit = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Get a delete SQL string for SalesOrderLineAudit table using LANTAVIA.Entities.cls_SalesOrderLineAudit
    Public Shared Function GetSQL_Delete_SalesOrderLineAudit(typSalesOrderLineAudit As LANTAVIA.Entities.cls_SalesOrderLineAudit, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Delete_SalesOrderLineAudit = ""

        Try
            ' The WHERE on ID limits the delete to one row; only the entity's ID is read.
            GetSQL_Delete_SalesOrderLineAudit = " DELETE [SalesOrderLineAudit] "
            GetSQL_Delete_SalesOrderLineAudit += " WHERE "
            GetSQL_Delete_SalesOrderLineAudit += " [ID] = " & typSalesOrderLineAudit.ID
        Catch ex As Exception
            GetSQL_Delete_SalesOrderLineAudit = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Get a select SQL string for SalesOrderLineAudit table
    Public Shared Function GetSQL_SalesOrderLineAudit(typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                            Optional ByVal sCondition As String = "") As String
        GetSQL_SalesOrderLineAudit = ""

        Try
            ' The column names here are the same ones Populate_SalesOrderLineAudit reads by name,
            ' so a renamed or dropped column makes that method throw.
            GetSQL_SalesOrderLineAudit = " SELECT "
            GetSQL_SalesOrderLineAudit += "  [ID] "
            GetSQL_SalesOrderLineAudit += ", [OrderLineID] "
            GetSQL_SalesOrderLineAudit += ", [DateChange] "
            GetSQL_SalesOrderLineAudit += ", [PreviousPrice] "
            GetSQL_SalesOrderLineAudit += ", [NewPrice] "
            GetSQL_SalesOrderLineAudit += ", [PreviousOrdered] "
            GetSQL_SalesOrderLineAudit += ", [OrderedQty] "
            GetSQL_SalesOrderLineAudit += ", [PrevUOMID] "
            GetSQL_SalesOrderLineAudit += ", [UOMID] "
            GetSQL_SalesOrderLineAudit += ", [PrevDiscountPrec] "
            GetSQL_SalesOrderLineAudit += ", [DiscountPerc] "
            GetSQL_SalesOrderLineAudit += ", [UserID] "
            GetSQL_SalesOrderLineAudit += " FROM [SalesOrderLineAudit] "
            ' sCondition is appended verbatim after the FROM clause, so it must be complete SQL
            ' such as a WHERE or ORDER BY clause; the empty default selects every row.
            GetSQL_SalesOrderLineAudit += sCondition
        Catch ex As Exception
            GetSQL_SalesOrderLineAudit = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Get a SalesOrderLineAudit from table using LANTAVIA.Entities.cls_SalesOrderLineAudit
    Public Shared Function GetSalesOrderLineAudit(ByVal lSalesOrderLineAuditID As Long,
                                        typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SalesOrderLineAudit

        GetSalesOrderLineAudit = New LANTAVIA.Entities.cls_SalesOrderLineAudit

        Try
            ' The string argument makes overload resolution pick the String version, which does
            ' the query; this overload only turns the key into a WHERE clause.
            GetSalesOrderLineAudit = GetSalesOrderLineAudit(" WHERE [ID] = " & lSalesOrderLineAuditID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ' Returns a single record matching the search clause
    Public Shared Function GetSalesOrderLineAudit(ByVal sSearchClause As String, _
                                        typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SalesOrderLineAudit
        GetSalesOrderLineAudit = New LANTAVIA.Entities.cls_SalesOrderLineAudit

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_SalesOrderLineAudit(typConnection, sSearchClause)
            ' Only row 0 is read: when the clause matches several rows, the first one returned
            ' wins; when it matches none, the blank entity comes back.
            GetSalesOrderLineAudit = Populate_SalesOrderLineAudit(typConnection.dbcConnector.GetDataSet(strSQL), _
                                                                   typConnection, 0)

        Catch ex As Exception
            ' Errors from the query or from Populate are reported here, and the new entity created
            ' at the top is returned unless Populate already replaced it.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
