' Maps rows of the [ThirdPartyDocumentLine] table to and from line entity objects by building
' SELECT, INSERT, UPDATE and DELETE statements as concatenated SQL text. Reads go from
' GetThirdPartyDocumentLine to GetSQL_ThirdPartyDocumentLine for the SELECT, then to the
' connection's connector for a DataSet, and finally to Populate_ThirdPartyDocumentLine to copy the
' first row into an entity. Single-row writes each open, commit or roll back their own
' transaction. SaveThirdPartyDocumentLines runs one statement per line through ExecTransaction and
' neither begins nor commits a transaction itself. Every method passes caught exceptions to the
' connection's Err_Handler and then returns a default entity, False, or a substitute SQL string.
Imports LANTAVIA.Enums

Public Class clsThirdPartyDocumentLine
    ''' <summary>
    ''' Copies row iRow of the first table into a new entity, which is returned even when nothing is
    ''' copied. When DatasetIsEmpty reports True, no branch runs and the entity keeps its defaults.
    ''' When it reports Error, the connector's stored exception is reported instead.
    ''' </summary>
    Public Shared Function Populate_ThirdPartyDocumentLine(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Int32 = 0) As LANTAVIA.Entities.cls_ThirdPartyDocumentLine
        Dim typThirdPartyDocumentLine As New LANTAVIA.Entities.cls_ThirdPartyDocumentLine
        Try
            ' DatasetIsEmpty returns a three-way TrueFalseErrorType, so the empty case and the
            ' error case have to be told apart here rather than with a Boolean.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' iRow is not range-checked, so an index past the last row throws and lands in
                    ' the Catch below.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typThirdPartyDocumentLine.ID = CLng(.Item("ID"))
                        typThirdPartyDocumentLine.ThirdPartyDocumentID = CLng(.Item("ThirdPartyDocumentID"))
                        ' Text columns go through ToString, so a NULL value arrives as an empty
                        ' string rather than failing.
                        typThirdPartyDocumentLine.ProductNumber = .Item("ProductNumber").ToString
                        typThirdPartyDocumentLine.ProductDescription = .Item("ProductDescription").ToString
                        typThirdPartyDocumentLine.ProductWarehouse = .Item("ProductWarehouse").ToString
                        ' Numeric columns use CDbl or CLng, which throw on DBNull. The Catch then
                        ' returns the entity with only the fields assigned before the failing
                        ' column.
                        typThirdPartyDocumentLine.Quantity = CDbl(.Item("Quantity"))
                        typThirdPartyDocumentLine.UnitOfMeasure = .Item("UnitOfMeasure").ToString
                        typThirdPartyDocumentLine.UnitPrice = CDbl(.Item("UnitPrice"))
                        typThirdPartyDocumentLine.PriceUOM = .Item("PriceUOM").ToString
                        typThirdPartyDocumentLine.DiscountPercent = CDbl(.Item("DiscountPercent"))
                        typThirdPartyDocumentLine.SubTotal = CDbl(.Item("SubTotal"))
                        typThirdPartyDocumentLine.TaxTotal = CDbl(.Item("TaxTotal"))
                        typThirdPartyDocumentLine.TotalAmount = CDbl(.Item("TotalAmount"))
                    End With
                Case TrueFalseErrorType.Error
                    ' This reports the connector's stored exception, because no .NET exception was
                    ' raised on this path.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typThirdPartyDocumentLine
    End Function
    ''' <summary>
    ''' Runs the generated UPDATE inside its own transaction. The result is True only when both the
    ''' execution and the commit succeed. Otherwise the transaction is rolled back and the
    ''' connector's stored error is reported.
    ''' </summary>
    Public Shared Function UpdateThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As LANTAVIA.Entities.cls_ThirdPartyDocumentLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' The result starts as False, so an exception thrown anywhere below leaves the function
        ' returning False.
        UpdateThirdPartyDocumentLine = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            ' If the SQL builder fails, it returns its EXEC LogCriticalError text instead of an
            ' UPDATE, and that text is what gets executed here.
            sSQL = GetSQL_Update_ThirdPartyDocumentLine(typThirdPartyDocumentLine, typConnection)
            UpdateThirdPartyDocumentLine = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit is attempted only after a successful execution, and its own result
            ' becomes the return value.
            If UpdateThirdPartyDocumentLine Then
                UpdateThirdPartyDocumentLine = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This single check covers both a failed execution and a failed commit, so either one
            ' leads to a rollback.
            If UpdateThirdPartyDocumentLine = False Then
                Call typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' A rollback is issued even when the exception came from BeginTransaction itself.
            Call typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs the same begin, execute, commit or rollback sequence as UpdateThirdPartyDocumentLine,
    ''' but with the INSERT statement. The new row's identity is not read back, so the entity's ID
    ''' is left as it was.
    ''' </summary>
    Public Shared Function InsertThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As LANTAVIA.Entities.cls_ThirdPartyDocumentLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertThirdPartyDocumentLine = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_ThirdPartyDocumentLine(typThirdPartyDocumentLine, typConnection)
            InsertThirdPartyDocumentLine = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertThirdPartyDocumentLine Then
                InsertThirdPartyDocumentLine = typConnection.dbcConnector.CommitTransaction()
            End If
            If InsertThirdPartyDocumentLine = False Then
                Call typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' After reporting, the stored error is cleared, so a later GetErrorException call
                ' does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            Call typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds an INSERT that omits [ID] from the column list, so the database supplies the key. The
    ''' values follow the same column order as the list above them.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As LANTAVIA.Entities.cls_ThirdPartyDocumentLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_ThirdPartyDocumentLine = ""
        Try
            With typThirdPartyDocumentLine
                ' The leading and trailing spaces on each fragment keep the pieces from running
                ' together when concatenated.
                GetSQL_Insert_ThirdPartyDocumentLine = " INSERT INTO [ThirdPartyDocumentLine] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & " ( "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & "  [ThirdPartyDocumentID] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [ProductNumber] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [ProductDescription] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [ProductWarehouse] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [Quantity] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [UnitOfMeasure] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [UnitPrice] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [PriceUOM] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [DiscountPercent] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [SubTotal] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [TaxTotal] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", [TotalAmount] "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & " ) "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & " VALUES "
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & " ( "
                ' The parent ID is a whole number concatenated straight in, so it needs neither
                ' quoting nor culture handling.
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & "  " & .ThirdPartyDocumentID
                ' Text values are wrapped by the connector's Str2SQL before being placed in the
                ' statement, unlike the numeric values.
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & typConnection.dbcConnector.Str2SQL(.ProductNumber)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & typConnection.dbcConnector.Str2SQL(.ProductWarehouse)
                ' InvariantCulture keeps the decimal point a dot on any machine. Under a
                ' comma-decimal culture, 2.5 would otherwise become 2,5 and be read by SQL as two
                ' separate values.
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & typConnection.dbcConnector.Str2SQL(.UnitOfMeasure)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & .UnitPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & typConnection.dbcConnector.Str2SQL(.PriceUOM)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & .DiscountPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & .SubTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & .TaxTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & ", " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_ThirdPartyDocumentLine = GetSQL_Insert_ThirdPartyDocumentLine & " ) "
            End With
        Catch ex As Exception
            ' On failure, the method returns a call to the LogCriticalError procedure, quoting
            ' this method's name, instead of an empty string. A caller that executes the result
            ' therefore runs that call.
            GetSQL_Insert_ThirdPartyDocumentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except [ID] and targets the single row whose
    ''' [ID] equals the entity's ID. Numbers and text are formatted exactly as in the INSERT
    ''' builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_ThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As LANTAVIA.Entities.cls_ThirdPartyDocumentLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_ThirdPartyDocumentLine = ""
        Try
            With typThirdPartyDocumentLine
                GetSQL_Update_ThirdPartyDocumentLine = " UPDATE [ThirdPartyDocumentLine] "
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & " SET "
                ' The parent ID is rewritten too, so an entity whose ThirdPartyDocumentID was
                ' changed moves the line to that document.
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & "  [ThirdPartyDocumentID] = " & .ThirdPartyDocumentID
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [ProductNumber] = " & typConnection.dbcConnector.Str2SQL(.ProductNumber)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [ProductDescription] = " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [ProductWarehouse] = " & typConnection.dbcConnector.Str2SQL(.ProductWarehouse)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [UnitOfMeasure] = " & typConnection.dbcConnector.Str2SQL(.UnitOfMeasure)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [UnitPrice] = " & .UnitPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [PriceUOM] = " & typConnection.dbcConnector.Str2SQL(.PriceUOM)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [DiscountPercent] = " & .DiscountPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [SubTotal] = " & .SubTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [TaxTotal] = " & .TaxTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & ", [TotalAmount] = " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)

                ' The WHERE fragment starts with a space, so it cannot merge with the TotalAmount
                ' value written just before it.
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & " WHERE "
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & " [ID] "
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & " = "
                ' If ID is 0 or matches no row, the statement still runs but changes nothing.
                GetSQL_Update_ThirdPartyDocumentLine = GetSQL_Update_ThirdPartyDocumentLine & .ID
            End With
        Catch ex As Exception
            GetSQL_Update_ThirdPartyDocumentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds a DELETE keyed only on the entity's ID; none of the other fields are used. None of
    ''' the methods here execute this text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As LANTAVIA.Entities.cls_ThirdPartyDocumentLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_ThirdPartyDocumentLine = ""
        Try
            ' DELETE without FROM is accepted by SQL Server, which uses the table named directly
            ' after DELETE.
            GetSQL_Delete_ThirdPartyDocumentLine = " DELETE [ThirdPartyDocumentLine] "
            GetSQL_Delete_ThirdPartyDocumentLine = GetSQL_Delete_ThirdPartyDocumentLine & " WHERE "
            GetSQL_Delete_ThirdPartyDocumentLine = GetSQL_Delete_ThirdPartyDocumentLine & " [ID] = " & typThirdPartyDocumentLine.ID

        Catch ex As Exception
            GetSQL_Delete_ThirdPartyDocumentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns a SELECT of all line columns with sCondition appended verbatim after the FROM
    ''' clause. The condition must therefore begin with a space and its own keyword, for example "
    ''' WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_ThirdPartyDocumentLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_ThirdPartyDocumentLine = ""
        Try
            GetSQL_ThirdPartyDocumentLine = " SELECT "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & "  [ID] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [ThirdPartyDocumentID] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [ProductNumber] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [ProductDescription] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [ProductWarehouse] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [Quantity] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [UnitOfMeasure] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [UnitPrice] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [PriceUOM] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [DiscountPercent] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [SubTotal] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [TaxTotal] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & ", [TotalAmount] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & " FROM [ThirdPartyDocumentLine] "
            GetSQL_ThirdPartyDocumentLine = GetSQL_ThirdPartyDocumentLine & sCondition
        Catch ex As Exception
            GetSQL_ThirdPartyDocumentLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Turns the numeric ID into " WHERE [ID] = id" and hands it to the string overload. For
    ''' example, 42 becomes " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetThirdPartyDocumentLine(ByVal lThirdPartyDocumentLineID As Int64, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ThirdPartyDocumentLine
        GetThirdPartyDocumentLine = New LANTAVIA.Entities.cls_ThirdPartyDocumentLine
        Try
            ' The first argument is a String here, so this call resolves to the search-clause
            ' overload rather than back to this one.
            GetThirdPartyDocumentLine = GetThirdPartyDocumentLine(" WHERE [ID] = " & lThirdPartyDocumentLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first row matched by the clause. When several rows match, only row 0 is used,
    ''' because Populate_ThirdPartyDocumentLine is called with its default index. When nothing
    ''' matches, a default entity comes back.
    ''' </summary>
    Public Shared Function GetThirdPartyDocumentLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_ThirdPartyDocumentLine
        GetThirdPartyDocumentLine = New LANTAVIA.Entities.cls_ThirdPartyDocumentLine
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ThirdPartyDocumentLine(typConnection, sSearchClause)
            GetThirdPartyDocumentLine = Populate_ThirdPartyDocumentLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when another row has the same ProductNumber and a different ID. When
    ''' editing a row, the caller passes that row's ID as lExceptID so the row does not count
    ''' against itself. The default of 0 excludes no real row unless one has ID 0.
    ''' </summary>
    Public Shared Function IsExist_ThirdPartyDocumentLine(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Int64 = 0) As Boolean
        IsExist_ThirdPartyDocumentLine = False
        Try
            Dim sSQL As String = ""
            ' For sCode "A1" and lExceptID 12, the condition is " WHERE [ProductNumber] = " plus
            ' Str2SQL("A1") plus " AND [ID] <> 12".
            sSQL = GetSQL_ThirdPartyDocumentLine(typConnection, " WHERE [ProductNumber] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Function returns the current value, which is still False, so an error
                    ' and an empty result look the same to the caller.
                    Exit Function
                Case TrueFalseErrorType.False
                    ' A non-empty dataset means at least one other line already uses this code.
                    Return True
                Case TrueFalseErrorType.True
                    Exit Function
                Case Else
                    Exit Function
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return IsExist_ThirdPartyDocumentLine
    End Function
    ''' <summary>
    ''' Saves every line of the document, stamping each with the document's ID. Lines with an ID
    ''' above zero are updated and all others are inserted. The method stops at the first failed
    ''' statement and returns False, and it issues no rollback, so statements that already ran are
    ''' left to the surrounding transaction.
    ''' </summary>
    Public Shared Function SaveThirdPartyDocumentLines(ByVal typThirdPartyDocument As LANTAVIA.Entities.cls_ThirdPartyDocument, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim sSQL As String = ""
            ' An empty statement is executed first as a check on the connector. If it fails, no
            ' line is touched.
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = False Then
                Return False
            End If

            ' A document whose line list is Nothing reports False, even though nothing failed to
            ' save.
            If typThirdPartyDocument.ThirdPartyDocumentLines Is Nothing Then
                Return False
            End If

            For i As Int32 = 0 To typThirdPartyDocument.ThirdPartyDocumentLines.Count - 1
                Dim typThirdPartyDocumentLine As LANTAVIA.Entities.cls_ThirdPartyDocumentLine = typThirdPartyDocument.ThirdPartyDocumentLines(i)
                ' This sets the parent key on the same object that the list's Item(i) returns
                ' below, so the generated SQL carries the document's ID.
                typThirdPartyDocumentLine.ThirdPartyDocumentID = typThirdPartyDocument.ID
                If typThirdPartyDocumentLine.ID > 0 Then
                    sSQL = GetSQL_Update_ThirdPartyDocumentLine(typThirdPartyDocument.ThirdPartyDocumentLines.Item(i), typConnection) & vbCrLf & vbCrLf
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then
                        Return False
                    End If
                Else
                    sSQL = GetSQL_Insert_ThirdPartyDocumentLine(typThirdPartyDocument.ThirdPartyDocumentLines.Item(i), typConnection) & vbCrLf & vbCrLf
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then
                        Return False
                    End If
                    ' The new identity is read immediately after the insert, so the entity carries
                    ' its database ID and a later save updates it rather than inserting it again.
                    typThirdPartyDocumentLine.ID = typConnection.dbcConnector.Identity()
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' With an empty list, the result is that of the initial empty execution. After a caught
        ' exception, it is the last execution's result.
        Return bResult
    End Function
End Class
