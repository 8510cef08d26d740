' Matches imported row values against loaded lookup tables and parameter mappings, writing the
' found ID into the row's working column or passing a message to AppendErrorDescColumn.
' TryMatchLookupDataGetID is the main path: it narrows candidates by the debtor or principal
' already matched on the same row, tries an exact key lookup, then a row filter, then an optional
' LIKE search, and accepts a single hit only. ReportErrorForColumn decides per column whether a
' failed match is reported, based on the import destination and the validation flags.
' TryMatchParamMapping resolves a value through the connection's parameter store.
' ProcessDuplicatedRecords flags pricing rows whose principal and product pair repeats within the
' imported table.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Enums
Imports LANTAVIA.Interfaces.Import
Imports LANTAVIA.Interfaces.Transactions
Imports CommonLibrary
Imports CommonLibrary.LogSystem
Imports System.Collections.Generic
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports Renci.SshNet

Partial Public Class clsImport

#Region "Load Internal Lookup data"

#End Region

#Region "Conversion Code"

    ''' <summary>
    ''' Returns True only when exactly one lookup row is found and its ID is written to the working
    ''' field. On zero or several hits it writes 0 and may report an error. When no lookup data is
    ''' loaded, the value may instead be copied or transformed directly, and the result is still
    ''' False.
    ''' </summary>
    Public Function TryMatchLookupDataGetID(ByRef typTemplateMap As TemplateMap, sMatchField As String, drRow As DataRow, typValidationVars As ValidationVars, Optional sMatchSecondField As String = "") As Boolean
#Region "Need to Match any entries that Exist"
        '=================================================================
        'Attempt to Match any existing records in 
        ' otherwise be Blank
        '=================================================================
        Dim sValue As String = ""
        ' Every early Exit Function below returns this False.
        TryMatchLookupDataGetID = False

        Try
            ' Cleared first and set True only once a non-blank value is about to be searched, so
            ' callers can tell a skipped lookup from a failed one.
            typValidationVars.bSearchedDirectLookup = False
            If typTemplateMap Is Nothing Then Exit Function
            If typTemplateMap.ColumnType Is Nothing Then Exit Function
            ' The row must already carry the working column, because every outcome below writes
            ' into it.
            If drRow.Table.Columns.Contains(typTemplateMap.ColumnType.WorkingFieldName) = False Then Exit Function

            'Get Parameter Match Value
            sValue = drRow.Item(typTemplateMap.InColumnName).ToString()

            Dim sFilter As String = ""
            Dim sAdditionalFilter As String = ""

            ' Blank input leaves the working field untouched and bSearchedDirectLookup False.
            If sValue.Trim = "" Then Exit Function
            typValidationVars.bSearchedDirectLookup = True

            'Debug 'TEMP'
            Select Case typTemplateMap.ColumnType.Type
                Case enumImportTemplateColumnType.ProdScanType_In
                    If sValue = "Serial Only" Then
                        clsCommonFunctions.DebugWriteline("Debug trap")
                    End If
            End Select

            Select Case typTemplateMap.ColumnType.Type
                ' Debtor columns search only entries shared by all debtors (DebtorID 0) or owned
                ' by the debtor already matched on this row. For example, DebtorID 42 gives " AND
                ' DebtorID IN(0,42)".
                Case enumImportTemplateColumnType.DebtorCode, enumImportTemplateColumnType.DebtorBranch, enumImportTemplateColumnType.DebtorCustomer
                    GetTemplateEntry(enumImportTemplateColumnType.DebtorCode, True)
                    Dim DebtorID = GetMatchedValueFromColumnType(drRow, enumImportTemplateColumnType.DebtorCode, True)
                    If DebtorID IsNot Nothing Then
                        sAdditionalFilter = " AND DebtorID IN(0," & CLng(DebtorID) & ")"
                    End If
                ' Principal columns demand an exact principal. Val turns a non-numeric ID into 0.
                Case enumImportTemplateColumnType.PrincipalCode, enumImportTemplateColumnType.PrincipalBranch, enumImportTemplateColumnType.PrincipalCustomer
                    GetTemplateEntry(enumImportTemplateColumnType.PrincipalCode, True)
                    Dim PrincipalID = GetMatchedValueFromColumnType(drRow, enumImportTemplateColumnType.PrincipalCode, True)
                    If PrincipalID IsNot Nothing Then
                        sAdditionalFilter = " AND PrincipalID = " & Val(PrincipalID.ToString())
                    End If

            End Select

            'Data may have not been loaded
            If typTemplateMap.ColumnType.LookupData Is Nothing Then
                'If data is not loaded and Lookup is defined
                If typTemplateMap.ColumnType.LookupQuery <> "" Then
                    ' A defined query with no loaded data means the lookup cannot run, so the row
                    ' gets an error and the field is not written.
                    AppendErrorDescColumn(drRow, typTemplateMap.Description & " '" & drRow.Item(typTemplateMap.InColumnName) & "'" & " No Lookup data loaded.")
                    Exit Function
                Else
                    'if it is a load from another column type with no lookup definition 
                    If typTemplateMap.ColumnType.WorkingFieldName = "" Then
                        ' With neither lookup data nor a working field name there is nowhere to
                        ' put a value.
                        Exit Function
                    End If

                    'Group Match
                    Select Case typTemplateMap.TransformScript.ToUpper
                        ' CONTAINS needs lookup rows, so without data nothing is written.
                        Case "CONTAINS"
                        Case "DIV1000"
                            Dim blnError As Boolean = False
                            ' Zero is written before parsing, so a failed parse leaves 0 rather
                            ' than a stale value. For example, "2500" becomes 2.5.
                            drRow.Item(typTemplateMap.ColumnType.WorkingFieldName) = 0
                            Dim dVal As Double

                            If Double.TryParse(sValue, dVal) = True Then
                                drRow.Item(typTemplateMap.ColumnType.WorkingFieldName) = dVal / 1000
                            Else
                                ' sValue is already known to be non-blank here, so any parse
                                ' failure sets the error.
                                blnError = sValue.Trim <> ""
                            End If

                            If blnError = True AndAlso typValidationVars.bSuppressErrors = False Then
                                AppendErrorDescColumn(drRow, typTemplateMap.Description & " '" & drRow.Item(typTemplateMap.InColumnName) & "'" & " cannot Parse / Transform by " & typTemplateMap.TransformScript)
                            End If
                        Case Else
                            'Just copy the data
                            Select Case typTemplateMap.ColumnType.WorkingFieldType
                                Case enumDataType.String
                                    drRow.Item(typTemplateMap.ColumnType.WorkingFieldName) = sValue
                                Case enumDataType.Numeric
                                    ' Val reads leading digits only. For example, "12abc" stores
                                    ' 12 and "abc" stores 0.
                                    drRow.Item(typTemplateMap.ColumnType.WorkingFieldName) = Val(sValue)
                                Case Else
                                    'do not copy data
                            End Select
                    End Select

                    ' Direct copies return False even though a value was written, because no
                    ' lookup ID was matched.
                    Exit Function
                End If
            End If

            ' Create a DataView for searching
            Dim dataView As DataView = New DataView(typTemplateMap.ColumnType.LookupData)
            Dim foundRecord As DataRow

            If sAdditionalFilter = "" Then
                ' Setting the primary key on the shared lookup table lets Rows.Find do a keyed
                ' search. The key stays in place after this call. Setting it throws, and the catch
                ' below handles it, if the column holds duplicate or null values.
                dataView.Table.PrimaryKey = {dataView.Table.Columns(sMatchField)}
                foundRecord = dataView.Table.Rows.Find(sValue)

                If foundRecord IsNot Nothing Then
                    ' A keyed hit is unique, so it is taken at once without the debtor
                    ' de-duplication below.
                    drRow.Item(typTemplateMap.ColumnType.WorkingFieldName) = foundRecord.Item("ID")
                    TryMatchLookupDataGetID = True
                    Exit Function
                End If
            Else
                ' With a debtor or principal restriction, Find cannot apply the extra condition,
                ' so a row filter is used instead.
                sFilter = sMatchField & " = " & _typConnection.dbcConnector.Str2RowFilter(sValue) & sAdditionalFilter
                dataView.RowFilter = sFilter
            End If

            ' This runs after a failed keyed search, or when the restricted filter found nothing.
            ' It retries on sMatchSecondField, or on sMatchField again when no second field is
            ' given.
            If sAdditionalFilter = "" OrElse dataView.Count = 0 Then
                sFilter = If(sMatchSecondField = "", sMatchField, sMatchSecondField) & " = " & _typConnection.dbcConnector.Str2RowFilter(sValue) & sAdditionalFilter
                dataView.RowFilter = sFilter
            End If

            ' The LIKE search is a last resort for CONTAINS columns only, after both exact
            ' attempts return nothing.
            If dataView.Count = 0 Then
                'Group Match
                Select Case typTemplateMap.TransformScript.ToUpper
                    Case "CONTAINS"
                        ' Brackets, asterisks and percent signs are wrapped in brackets so
                        ' RowFilter LIKE treats them literally. For example, "A*B" becomes
                        ' "%A[*]B%".
                        sValue = Regex.Replace(sValue, "[\[\]]", "[$0]")
                        If sValue.Contains("*") Then sValue = sValue.Replace("*", "[*]")
                        If sValue.Contains("%") Then sValue = sValue.Replace("%", "[%]")
                        sFilter = sMatchField & " LIKE " & _typConnection.dbcConnector.Str2RowFilter("%" & sValue & "%") & sAdditionalFilter
                        dataView.RowFilter = sFilter
                    Case Else
                End Select
            End If

            Select Case typTemplateMap.ColumnType.Type
                Case enumImportTemplateColumnType.DebtorCode, enumImportTemplateColumnType.DebtorBranch, enumImportTemplateColumnType.DebtorCustomer
                    ' high priority check not to return same debtor customer twice 
                    If dataView.Count > 1 Then
                        ' Sorting DebtorID descending puts a debtor-specific entry ahead of a
                        ' shared DebtorID 0 entry. The filter then keeps only the top row's ID, so
                        ' one candidate wins instead of the match being ambiguous.
                        dataView.Sort = "DebtorID DESC"
                        dataView.RowFilter = String.Format("ID = {0}", dataView.Item(0).Item("ID"))
                    End If
            End Select

            If dataView.Count = 1 Then
                drRow.Item(typTemplateMap.ColumnType.WorkingFieldName) = dataView.Item(0).Item("ID")
                TryMatchLookupDataGetID = True
            Else
                ' Zero marks the field as unmatched so later steps do not keep a previous ID.
                drRow.Item(typTemplateMap.ColumnType.WorkingFieldName) = 0

                ' Whether to complain depends on destination and flags. For example, three hits
                ' produce "matched more than one entry (3)".
                If ReportErrorForColumn(typTemplateMap.ColumnType, typValidationVars, sValue, dataView.Count) = True Then
                    'Add Error that Value is not blank
                    If sValue.Trim <> "" Then
                        If dataView.Count > 1 Then
                            If typTemplateMap.Description <> "" Then
                                AppendErrorDescColumn(drRow, typTemplateMap.Description & " '" & drRow.Item(typTemplateMap.InColumnName) & "'" & " matched more than one entry (" & dataView.Count.ToString & ")")
                            Else
                                ' Without a template description, the match field name labels the
                                ' message.
                                AppendErrorDescColumn(drRow, sMatchField & " '" & drRow.Item(typTemplateMap.InColumnName) & "'" & "matched more than one entry (" & dataView.Count.ToString & ")")
                            End If
                        Else
                            If typTemplateMap.Description <> "" Then
                                AppendErrorDescColumn(drRow, typTemplateMap.Description & " '" & drRow.Item(typTemplateMap.InColumnName) & "'" & " not matched")
                            Else
                                AppendErrorDescColumn(drRow, sMatchField & " '" & drRow.Item(typTemplateMap.InColumnName) & "'" & " not matched")
                            End If
                        End If
                    End If
                End If
            End If

            ' The filter is cleared so the view does not stay narrowed.
            dataView.RowFilter = ""

        Catch ex As Exception
            ' Exceptions are handed to the connection's handler, and the function then returns its
            ' current value, False unless already set.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

#End Region
    End Function

    '26/02/2015: New Function for all validation errors - DONE PER FIELD - 
    Private Function ReportErrorForColumn(ByRef typTemplateColumn As TemplateColumnType, typValidationVars As ValidationVars, sValue As String, iNumFound As Integer) As Boolean
        '=================================================================
        'Returns True if should report the error
        'Otherwise, Returns false
        '=================================================================
        Dim blnReportError As Boolean = False
        ' Columns feeding pricing are reported even when the value is blank.
        Dim blnUsedInPricing As Boolean = False

        Try
            blnUsedInPricing = typValidationVars.bColumnUsedInPricingCode

            Select Case _eThisImportDestination
                ' For product and pricing imports, an unfound product code is not reported, since
                ' only multiple hits count. Other columns report when used in pricing, non-blank,
                ' or ambiguous.
                Case enumImportGenDestinationType.gdtImportProduct, enumImportGenDestinationType.gdtPricingImport
                    Select Case typTemplateColumn.Type
                        Case enumImportTemplateColumnType.ProductCode
                            If iNumFound > 1 Then blnReportError = True
                        Case Else
                            blnReportError = (blnUsedInPricing Or sValue.Trim <> "" Or iNumFound > 1)
                    End Select
                Case Else
                    blnReportError = (blnUsedInPricing Or sValue.Trim <> "" Or iNumFound > 1)
            End Select

            ' bSuppressErrors overrides every case above.
            blnReportError = blnReportError And Not typValidationVars.bSuppressErrors

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' If an exception occurs before the decision, this returns False, so nothing is reported.
        Return blnReportError
    End Function

    ' Check Parameters and Try match if found 1 record in parameters
    Public Function TryMatchParamMapping(sMappingParamName As String, sMatchField As String, drRow As DataRow, sImportedFieldName As String, sWorkingFieldName As String, Optional bMatchByDescription As Boolean = False) As Integer
#Region "Need to Match any entries that Exist"

        'Import Template Column Description used for error reporting custom messages
        '=================================================================
        'Attempt to Match any existing records in 
        ' otherwise be Blank
        '=================================================================

        Dim iNumMatched As Integer = 0

        Try
            ' Returns 0 when the row has no working column.
            If Not drRow.Table.Columns.Contains(sWorkingFieldName) Then Return iNumMatched

            ' Fill Correct ID from imported Data use Mapping Parameter to find Matching
            Dim lRecordFound As Long = 0
            ' Searches the parameter's description or its second search field. Val turns a
            ' non-numeric or empty result into 0, which counts as no match.
            If bMatchByDescription Then
                lRecordFound = Val(_typConnection.prmParameters.GetParamID(sMappingParamName, SearchParam_Types.prmDescription,
                            drRow.Item(sImportedFieldName).ToString(),
                            SearchParam_SortByTypes.prmDescription))
            Else
                lRecordFound = Val(_typConnection.prmParameters.GetParamID(sMappingParamName, SearchParam_Types.prmSearchField2,
                            drRow.Item(sImportedFieldName).ToString(),
                            SearchParam_SortByTypes.prmDescription))
            End If

            Dim sMismatchDescription As String = ""

            ' Only a positive ID is stored, so the return value is 1 on a match and 0 otherwise.
            If lRecordFound > 0 Then
                drRow.Item(sWorkingFieldName) = lRecordFound
                iNumMatched += 1
            ElseIf sMismatchDescription <> "" Then
                AppendErrorDescColumn(drRow, sMismatchDescription & " '" & drRow.Item(sImportedFieldName) & "'" & " not matched")
            Else
                AppendErrorDescColumn(drRow, sImportedFieldName & " '" & drRow.Item(sImportedFieldName) & "' not matched")
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

#End Region
        Return iNumMatched
    End Function

#End Region

#Region "Auxiliary Functions"
    ''' <summary>
    ''' Runs per row, checking the row against the whole imported table.
    ''' </summary>
    Private Sub ProcessDuplicatedRecords(drRow As DataRow)
#Region "Checking Duplicates"
        Try

            ' The table's DefaultView is shared, so every filter set here is cleared again
            ' afterwards.
            Dim dtv As DataView = _dtImportedData.DefaultView

            Dim sFilter As String = ""

            Select Case _eThisImportDestination

                Case enumImportGenDestinationType.gdtImportProduct
                    dtv.RowFilter = ""

                Case enumImportGenDestinationType.gdtPricingImport

                    ' Takes the first incoming field mapped to a principal code and the first
                    ' mapped to a product code. The pair together identifies a pricing line.
                    Dim drProduct As IncomingField = (From x In _lstInFields Where x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.ColumnType IsNot Nothing AndAlso x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.PrincipalCode).FirstOrDefault
                    Dim drSecondProduct As IncomingField = (From x In _lstInFields Where x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.ColumnType IsNot Nothing AndAlso x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProductCode).FirstOrDefault

                    ' Both operands are evaluated, which is harmless here since neither has side
                    ' effects.
                    If drProduct IsNot Nothing And drSecondProduct IsNot Nothing Then
                        sFilter = drProduct.MapMatrix.InColumnName & " = " & _typConnection.dbcConnector.Str2RowFilter(drRow.Item(drProduct.MapMatrix.InColumnName).ToString)
                        sFilter &= " AND " & drSecondProduct.MapMatrix.InColumnName & " = " & _typConnection.dbcConnector.Str2RowFilter(drRow.Item(drSecondProduct.MapMatrix.InColumnName).ToString)

                        dtv.RowFilter = sFilter

                        ' The filter includes the row itself, so a count above 1 means at least
                        ' one other row has the same principal and product values.
                        If dtv.Count > 1 Then
                            AppendErrorDescColumn(drRow, "Product details " & drProduct.MapMatrix.InColumnName & ", " & drSecondProduct.MapMatrix.InColumnName & " duplicated in this file")
                        End If

                        dtv.RowFilter = ""
                    End If

                Case Else
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

#End Region
    End Sub
#End Region

End Class
