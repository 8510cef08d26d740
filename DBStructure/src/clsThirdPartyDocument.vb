' Maps rows of the ThirdPartyDocument table to cls_ThirdPartyDocument objects and back. It builds
' literal SQL text and runs it through the connector held by the IConnectionVars argument. Reads
' go from GetThirdPartyDocument to GetSQL_ThirdPartyDocument, then to the connector's GetDataSet,
' then to Populate_ThirdPartyDocument, which copies one row into a new object. Writes go through
' InsertThirdPartyDocument or UpdateThirdPartyDocument, which open a transaction unless the caller
' owns one, run the header statement, save the document's lines through clsThirdPartyDocumentLine,
' and then commit or roll back. Failures are reported through the connection's handler instead of
' being thrown, so callers see a default object, a logging statement, or False.
Imports System.IO
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Holds only shared functions and no state of its own, so each call depends only on its arguments
''' and on the connector and handler carried by typConnection.
''' </summary>
Public Class clsThirdPartyDocument
    ''' <summary>
    ''' Returns a new object filled from row iRow of the first table. If the dataset is empty or the
    ''' connector reports an error, the object keeps its default values, so a caller tells "not
    ''' found" from a loaded record by fields such as ID. An exception part way through leaves the
    ''' fields set before it in place, and that partial object is still returned.
    ''' </summary>
    Public Shared Function Populate_ThirdPartyDocument(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As cls_ThirdPartyDocument
        Dim typThirdPartyDocument As New cls_ThirdPartyDocument
        Try
            ' DatasetIsEmpty gives a three-state result. Only the error and not-empty cases have
            ' branches, so a query that matched no rows falls through and yields the default
            ' object without any report.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorisTrue
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' The default iRow of 0 is what GetThirdPartyDocument passes, so only the
                    ' first matching row is ever mapped there. An iRow past the last row throws
                    ' before any field is set, and the Catch reports it.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' ID, numeric and flag columns are assigned directly with late-bound
                        ' conversion, so a DBNull in any of them throws and stops the mapping at
                        ' that column.
                        typThirdPartyDocument.ID = .Item("ID")
                        typThirdPartyDocument.DocumentStorageCatID = .Item("DocumentStorageCatID")
                        ' Text columns go through ToString, so a DBNull becomes an empty string
                        ' instead of failing the assignment.
                        typThirdPartyDocument.InvoiceNumber = .Item("InvoiceNumber").ToString
                        ' Dates are assigned only when not null; a null date leaves the object's
                        ' own default for that property.
                        If Not IsDBNull(.Item("InvoiceDate")) Then typThirdPartyDocument.InvoiceDate = .Item("InvoiceDate")
                        typThirdPartyDocument.OurDocReferenceType = .Item("OurDocReferenceType")
                        typThirdPartyDocument.OurDocReferenceID = .Item("OurDocReferenceID")
                        typThirdPartyDocument.OurDebtorID = .Item("OurDebtorID")
                        typThirdPartyDocument.Warehouse = .Item("Warehouse").ToString
                        typThirdPartyDocument.BillToAccount = .Item("BillToAccount").ToString
                        typThirdPartyDocument.Carrier = .Item("Carrier").ToString
                        typThirdPartyDocument.OrderNumber = .Item("OrderNumber").ToString
                        typThirdPartyDocument.SalesRep = .Item("SalesRep").ToString
                        typThirdPartyDocument.PaymentTerms = .Item("PaymentTerms").ToString
                        typThirdPartyDocument.DueDateText = .Item("DueDateText").ToString
                        typThirdPartyDocument.BillToName = .Item("BillToName").ToString
                        typThirdPartyDocument.BillToAddressID = .Item("BillToAddressID")
                        typThirdPartyDocument.BillToContactName = .Item("BillToContactName").ToString
                        typThirdPartyDocument.BillToTelephoneNo = .Item("BillToTelephoneNo").ToString
                        typThirdPartyDocument.DestinationName = .Item("DestinationName").ToString
                        typThirdPartyDocument.DestinationAddressID = .Item("DestinationAddressID")
                        typThirdPartyDocument.HeaderNote = .Item("HeaderNote").ToString
                        typThirdPartyDocument.FooterNote = .Item("FooterNote").ToString
                        typThirdPartyDocument.CreatePDF = .Item("CreatePDF")
                        typThirdPartyDocument.LinkedToDocReference = .Item("LinkedToDocReference")
                        typThirdPartyDocument.Currency = .Item("Currency").ToString
                        typThirdPartyDocument.DiscountPercent = .Item("DiscountPercent")
                        typThirdPartyDocument.DiscountTotal = .Item("DiscountTotal")
                        typThirdPartyDocument.SubTotal = .Item("SubTotal")
                        typThirdPartyDocument.TaxTotal = .Item("TaxTotal")
                        typThirdPartyDocument.TotalAmount = .Item("TotalAmount")
                        typThirdPartyDocument.Active = .Item("Active")
                        ' LastUpdated and DateCreated use the same null guard as InvoiceDate, so
                        ' nullable date columns never reach a direct conversion.
                        If Not IsDBNull(.Item("LastUpdated")) Then typThirdPartyDocument.LastUpdated = .Item("LastUpdated")
                        If Not IsDBNull(.Item("DateCreated")) Then typThirdPartyDocument.DateCreated = .Item("DateCreated")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after errors as well, so the caller receives an object in every case and must
        ' inspect it rather than test for Nothing.
        Return typThirdPartyDocument
    End Function

    ''' <summary>
    ''' Writes the header row and then its lines as one unit. With bWithinTransaction False, this
    ''' method begins, commits or rolls back on its own. With True, it leaves all of that to the
    ''' caller, who must already have begun a transaction on the same connector and must roll back
    ''' on a False return.
    ''' </summary>
    Public Shared Function UpdateThirdPartyDocument(typThirdPartyDocument As cls_ThirdPartyDocument, typConnection As IConnectionVars, Optional bWithinTransaction As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()
            ' The builder returns an empty string after reporting when InvoiceNumber is empty, and
            ' the statement is passed on as returned. ExecTransaction's result then decides
            ' whether the lines are saved.
            sSQL = GetSQL_Update_ThirdPartyDocument(typThirdPartyDocument, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Lines are saved only after the header statement succeeds and inside the same
            ' transaction. When this method owns the transaction, a line failure therefore also
            ' undoes the header change.
            If bResult Then bResult = clsThirdPartyDocumentLine.SaveThirdPartyDocumentLines(typThirdPartyDocument, typConnection)

            If Not bWithinTransaction Then
                ' The commit result overwrites bResult, so a failed commit is handled like any
                ' earlier failure and leads to the rollback and report below.
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' Reports the exception stored on the connector, because ExecTransaction and
                    ' CommitTransaction signal failure by a Boolean rather than by throwing.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' As in the insert path, bResult is reset here, so an exception thrown after a
            ' successful step returns False.
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Saves both addresses, inserts the header, captures its new ID and saves the lines, in that
    ''' order and in one transaction unless the caller already owns one. On success, the object
    ''' passed in carries the new document ID and both address IDs.
    ''' </summary>
    Public Shared Function InsertThirdPartyDocument(typThirdPartyDocument As cls_ThirdPartyDocument, typConnection As IConnectionVars, Optional bWithinTransaction As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The transaction is begun before the address saves, so they are rolled back together
            ' with the header when a later step fails and this method owns the transaction.
            If Not bWithinTransaction Then typConnection.dbcConnector.BeginTransaction()

            ' The IDs returned by SaveAddress replace the object's address IDs before the SQL is
            ' built, because the INSERT writes BillToAddressID and DestinationAddressID from these
            ' properties. Building the SQL first would store the previous IDs.
            typThirdPartyDocument.BillToAddressID = clsAddress.SaveAddress(typThirdPartyDocument.BillToAddress, typConnection)
            typThirdPartyDocument.DestinationAddressID = clsAddress.SaveAddress(typThirdPartyDocument.DestinationAddress, typConnection)

            sSQL = GetSQL_Insert_ThirdPartyDocument(typThirdPartyDocument, typConnection)

            ' An empty statement is turned into an exception so that the Catch below rolls back
            ' the address saves (when this method owns the transaction). The message names the
            ' invoice and order numbers for the log.
            If sSQL.Trim = "" Then Throw New System.Exception("Cannot Insert Thirdparty Document Inv:" & typThirdPartyDocument.InvoiceNumber & " Ord:" & typThirdPartyDocument.OrderNumber)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Identity is read right after the INSERT on the same connector. It is stored on the
            ' object before the line save, so that call sees the new header ID.
            If bResult Then typThirdPartyDocument.ID = typConnection.dbcConnector.Identity

            If bResult Then bResult = clsThirdPartyDocumentLine.SaveThirdPartyDocumentLines(typThirdPartyDocument, typConnection)

            If Not bWithinTransaction Then
                ' As in the update path, a failed commit sets bResult to False and falls into the
                ' rollback branch.
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' The connector's stored error is cleared after it has been reported here; the
                    ' update path does not clear it.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            ' The rollback runs only when this method began the transaction; otherwise the caller
            ' owns the undo and learns of the failure from the False return.
            If Not bWithinTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Builds a literal INSERT with the values inlined. Text and dates pass through the connector's
    ''' Str2SQL and Date2SQL, IDs and flags are concatenated as they stand, and amounts are
    ''' formatted with InvariantCulture. The column list and the VALUES list match only by position,
    ''' so a new column must be added at the same place in both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ThirdPartyDocument(typThirdPartyDocument As cls_ThirdPartyDocument, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typThirdPartyDocument
                sSQL = " INSERT INTO [ThirdPartyDocument] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [DocumentStorageCatID] "
                sSQL = sSQL & ", [InvoiceNumber] "
                sSQL = sSQL & ", [InvoiceDate] "
                sSQL = sSQL & ", [OurDocReferenceType] "
                sSQL = sSQL & ", [OurDocReferenceID] "
                sSQL = sSQL & ", [OurDebtorID] "
                sSQL = sSQL & ", [Warehouse] "
                sSQL = sSQL & ", [BillToAccount] "
                sSQL = sSQL & ", [Carrier] "
                sSQL = sSQL & ", [OrderNumber] "
                sSQL = sSQL & ", [SalesRep] "
                sSQL = sSQL & ", [PaymentTerms] "
                sSQL = sSQL & ", [DueDateText] "
                sSQL = sSQL & ", [BillToName] "
                sSQL = sSQL & ", [BillToAddressID] "
                sSQL = sSQL & ", [BillToContactName] "
                sSQL = sSQL & ", [BillToTelephoneNo] "
                sSQL = sSQL & ", [DestinationName] "
                sSQL = sSQL & ", [DestinationAddressID] "
                sSQL = sSQL & ", [HeaderNote] "
                sSQL = sSQL & ", [FooterNote] "
                sSQL = sSQL & ", [CreatePDF] "
                sSQL = sSQL & ", [LinkedToDocReference] "
                sSQL = sSQL & ", [Currency] "
                sSQL = sSQL & ", [DiscountPercent] "
                sSQL = sSQL & ", [DiscountTotal] "
                sSQL = sSQL & ", [SubTotal] "
                sSQL = sSQL & ", [TaxTotal] "
                sSQL = sSQL & ", [TotalAmount] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [DateCreated] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Values are joined with no separate quoting, so they rely on Str2SQL and Date2SQL
                ' for text and dates, and on numeric types for the rest.
                sSQL = sSQL & "  " & .DocumentStorageCatID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.InvoiceNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                sSQL = sSQL & ", " & .OurDocReferenceType
                sSQL = sSQL & ", " & .OurDocReferenceID
                sSQL = sSQL & ", " & .OurDebtorID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Warehouse)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.BillToAccount)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Carrier)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.OrderNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SalesRep)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PaymentTerms)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DueDateText)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.BillToName)
                sSQL = sSQL & ", " & .BillToAddressID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.BillToContactName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.BillToTelephoneNo)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                sSQL = sSQL & ", " & .DestinationAddressID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.HeaderNote)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.FooterNote)
                sSQL = sSQL & ", " & .CreatePDF
                sSQL = sSQL & ", " & .LinkedToDocReference
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Currency)
                ' InvariantCulture keeps the decimal separator a dot. For example, 12.5 under a
                ' culture that uses a comma would render as 12,5 and split into two values,
                ' shifting every later column.
                sSQL = sSQL & ", " & .DiscountPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .DiscountTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .SubTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .TaxTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .Active
                ' LastUpdated takes the database server's time from getdate() instead of any value
                ' on the object, while DateCreated below is taken from the object.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure, the method returns a statement that runs LogCriticalError with the
            ' method name instead of an empty string. A caller that executes the result therefore
            ' runs the logging procedure in place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Uses the same value formatting as the insert builder, but targets a single row by ID and
    ''' returns an empty string, after reporting, when InvoiceNumber is empty.
    ''' </summary>
    Public Shared Function GetSQL_Update_ThirdPartyDocument(typThirdPartyDocument As cls_ThirdPartyDocument, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typThirdPartyDocument
                ' The check compares with an empty string, so a value of only spaces passes and is
                ' written as it is.
                If .InvoiceNumber = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[InvoiceNumber] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [ThirdPartyDocument] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [DocumentStorageCatID] = " & .DocumentStorageCatID
                sSQL = sSQL & ", [InvoiceNumber] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNumber)
                sSQL = sSQL & ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                sSQL = sSQL & ", [OurDocReferenceType] = " & .OurDocReferenceType
                sSQL = sSQL & ", [OurDocReferenceID] = " & .OurDocReferenceID
                sSQL = sSQL & ", [OurDebtorID] = " & .OurDebtorID
                sSQL = sSQL & ", [Warehouse] = " & typConnection.dbcConnector.Str2SQL(.Warehouse)
                sSQL = sSQL & ", [BillToAccount] = " & typConnection.dbcConnector.Str2SQL(.BillToAccount)
                sSQL = sSQL & ", [Carrier] = " & typConnection.dbcConnector.Str2SQL(.Carrier)
                sSQL = sSQL & ", [OrderNumber] = " & typConnection.dbcConnector.Str2SQL(.OrderNumber)
                sSQL = sSQL & ", [SalesRep] = " & typConnection.dbcConnector.Str2SQL(.SalesRep)
                sSQL = sSQL & ", [PaymentTerms] = " & typConnection.dbcConnector.Str2SQL(.PaymentTerms)
                sSQL = sSQL & ", [DueDateText] = " & typConnection.dbcConnector.Str2SQL(.DueDateText)
                sSQL = sSQL & ", [BillToName] = " & typConnection.dbcConnector.Str2SQL(.BillToName)
                sSQL = sSQL & ", [BillToAddressID] = " & .BillToAddressID
                sSQL = sSQL & ", [BillToContactName] = " & typConnection.dbcConnector.Str2SQL(.BillToContactName)
                sSQL = sSQL & ", [BillToTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.BillToTelephoneNo)
                sSQL = sSQL & ", [DestinationName] = " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                sSQL = sSQL & ", [DestinationAddressID] = " & .DestinationAddressID
                sSQL = sSQL & ", [HeaderNote] = " & typConnection.dbcConnector.Str2SQL(.HeaderNote)
                sSQL = sSQL & ", [FooterNote] = " & typConnection.dbcConnector.Str2SQL(.FooterNote)
                sSQL = sSQL & ", [CreatePDF] = " & .CreatePDF
                sSQL = sSQL & ", [LinkedToDocReference] = " & .LinkedToDocReference
                sSQL = sSQL & ", [Currency] = " & typConnection.dbcConnector.Str2SQL(.Currency)
                sSQL = sSQL & ", [DiscountPercent] = " & .DiscountPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [DiscountTotal] = " & .DiscountTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [SubTotal] = " & .SubTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [TaxTotal] = " & .TaxTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [TotalAmount] = " & .TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [Active] = " & .Active
                ' LastUpdated is reset to server time on every update, whatever the object holds.
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                ' DateCreated is written back from the object. An object that was not loaded from
                ' the table, or whose date was null when loaded, writes its own default into this
                ' column.
                sSQL = sSQL & ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' The WHERE clause matches on ID alone, so the object must hold the ID read by
                ' Populate_ThirdPartyDocument or set by InsertThirdPartyDocument.
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only builds the DELETE by ID, and the caller runs it within whatever transaction it needs.
    ''' The statement touches the header table alone, not the saved lines or addresses.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThirdPartyDocument(typThirdPartyDocument As cls_ThirdPartyDocument, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [ThirdPartyDocument] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typThirdPartyDocument.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended right after FROM, so it must begin with a space and a clause such as
    ''' WHERE or ORDER BY. The empty default selects every row. Populate_ThirdPartyDocument reads
    ''' columns by name, so their order here is free, but each column it reads must be listed.
    ''' </summary>
    Public Shared Function GetSQL_ThirdPartyDocument(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [DocumentStorageCatID] "
            sSQL = sSQL & ", [InvoiceNumber] "
            sSQL = sSQL & ", [InvoiceDate] "
            sSQL = sSQL & ", [OurDocReferenceType] "
            sSQL = sSQL & ", [OurDocReferenceID] "
            sSQL = sSQL & ", [OurDebtorID] "
            sSQL = sSQL & ", [Warehouse] "
            sSQL = sSQL & ", [BillToAccount] "
            sSQL = sSQL & ", [Carrier] "
            sSQL = sSQL & ", [OrderNumber] "
            sSQL = sSQL & ", [SalesRep] "
            sSQL = sSQL & ", [PaymentTerms] "
            sSQL = sSQL & ", [DueDateText] "
            sSQL = sSQL & ", [BillToName] "
            sSQL = sSQL & ", [BillToAddressID] "
            sSQL = sSQL & ", [BillToContactName] "
            sSQL = sSQL & ", [BillToTelephoneNo] "
            sSQL = sSQL & ", [DestinationName] "
            sSQL = sSQL & ", [DestinationAddressID] "
            sSQL = sSQL & ", [HeaderNote] "
            sSQL = sSQL & ", [FooterNote] "
            sSQL = sSQL & ", [CreatePDF] "
            sSQL = sSQL & ", [LinkedToDocReference] "
            sSQL = sSQL & ", [Currency] "
            sSQL = sSQL & ", [DiscountPercent] "
            sSQL = sSQL & ", [DiscountTotal] "
            sSQL = sSQL & ", [SubTotal] "
            sSQL = sSQL & ", [TaxTotal] "
            sSQL = sSQL & ", [TotalAmount] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [DateCreated] "
            sSQL = sSQL & " FROM [ThirdPartyDocument] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' The ID overload builds a WHERE clause on ID and defers to the string overload. An unknown ID
    ''' yields a default object rather than Nothing.
    ''' </summary>
    Public Shared Function GetThirdPartyDocument(lThirdPartyDocumentID As Long, typConnection As IConnectionVars) As cls_ThirdPartyDocument
        Dim typThirdPartyDocument As New cls_ThirdPartyDocument
        Try
            typThirdPartyDocument = GetThirdPartyDocument(" WHERE [ID] = " & lThirdPartyDocumentID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typThirdPartyDocument
    End Function

    ''' <summary>
    ''' Only row 0 of the result is mapped, so a clause matching several rows returns the first one
    ''' in whatever order the database gives.
    ''' </summary>
    Public Shared Function GetThirdPartyDocument(sSearchClause As String, typConnection As IConnectionVars) As cls_ThirdPartyDocument
        Dim typThirdPartyDocument As New cls_ThirdPartyDocument
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ThirdPartyDocument(typConnection, sSearchClause)
            typThirdPartyDocument = clsThirdPartyDocument.Populate_ThirdPartyDocument(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typThirdPartyDocument

    End Function
    ''' <summary>
    ''' Returns True when a row other than lExceptID has the given InvoiceNumber. For example, while
    ''' editing record 42 with invoice A1, passing 42 makes only a different row with A1 count, so
    ''' the record does not clash with itself.
    ''' </summary>
    Public Shared Function IsExist_ThirdPartyDocument(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ThirdPartyDocument(typConnection, " WHERE [InvoiceNumber] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Maps the three-state result: rows found gives True, no rows gives False, and an
            ' error is reported and also gives False. From the return value alone, a caller cannot
            ' tell an error from "no duplicate".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.ErrorisTrue
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Renders the document as a PDF through a report object and confirms the file exists
    ''' afterwards. When no path is given, the path is built from the invoice number; for example,
    ''' invoice 1001 gives C:\Temp\TPI1001.pdf.
    ''' </summary>
    Public Shared Function ThirdPartyInvoicePDF(typThirdPartyDocument As cls_ThirdPartyDocument, typConnection As IConnectionVars, Optional sPathAndFileName As String = "") As Boolean
        Dim bResult As Boolean = True
        Try
            If sPathAndFileName = "" Then sPathAndFileName = "C:\Temp\TPI" & typThirdPartyDocument.InvoiceNumber & ".pdf"

            If File.Exists(sPathAndFileName) Then bResult = True

            Dim clsReports As New clsLANTAVIAForms(typConnection, Nothing, enumLANTAVIAFormsReportItem.WebUploadThirdPartyInvoice)
            ' The report selects the document by its ID, so the document must already be saved for
            ' the PDF to contain it.
            clsReports.Criteria("ID") = typThirdPartyDocument.ID
            clsReports.ReportDestination = enumLANTAVIAFormsOutputDestination.PdfFile
            clsReports.ReportFilename = sPathAndFileName
            ' The Finally disposes the report object even when Print throws. That exception then
            ' reaches the outer Catch, and the method returns False.
            Try
                clsReports.Print() 'Print
            Finally
                clsReports.Dispose()
            End Try

            'Ensure that they have been created.
            If Not File.Exists(sPathAndFileName) Then
                ' Success is judged by the file being present after printing rather than by
                ' anything Print returns, so a file left at the same path by an earlier run also
                ' passes this check.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Failed to create " & sPathAndFileName, MsgBoxStyle.Critical)
                bResult = False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

End Class
