' Checks a loaded creditor-invoice import table before it is saved. Each row's code columns are
' matched to database IDs through cached DataViews, and its date and amount text is parsed into
' underscore-named working columns. Any problems are appended to the row's error-description
' column. The method relies on shared class state: the imported table, the connection, the lookup
' views, the valid and problem row counters and the first-error row index. Every row must also
' repeat the first row's creditor code, invoice date, gross and nett.
Imports LANTAVIA.Enums
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports DBStructure.DBFields
Imports System.Data.SqlClient
Imports System.Drawing
Imports DBConnector
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Partial Public Class clsImport
    Implements IDisposable


#Region "Process sort data (preview)"

    ' Revision:************************************************************************************
    ' CAB:        ???                                                            Date: 08-12-2021
    ' Comments:   Migrate 'Import Creditor Invoice' & 'Import Journals'
    '             into Import Utility 
    ' Revision:************************************************************************************

    Private Function ProcessCreditorInvoiceImportData() As Boolean
        ' Any exception goes to the connection's error handler, and the function then returns the
        ' False it was given at the start.
        Try
            ' These hold the header values taken from the first row, which every later row is
            ' compared against.
            Dim lastInvoice As String = ""
            Dim lastInvoiceDate As DateTime
            Dim lastGross As Decimal
            Dim lastNett As Decimal
            Dim dtParsedDate As Date

            ProcessCreditorInvoiceImportData = False

            ' The counters restart on each run, and their sum being zero is how the loop
            ' recognises its first row.
            _lValidRows = 0
            _lProblemRows = 0

            '' Get views with data for imported columns with codes
            If _dtvCreditor Is Nothing Then
                ' Each lookup view is loaded only while its field is Nothing, so later runs reuse
                ' it and only change its RowFilter per row.
                _dtvCreditor = _typConnection.dbcConnector.GetDataView("SELECT ID, Code, Name FROM Creditor")
            End If

            If _dtvGLLocation Is Nothing Then
                _dtvGLLocation = _typConnection.dbcConnector.GetDataView("SELECT ID, Code, Description FROM FMS_GL_Location")
            End If

            If _dtvGLAccount Is Nothing Then
                ' A LEFT JOIN keeps GL accounts that have no FMS_Account row; their AccountName
                ' comes back null.
                _dtvGLAccount = _typConnection.dbcConnector.GetDataView("SELECT GLAcc.ID, GL_AccountNo, AccountName FROM FMS_GL_Account GLAcc LEFT JOIN FMS_Account Acc ON Acc.ID = GLAcc.AccountID")
            End If

            If _dtvParamBASCategory Is Nothing Then
                _dtvParamBASCategory = _typConnection.dbcConnector.GetDataView("SELECT ID, Code, Description FROM Param WHERE Param = 'BAS_CATEGORY'")
            End If

            '' Get view wih data for tax code, as tax code has Linked Value (Tax Percentage)
            If _dtvParamTaxCode Is Nothing Then
                ' NumField1 carries the tax percentage linked to each tax code.
                _dtvParamTaxCode = _typConnection.dbcConnector.GetDataView("SELECT ID, Code, Description, NumField1 FROM Param WHERE Param = 'TAX'")
            End If

            '' Get defaults for creditor invoices
            If _typDefaultCreditorInvoice Is Nothing Then
                _typDefaultCreditorInvoice = New clsDefaultValueVar(_typConnection, "CREDITOR_INVOICE")
            End If

            ' Each flag is true only when the stored default, read as a number, equals the ID of
            ' the Yes option.
            _bShowTaxInclusive = Val(_typDefaultCreditorInvoice.GetValue("SHOW_TAXINCLUSIVE", EnumReturnValue._Value)) = clsYesNoVar.GetValue(_typConnection, YesNoType._Yes, ReturnTypes.ID)
            _bAutoInvoice = Val(_typDefaultCreditorInvoice.GetValue("AUTO_CREDITORINVOICENO", EnumReturnValue._Value)) = clsYesNoVar.GetValue(_typConnection, YesNoType._Yes, ReturnTypes.ID)

            ' The progress range is the row count, matched by one ProgressIncrement per row at the
            ' end of the loop.
            ProgressReset(_dtImportedData.Rows.Count)

            ' This width is used to left-pad location codes with zeros; for example, a width of 3
            ' turns "7" into "007" before the lookup.
            Dim GL_Format As Integer = Convert.ToInt32(clsParamVar.GetNumericValue(_typConnection, "GL_FORMATS", ReturnTypes.Code, "GL_FORMAT", ReturnTypes.NumField1, False, False))

            For Each row As DataRow In _dtImportedData.Rows
                Dim dNumber As Decimal = 0.0

                ' The error text is cleared first so that a rerun re-evaluates each row from
                ' scratch.
                row(_sErrDescColumnName) = ""

                ' Exactly one match is required, so both an unknown code and a duplicated code
                ' report "not matched".
                _dtvCreditor.RowFilter = " Code = " & _typConnection.dbcConnector.Str2RowFilter(CStr(row("CR Code")))
                If _dtvCreditor.Count = 1 Then
                    row("_CreditorID_") = _dtvCreditor.Item(0)("ID")
                Else
                    AppendErrorDescColumn(row, "Creditor code '" & row("CR Code") & "' not matched")
                End If

                ' Both patterns are day-first, and the second allows single-digit day and month.
                ' Due Date below is given only the two-digit pattern.
                If ParseDate(CStr(row("Invoice Date")), dtParsedDate, {"dd/MM/yyyy", "d/M/yyyy"}) Then
                    row("_InvoiceDate_") = dtParsedDate
                Else
                    AppendErrorDescColumn(row, "Invoice Date '" & row("Invoice Date") & "' not parsed")
                End If

                '' Optional column
                If _dtImportedData.Columns.Contains("Due Date") AndAlso row("Due Date").ToString() <> "" Then
                    If ParseDate(CStr(row("Due Date")), dtParsedDate, {"dd/MM/yyyy"}) Then
                        row("_DueDate_") = dtParsedDate
                    Else
                        AppendErrorDescColumn(row, "Invoice Due Date '" & row("Due Date") & "' not parsed")
                    End If
                End If

                If _dtImportedData.Columns.Contains("BAS Category") AndAlso (row("BAS Category").ToString() <> "") Then
                    _dtvParamBASCategory.RowFilter = " Code = " & _typConnection.dbcConnector.Str2RowFilter(row("BAS Category").ToString().Trim())
                    If _dtvParamBASCategory.Count = 1 Then
                        row("_BASCategoryID_") = _dtvParamBASCategory.Item(0)("ID")
                    Else
                        AppendErrorDescColumn(row, "BAS Category '" & row("BAS Category") & "' not matched")
                    End If
                Else
                    ' A missing or blank BAS category is stored as 0 instead of being reported as
                    ' an error.
                    row("_BASCategoryID_") = 0
                End If

                '' Parse Gross amount
                If _dtImportedData.Columns.Contains("Gross") Then
                    ' A parse failure records an error; a missing column sets the amount to 0. Tax
                    ' follows the same rule.
                    If Decimal.TryParse(row("Gross"), dNumber) Then
                        row("_Gross_") = dNumber
                    Else
                        AppendErrorDescColumn(row, "Gross value '" & row("Gross") & "' not parsed")
                    End If
                Else
                    row("_Gross_") = 0
                End If

                '' Parse Nett amount
                If _dtImportedData.Columns.Contains("Nett") Then
                    If Decimal.TryParse(row("Nett"), dNumber) Then
                        row("_Nett_") = dNumber
                    Else
                        AppendErrorDescColumn(row, "Nett value '" & row("Nett") & "' not parsed")
                    End If
                Else
                    row("_Nett_") = 0
                End If

                '' Parse Tax amount
                If _dtImportedData.Columns.Contains("Tax") Then
                    If Decimal.TryParse(row("Tax"), dNumber) Then
                        row("_Tax_") = dNumber
                    Else
                        AppendErrorDescColumn(row, "Tax value '" & row("Tax") & "' not parsed")
                    End If
                Else
                    row("_Tax_") = 0
                End If

                '' Parse Discount amount
                If _dtImportedData.Columns.Contains("Discount") Then
                    ' Unlike Gross, Nett and Tax, a Discount that fails to parse adds no error and
                    ' leaves _Discount_ unset.
                    If Decimal.TryParse(row("Discount"), dNumber) Then
                        row("_Discount_") = dNumber
                    End If
                Else
                    row("_Discount_") = 0
                End If

                If _dtImportedData.Columns.Contains("Location") AndAlso (row("Location").ToString() <> "") Then
                    ' The location text is trimmed and zero-padded to the GL format width before
                    ' it is compared with stored codes.
                    _dtvGLLocation.RowFilter = " Code = " & _typConnection.dbcConnector.Str2RowFilter(row("Location").ToString().Trim().PadLeft(GL_Format, "0"c))
                    If _dtvGLLocation.Count = 1 Then
                        row("_GLLocationID_") = _dtvGLLocation.Item(0)("ID")
                    Else
                        AppendErrorDescColumn(row, "GL Location '" & row("Location") & "' not matched")
                    End If
                Else
                    row("_GLLocationID_") = 0
                End If

                If _dtImportedData.Columns.Contains("Account No") AndAlso (row("Account No").ToString() <> "") Then
                    _dtvGLAccount.RowFilter = " GL_AccountNo = " & _typConnection.dbcConnector.Str2RowFilter(row("Account No").ToString().Trim)
                    If _dtvGLAccount.Count = 1 Then
                        ' A matched account also copies its AccountName into the row, and that
                        ' name may be null because of the LEFT JOIN.
                        row("_GLAccountID_") = _dtvGLAccount.Item(0)("ID")
                        row("_AccountName_") = _dtvGLAccount.Item(0)("AccountName")
                    Else
                        AppendErrorDescColumn(row, "GL Account No '" & row("Account No") & "' not matched")
                    End If
                Else
                    row("_GLAccountID_") = 0
                End If

                '' Set line values
                If _bShowTaxInclusive Then
                    '' Parse Tax inclusive amount
                    If _dtImportedData.Columns.Contains("Tax Incl Amount") Then
                        ' The tax-inclusive amount and tax code are read only when the
                        ' tax-inclusive default is on. Otherwise _LineInclTaxAmt_, _TaxCodeID_ and
                        ' _TaxPerc_ are not written. A parse failure here is silent.
                        If Decimal.TryParse(row("Tax Incl Amount"), dNumber) Then
                            row("_LineInclTaxAmt_") = dNumber
                        End If
                    Else
                        row("_LineInclTaxAmt_") = 0
                    End If
                    If _dtImportedData.Columns.Contains("Tax Code") AndAlso (row("Tax Code").ToString() <> "") Then
                        _dtvParamTaxCode.RowFilter = " Code = " & _typConnection.dbcConnector.Str2RowFilter(row("Tax Code").ToString().Trim)
                        If _dtvParamTaxCode.Count = 1 Then
                            ' The percentage is copied along with the ID so the row carries
                            ' everything needed to work out the tax-inclusive figures by rate.
                            row("_TaxCodeID_") = _dtvParamTaxCode.Item(0)("ID")
                            '' Store Tax Percentage stored in NumField1, otherwise calculation can't be made for tax inlcusive update by rate
                            row("_TaxPerc_") = _dtvParamTaxCode.Item(0)("Numfield1")
                        Else
                            AppendErrorDescColumn(row, "Tax Code '" & row("Tax Code") & "' not matched")
                        End If
                    Else
                        ' A blank or missing tax code gives ID 0 and rate 0.
                        row("_TaxCodeID_") = 0
                        row("_TaxPerc_") = 0
                    End If
                End If

                '' Parse line Account amount
                If _dtImportedData.Columns.Contains("Line Amount") Then
                    ' As with Discount, an unparsable Line Amount adds no error and leaves the
                    ' column unset.
                    If Decimal.TryParse(row("Line Amount"), dNumber) Then
                        row("_LineAmount_") = dNumber
                    End If
                Else
                    row("_LineAmount_") = 0
                End If

                '' Check consistency with static col values.
                If (_lValidRows + _lProblemRows) = 0 Then
                    ' The first row sets the reference values whether or not it has errors. A null
                    ' date becomes Nothing, the default DateTime, and a null amount becomes 0.
                    lastInvoice = CStr(row("CR Code"))
                    lastInvoiceDate = If(IsDBNull(row("_InvoiceDate_")), Nothing, CDate(row("_InvoiceDate_")))
                    lastGross = If(IsDBNull(row("_Gross_")), 0D, CDec(row("_Gross_")))
                    lastNett = If(IsDBNull(row("_Nett_")), 0D, CDec(row("_Nett_")))
                Else
                    ' Only rows without an earlier error are checked, so a row shows either its
                    ' own parse messages or this header message. For example, if the first row has
                    ' Gross 110 and a later clean row has Gross 100, the later row gets "Header
                    ' fields do not match".
                    If (row(_sErrDescColumnName).ToString() = "") AndAlso
                        (
                            (lastInvoice <> row("CR Code")) Or
                            (lastInvoiceDate <> row("_InvoiceDate_")) Or
                            (lastGross <> row("_Gross_")) Or
                            (lastNett <> row("_Nett_"))
                        ) Then
                        AppendErrorDescColumn(row, "Header fields do not match")
                    End If
                End If

                ' Each row is counted exactly once, as either valid or problem, so the two
                ' counters together equal the number of rows processed.
                If row(_sErrDescColumnName).ToString = "" Then
                    _lValidRows += 1

                Else
                    _lProblemRows += 1
                    ' Only the first error row is recorded while the index is still -1. This
                    ' method does not reset it, so a value left from an earlier run is kept.
                    If _lFirstRowIndexWithError = -1 Then
                        _lFirstRowIndexWithError = _dtImportedData.Rows.IndexOf(row)
                    End If
                End If

                ProgressIncrement()
            Next

            ' The result is True only with no problem rows and at least one valid row. For
            ' example, 5 rows with 1 error gives False, and an empty table also gives False.
            ProcessCreditorInvoiceImportData = (_lProblemRows = 0) And (_lValidRows > 0)

        Catch ex As Exception
            ' The handler receives this method's name, and the function then returns False.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

End Class
