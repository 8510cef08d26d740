' Static helpers for invoices, read and written through an IConnectionVars. The Get* readers build
' SQL text in private GetSQL_ builders, run it on the connection's dbcConnector and return a
' DataView; the GetDefault* methods return empty column layouts for the same kinds of grid. Other
' methods read the run type and record type from FMS_InvoiceHeader, set the printed, exported and
' cancelled state, and build a tax increment statement. Each public method catches its own
' exceptions and passes them to typConnection.chlHandler.Err_Handler, so callers get an empty
' view, zero, False or an empty string instead of an exception. The instance GetDetails serves
' AdvancedTextBox lookups and reports errors through the handler passed to it.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces

Partial Public Class clsInvoice
    Implements AdvancedTextBox.iGetDetails

#Region "Invoice Processing Methods"

#Region "GetDetails"

    ''' <summary>
    ''' Returns a view with the extra charge columns and no rows. The view is created before the
    ''' Try, so a partly built layout is still returned if a column add throws.
    ''' </summary>
    Public Shared Function GetDefaultExtraCharges(ByVal typConnection As IConnectionVars) As DataView

        Dim dvReturnObject As New DataView(New DataTable("Table"))

        Try
            Dim dcColumns As DataColumnCollection

            dcColumns = dvReturnObject.Table.Columns

            ' Columns are added in grid order, so their position and name are what consumers see.
            ' All amount columns are Decimal and all id columns are Long.
            dcColumns.Add("LineNo", GetType(String))
            dcColumns.Add("Code", GetType(String))
            dcColumns.Add("Description", GetType(String))
            dcColumns.Add("Qty", GetType(Decimal))
            dcColumns.Add("Price", GetType(Decimal))
            dcColumns.Add("PriceIncGST", GetType(Decimal))
            dcColumns.Add("LocalPrice", GetType(Decimal))
            dcColumns.Add("TaxCode", GetType(String))
            dcColumns.Add("TaxRate", GetType(Decimal))
            dcColumns.Add("TaxAmount", GetType(Decimal))
            dcColumns.Add("Total", GetType(Decimal))
            dcColumns.Add("LocalTotal", GetType(Decimal))
            dcColumns.Add("TaxID", GetType(Long))
            dcColumns.Add("CodeID", GetType(Long))
            dcColumns.Add("ID", GetType(Long))
            Dim typDataSet As New DataSet()
            ' The table is placed in a local DataSet only because gcmlFunction.SetDefault takes a
            ' DataSet. The view keeps its reference to the same table. A DataTable can belong to
            ' one DataSet only, which holds here because the table is new.
            typDataSet.Tables.Add(dvReturnObject.Table)

            gcmlFunction.SetDefault(typDataSet, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvReturnObject
    End Function

    ''' <summary>
    ''' Same layout as GetDefaultExtraCharges, except that Reference takes the place of Code and
    ''' there is no CodeID column.
    ''' </summary>
    Public Shared Function GetDefaultInvoiceLines(ByVal typConnection As IConnectionVars) As DataView

        Dim dvReturnObject As New DataView(New DataTable("Table"))

        Try
            Dim dcColumns As DataColumnCollection

            dcColumns = dvReturnObject.Table.Columns

            dcColumns.Add("LineNo", GetType(String))
            dcColumns.Add("Reference", GetType(String))
            dcColumns.Add("Description", GetType(String))
            dcColumns.Add("Qty", GetType(Decimal))
            dcColumns.Add("Price", GetType(Decimal))
            dcColumns.Add("PriceIncGST", GetType(Decimal))
            dcColumns.Add("LocalPrice", GetType(Decimal))
            dcColumns.Add("TaxCode", GetType(String))
            dcColumns.Add("TaxRate", GetType(Decimal))
            dcColumns.Add("TaxAmount", GetType(Decimal))
            dcColumns.Add("Total", GetType(Decimal))
            dcColumns.Add("LocalTotal", GetType(Decimal))
            dcColumns.Add("TaxID", GetType(Long))
            dcColumns.Add("ID", GetType(Long))
            Dim typDataSet As New DataSet()
            typDataSet.Tables.Add(dvReturnObject.Table)

            gcmlFunction.SetDefault(typDataSet, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvReturnObject
    End Function

    ''' <summary>
    ''' Empty GL distribution layout. The display columns come first and the two ID columns and
    ''' ForeignAmount come last.
    ''' </summary>
    Public Shared Function GetDefaultGLDistribution(ByVal typConnection As IConnectionVars) As DataView

        Dim dvReturnObject As New DataView(New DataTable("Table"))

        Try
            Dim dcColumns As DataColumnCollection

            dcColumns = dvReturnObject.Table.Columns

            dcColumns.Add("GL_Location", GetType(String))
            dcColumns.Add("GL_AcctNo", GetType(String))
            dcColumns.Add("GL_AcctName", GetType(String))
            dcColumns.Add("Description", GetType(String))
            dcColumns.Add("Amount", GetType(Decimal))
            dcColumns.Add("GL_LocationID", GetType(Long))
            dcColumns.Add("GL_AccountID", GetType(Long))
            dcColumns.Add("ForeignAmount", GetType(Decimal))

            Dim typDataSet As New DataSet()
            typDataSet.Tables.Add(dvReturnObject.Table)

            gcmlFunction.SetDefault(typDataSet, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvReturnObject
    End Function

    ''' <summary>
    ''' Reads the header first and then attaches its lines and distributions from their own classes.
    ''' </summary>
    Public Shared Function GetInvoiceDetail(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceHeader

        Dim typReturnObject As New cls_FMS_InvoiceHeader

        ' Zero-length arrays, not Nothing, so the returned object can still be iterated if the
        ' header lookup throws before the object is replaced.
        typReturnObject.InvoiceLines = New cls_FMS_InvoiceLines(-1) {}
        typReturnObject.InvoiceDistributions = New cls_FMS_InvoiceDistribution(-1) {}

        Try
            'First get Header Info
            typReturnObject = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            'Now get Invoice Lines and Distributions
            typReturnObject.InvoiceLines = clsInvoiceLines.GetInvoiceLines(lInvoiceID, typConnection)
            ' If this call throws, the object is returned with its header and lines set and with
            ' whatever InvoiceDistributions the header object carried.
            typReturnObject.InvoiceDistributions = clsInvoiceDistribution.GetInvoiceDistributions(lInvoiceID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnObject
    End Function

    ''' <summary>
    ''' Returns the manual item lines (FlagField3 = 0) ordered by LineID. If the builder fails and
    ''' returns "", no query runs and the empty view is returned.
    ''' </summary>
    Public Shared Function GetInvoiceLines(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As DataView

        Dim dvReturnObject As New DataView(New DataTable("Table"))
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_GetManualInvoiceLines(lInvoiceID, typConnection)

            If strSQL <> "" Then
                dvReturnObject = typConnection.dbcConnector.GetDataView(strSQL)

                ' A view without a Table is taken as a failed query. The connector's last
                ' exception is reported, and that tableless view is still returned.
                If dvReturnObject.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvReturnObject
    End Function

    ''' <summary>
    ''' Runs the same query as GetInvoiceLines without the ORDER BY, so rows come back in whatever
    ''' order the database picks.
    ''' </summary>
    Public Shared Function GetSalesOrderInvoiceLines(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As DataView

        Dim dvReturnObject As New DataView(New DataTable("Table"))
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_GetSalesOrderInvoiceLines(lInvoiceID, typConnection)

            If strSQL <> "" Then
                dvReturnObject = typConnection.dbcConnector.GetDataView(strSQL)

                If dvReturnObject.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvReturnObject
    End Function

    ''' <summary>
    ''' Builds the SELECT and FROM first and the WHERE clause separately, then joins them with the
    ''' clause last, so a caller can append an ORDER BY.
    ''' </summary>
    Private Shared Function GetSQL_GetSalesOrderInvoiceLines(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As String

        Dim strReturnSQL As String = ""
        Dim strSQL As String = ""
        Dim strClause As String = ""

        Try
            strClause = " WHERE "
            strClause += " [InvoiceHeaderID] = " & lInvoiceID
            strClause += " AND "
            ' CInt(0) concatenates as "0". Only rows with flag 0 are selected; rows with flag 1
            ' are read by GetSQL_GetManualInvoiceExtraCharges.
            strClause += " IVL.[FlagField3] = " & CInt(0)

            strSQL += " SELECT "
            strSQL += "  IVL.[TextField4] AS [LineNo]"         'Line No
            strSQL += ", IVL.[TextField1] AS [Reference]"      'Item Code
            strSQL += ", IVL.[TextField2] AS [Description]"      'Item Desc
            strSQL += ", IVL.[TextField3] AS [UOMCode]"      'Item UOM
            strSQL += ", IVL.[NumField4] AS [Qty]"
            strSQL += ", IVL.[NumField5] AS [PricePreDiscount]"       'Price
            strSQL += ", IVL.[NumField6] AS [PriceDiscount]"       'Price
            ' Net unit price is computed in SQL, for example NumField5 100 minus NumField6 15
            ' gives a Price of 85.
            strSQL += ", (IVL.NumField5 - IVL.NumField6) AS [Price]"       'Price
            strSQL += ", IVL.[NumField2] AS [TaxAmount]"      'TaxAmount
            strSQL += ", IVL.[NumField3] AS [TotalExTax]"      'TotalExTax
            ' Total is tax plus the ex-tax total, for example 8.50 + 85.00 = 93.50. A NULL in
            ' either field makes the Total NULL under SQL arithmetic.
            strSQL += ", (IVL.NumField2 + IVL.NumField3) AS [Total]"      'Total
            strSQL += ", IVL.[NumField8] AS [TaxID]"      'TaxCode - Link to LANTAVIA Code
            strSQL += ", TXC.Code AS [TaxCode]"
            strSQL += ", IVL.ID"
            strSQL += " FROM "
            strSQL += " FMS_InvoiceLines IVL"
            ' LEFT JOIN keeps lines whose NumField8 matches no Param row; for those lines TaxCode
            ' is NULL.
            strSQL += " LEFT JOIN [Param] TXC on TXC.ID = IVL.Numfield8 "

            strReturnSQL = strSQL & strClause

        Catch ex As Exception
            ' An exception before the final assignment leaves strReturnSQL as "". Every caller
            ' checks for that before querying.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnSQL
    End Function

    ''' <summary>
    ''' Returns the extra charge rows (FlagField3 = 1) in the columns of
    ''' GetSQL_GetManualInvoiceExtraCharges. It handles an empty SQL string and a tableless view the
    ''' same way GetInvoiceLines does.
    ''' </summary>
    Public Shared Function GetExtraCharges(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As DataView

        Dim dvReturnObject As New DataView(New DataTable("Table"))
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_GetManualInvoiceExtraCharges(lInvoiceID, typConnection)

            If strSQL <> "" Then
                dvReturnObject = typConnection.dbcConnector.GetDataView(strSQL)

                If dvReturnObject.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvReturnObject
    End Function

    ''' <summary>
    ''' Only typInvoice.ID is used. There is no tableless-view check here, so the view from
    ''' GetDataView is returned as it comes. A Nothing typInvoice throws inside the builder and is
    ''' reported by the catch below.
    ''' </summary>
    Public Shared Function GetGLDistributions(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars) As DataView

        Dim dvReturnObject As New DataView(New DataTable("Table"))
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_GetManualInvoiceGLDistributions(typInvoice, typConnection)

            If strSQL <> "" Then
                dvReturnObject = typConnection.dbcConnector.GetDataView(strSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvReturnObject
    End Function

    ''' <summary>
    ''' Returns NumField10 of the header, or 0 when the query fails, the invoice is not found or the
    ''' field is empty.
    ''' </summary>
    Public Shared Function GetInvoiceRunTypeID(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As Long

        Dim lngReturnValue As Long = 0
        Dim strSQL As String = ""
        Dim typResultsDS As DataSet
        Dim typResults As LANTAVIA.Enums.TrueFalseErrorType

        Try
            ' TOP 1 limits the result to one row, so only Rows(0) is ever read.
            strSQL = "SELECT TOP 1 NumField10 FROM FMS_InvoiceHeader WHERE ID = " & lInvoiceID

            With typConnection.dbcConnector
                typResultsDS = .GetDataSet(strSQL)
                ' DatasetIsEmpty gives three outcomes: Error for a failed query, True for no rows,
                ' and False when at least one row came back.
                typResults = .DatasetIsEmpty(typResultsDS)

                If typResults = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                ElseIf typResults = LANTAVIA.Enums.TrueFalseErrorType.True Then
                    'No Errors, But no rows returned... Info should be available. Exit & continue processing
                ElseIf typResults = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    'We have data... Do it now
                    lngReturnValue = Val(typResultsDS.Tables(0).Rows(0)("NumField10").ToString)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lngReturnValue
    End Function

    ''' <summary>
    ''' Asks clsParamVar.GetEnum to resolve the id in the INVOICE_RECORD_TYPE list, using
    ''' ReturnTypes.Code and False, and casts the result to eInvoiceRecordType. The result stays 0
    ''' if that throws.
    ''' </summary>
    Public Shared Function GetInvoiceRecordType_ByTypeID(ByVal lInvoiceRecordTypeID As Long, ByVal typConnection As IConnectionVars) As eInvoiceRecordType

        Dim eReturnValue As eInvoiceRecordType = 0

        Try
            eReturnValue = CType(clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", lInvoiceRecordTypeID, ReturnTypes.Code, False), eInvoiceRecordType)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eReturnValue
    End Function

    ''' <summary>
    ''' Two-step lookup: it reads the header's Type_InvCred param id and then resolves it through
    ''' GetInvoiceRecordType_ByTypeID.
    ''' </summary>
    Public Shared Function GetInvoiceRecordType_ByInvoiceID(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As eInvoiceRecordType

        Dim eReturnValue As eInvoiceRecordType = 0
        Dim strSQL As String = ""
        Dim typResultsDS As DataSet = Nothing
        Dim typResults As LANTAVIA.Enums.TrueFalseErrorType
        Dim lngRecordTypeID As Long = 0

        Try
            ' Type_InvCred holds a param id, not the enum value itself; the conversion happens in
            ' the by-type-id method.
            strSQL = "SELECT TOP 1 Type_InvCred FROM FMS_InvoiceHeader WHERE ID = " & lInvoiceID

            With typConnection.dbcConnector
                typResultsDS = .GetDataSet(strSQL)
                typResults = .DatasetIsEmpty(typResultsDS)

                If typResults = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                ElseIf typResults = LANTAVIA.Enums.TrueFalseErrorType.True Then
                    'No Errors, But no rows returned... Info should be available. Exit & continue processing
                ElseIf typResults = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    'We have data... Do it now
                    lngRecordTypeID = Val(typResultsDS.Tables(0).Rows(0)("Type_InvCred").ToString)
                End If
            End With

            'if we don't have the InvoiceRecordTypeID we cannot get the actual Type
            If lngRecordTypeID = 0 Then Return eReturnValue

            ' Reached only with a non-zero id. A missing row, a NULL field or a query error all
            ' leave lngRecordTypeID at 0, and the method returns 0 before this line.
            eReturnValue = GetInvoiceRecordType_ByTypeID(lngRecordTypeID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eReturnValue
    End Function

    ''' <summary>
    ''' The statement comes from clsInvoiceHeader. A False from ExecSQL is reported but not
    ''' returned, so the caller cannot tell that the update failed.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lInvoiceID As Long, ByVal ynPrinted As YesNoType, ByVal typConnection As IConnectionVars)

        Try
            Dim strSQL As String = ""

            strSQL = clsInvoiceHeader.GetSQL_UpdatePrintedFlag(lInvoiceID, ynPrinted, typConnection)

            If typConnection.dbcConnector.ExecSQL(strSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only the dictionary keys are used; the string values are ignored. Each invoice gets its own
    ''' statement, and because the single-id overload catches its own errors, a failure on one id is
    ''' reported and the loop goes on.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lInvoiceIDs As Dictionary(Of Long, String), ByVal ynPrinted As YesNoType, ByVal typConnection As IConnectionVars)

        Try
            For Each lInvoiceID As Long In lInvoiceIDs.Keys
                Call UpdatePrintedFlag(lInvoiceID, ynPrinted, typConnection)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Single-invoice form: one statement from clsInvoiceHeader and one ExecSQL call, with failures
    ''' reported but not returned.
    ''' </summary>
    Public Shared Sub UpdateExportedFlag(ByVal lInvoiceID As Long, ByVal ynExported As YesNoType, ByVal typConnection As IConnectionVars)

        Try
            Dim strSQL As String = ""

            strSQL = clsInvoiceHeader.GetSQL_UpdateWasExportedFlag(lInvoiceID, ynExported, typConnection)

            If typConnection.dbcConnector.ExecSQL(strSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one statement for all the ids through the array overload of
    ''' GetSQL_UpdateWasExportedFlag, so they are updated in a single ExecSQL call.
    ''' </summary>
    Public Shared Sub UpdateExportedFlag(ByVal lInvoiceID() As Long, ByVal ynExported As YesNoType, ByVal typConnection As IConnectionVars)

        Try
            Dim strSQL As String = ""

            ' A Nothing or empty array returns before any SQL is built or run.
            If (lInvoiceID Is Nothing) OrElse (lInvoiceID.Length = 0) Then Exit Sub

            strSQL = clsInvoiceHeader.GetSQL_UpdateWasExportedFlag(lInvoiceID, ynExported, typConnection)

            If typConnection.dbcConnector.ExecSQL(strSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#End Region


    ''' <summary>
    ''' Resolves an invoice for an AdvancedTextBox by ID, by invoice number taken from sCode, or by
    ''' external reference (TextField13) taken from sDescription. It returns True only on a single
    ''' match, and then overwrites lID and sCode and clears sDescription. In every other case the
    ''' ByRef values are left as they were.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Dim strSQL As String
        Dim typResultsDS As DataSet
        Dim typResults As LANTAVIA.Enums.TrueFalseErrorType

        Try
            strSQL = ""
            strSQL += " SELECT "
            ' For non-ID searches, two rows are enough to show the match is not unique. For
            ' example, two invoices sharing a reference return 2 rows and the lookup fails.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then strSQL += "  TOP 2 "
            strSQL += "  [ID] "
            strSQL += "  , [InvoiceNo] "
            strSQL += "  ,[TextField13] AS Reference "
            strSQL += " FROM "
            strSQL += "   [FMS_InvoiceHeader] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                strSQL &= " WHERE [ID] = " & lID
            Else
                strSQL += " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        strSQL &= " [InvoiceNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.ExternalRef
                        strSQL &= " [TextField13] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            ' sSearch1 filters on InvoiceUpdated; the trailing comment calls it order status. It
            ' is appended with AND after whichever WHERE condition was written above.
            If sSearch1 <> "" Then
                strSQL &= " AND [InvoiceUpdated] = " & chlHandler.DatabaseObject.Str2SQL(sSearch1) 'order status
            End If

            ' Val ignores non-numeric text: "abc" gives 0 and adds no filter, while "12" adds
            ' CustID = 12.
            If Val(sSearch2) > 0 Then
                strSQL &= " AND CustID = " & Val(sSearch2)
            End If

            typResultsDS = chlHandler.DatabaseObject.GetDataSet(strSQL)
            typResults = chlHandler.DatabaseObject.DatasetIsEmpty(typResultsDS)

            Select Case typResults
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' An ambiguous match returns False without changing any ByRef argument.
                    If typResultsDS.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' Reference is selected but not returned. sDescription is cleared even
                        ' when it held the reference that was searched for.
                        sCode = typResultsDS.Tables(0).Rows(0)("InvoiceNo")
                        sDescription = ""
                        lID = typResultsDS.Tables(0).Rows(0)("ID")
                        Return True
                    End If
            End Select

        Catch ex As Exception
            ' Exceptions here are shown with Exclamation, unlike the Critical style the static
            ' methods use.
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Cancels an invoice by setting its status to Deleted and writing a cancel reason. It returns
    ''' the result of that update, held in bHasCredits, and returns False when a check blocks the
    ''' update or an error occurs.
    ''' </summary>
    Public Shared Function CancelInvoice(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional lCancelReasonID As Long = 0, Optional lExpectedStatusID As Long = 0) As Boolean
        Dim bHasCredits As Boolean = False
        Dim strSQL As String = ""
        Dim typResultsDS As DataSet
        Dim typResults As TrueFalseErrorType

        Try
            ' Looks for any credit note whose CreditNotesInvoiceID points at this invoice. Credit
            ' notes that are already Deleted are excluded, so only live credit notes block the
            ' cancel.
            strSQL = "SELECT InvoiceNo FROM FMS_InvoiceHeader WHERE CreditNotesInvoiceID = " & lInvoiceID
            strSQL &= " AND StatusID <> " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.eDeleted, typConnection)

            typResultsDS = typConnection.dbcConnector.GetDataSet(strSQL)
            typResults = typConnection.dbcConnector.DatasetIsEmpty(typResultsDS)

            If typResults = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typResults = LANTAVIA.Enums.TrueFalseErrorType.False Then
                Dim sError As String = typResultsDS.Tables(0).Rows(0)("InvoiceNo").ToString
                typConnection.chlHandler.MLMsg_Handler("CancelInvoice_1", MsgBoxStyle.Exclamation, sError)
                Return False
            End If


            Dim typHeader As cls_FMS_InvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
            Dim lStatus As Long = typHeader.StatusID

            ' lExpectedStatusID 0 skips this check. Otherwise the caller can require the invoice
            ' to still be in a given status; for example, expected 3 while the header shows 4
            ' gives a message and False.
            If lExpectedStatusID <> lStatus And lExpectedStatusID > 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_27", MsgBoxStyle.Exclamation)
                Return False
            End If

            strSQL = " UPDATE [FMS_InvoiceHeader] "
            strSQL &= " SET [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.eDeleted, typConnection)

            ' When no reason is given, 0 is written to CancelReasonID.
            strSQL &= "   , [CancelReasonID] = " & lCancelReasonID
            strSQL &= " WHERE [ID] = " & lInvoiceID

            ' Inside a caller's transaction the statement runs through ExecTransaction on the
            ' shared connector; otherwise clsCommonFunctions.CompleteTransaction handles it alone.
            If bWithinTxn Then
                bHasCredits = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                bHasCredits = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bHasCredits
    End Function

    ''' <summary>
    ''' Builds, but does not run, an increment of TaxReported. Its text is meant to be executed with
    ''' the caller's other statements.
    ''' </summary>
    Public Shared Function GetSQL_AddTaxReportedAmount(ByVal lInvoiceID As Long, ByVal decTaxAmount As Decimal, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL += " UPDATE [FMS_InvoiceHeader] "
            ' InvariantCulture keeps "." as the decimal separator, so 12.5 is written as 12.5 even
            ' under a comma-decimal culture. A negative amount gives "+ -3.25" and lowers the
            ' total.
            strSQL += " SET [TaxReported] = [TaxReported] + " & decTaxAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += " WHERE [ID] = " & lInvoiceID

        Catch ex As Exception 'catch errors
            ' On failure the returned text is a LogCriticalError call carrying the method name
            ' instead of a partial UPDATE, so a caller that executes it logs the failure.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' The item lines of a manual invoice (FlagField3 = 0), as GetSQL_GetSalesOrderInvoiceLines.
    ''' </summary>
    Private Shared Function GetSQL_GetManualInvoiceLines(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As String
        ' Adds the ORDER BY after the WHERE clause, which the shared builder places at the end of
        ' its text.
        Return GetSQL_GetSalesOrderInvoiceLines(lInvoiceID, typConnection) & " ORDER BY IVL.[LineID] "
    End Function

    ''' <summary>
    ''' The extra charge lines of a manual invoice (FlagField3 = 1): description, amount before tax,
    ''' tax and total.
    ''' </summary>
    Private Shared Function GetSQL_GetManualInvoiceExtraCharges(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As String
        ' Extra charges take their description from Notes, not TextField2, and have no quantity or
        ' price columns; only the ex-tax total, the tax, the total and the tax id are returned.
        Dim strSQL As String = " SELECT IVL.[ID], IVL.[LineID], IVL.[Notes] AS [Description], IVL.[NumField3] AS [TotalExTax], IVL.[NumField2] AS [TaxAmount] "
        strSQL += ", (IVL.NumField2 + IVL.NumField3) AS [Total], IVL.[NumField8] AS [TaxID] "
        strSQL += " FROM FMS_InvoiceLines IVL "
        ' Flag 1 selects the extra charge rows of the same FMS_InvoiceLines table that holds the
        ' item lines.
        strSQL += " WHERE IVL.[InvoiceHeaderID] = " & lInvoiceID & " AND IVL.[FlagField3] = " & CInt(1)
        strSQL += " ORDER BY IVL.[LineID] "
        Return strSQL
    End Function

    ''' <summary>
    ''' The GL distribution of an invoice with the account numbers and names.
    ''' </summary>
    Private Shared Function GetSQL_GetManualInvoiceGLDistributions(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As IConnectionVars) As String
        ' The account number and name are reached through two LEFT JOINs, distribution to GL
        ' account to account, so a distribution with no matching account still appears with NULL
        ' AccountNo and AccountName. These names differ from the GL_AcctNo and GL_AcctName columns
        ' of GetDefaultGLDistribution.
        Dim strSQL As String = " SELECT DST.[ID], DST.[GL_AccountID], ACC.[AccountNo], ACC.[AccountName], DST.[GL_LocationID], DST.[Description], DST.[Amount], DST.[ForeignAmount], DST.[CurrencyID] "
        strSQL += " FROM [FMS_InvoiceDistribution] DST "
        strSQL += " LEFT JOIN [FMS_GL_Account] GLA ON GLA.[ID] = DST.[GL_AccountID] "
        strSQL += " LEFT JOIN [FMS_Account] ACC ON ACC.[ID] = GLA.[AccountID] "
        ' No try block here, so an error such as a Nothing typInvoice surfaces in
        ' GetGLDistributions, which reports it.
        strSQL += " WHERE DST.[InvoiceHeaderID] = " & typInvoice.ID
        Return strSQL
    End Function

End Class
