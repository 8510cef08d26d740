' Builds mail-merge SQL text by loading a stored SQL statement by name and replacing its %Token%
' placeholders with values from the connection context, parameter tables, grid configuration and
' company settings. Callers first get the template from GetSQLStatement, then pass the
' StringBuilder ByRef to ReplaceMailMergeSQL or ReplaceMailMergeSQL_Consignment. Those methods
' replace the record-specific tokens first, then the grid-config field tokens, then the company
' tokens, and finally append a CRLF. Errors go to the connection's handler instead of being
' thrown, and the Boolean results tell the caller whether every step ran.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsMailMerge_SQLStatement
    Implements IDisposable
#Region "Variables"
    ''' <summary>
    ''' Set to True by Dispose(Boolean); only that method reads it.
    ''' </summary>
    Private disposedValue As Boolean
#End Region

    ''' <summary>
    ''' Returns an empty builder, never Nothing, when the statement is missing or the lookup throws,
    ''' so callers should check its length rather than test for Nothing.
    ''' </summary>
    Public Shared Function GetSQLStatement(ByVal sSQLStatementName As String, ByVal typConnection As IConnectionVars) As System.Text.StringBuilder
        Dim stbSQLStatement As New Text.StringBuilder

        Try
            ' Str2SQL turns the name into a SQL literal, so the criteria becomes a WHERE clause on
            ' the [Name] column.
            Dim sCriteria As String = " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sSQLStatementName)
            Dim sqlStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement(sCriteria, typConnection)
            ' An ID below 1 means no row matched the name.
            If sqlStatement.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "SQL Statement [" & sSQLStatementName & "] for Document Template cannot be found.", MsgBoxStyle.Critical)
                ' Leaves the Try block so that the empty builder created above is returned.
                Exit Try
            End If

            stbSQLStatement = New Text.StringBuilder(sqlStatement.SQL_Statement)
            ' Because %LangID% is replaced here, the same replacement in ReplaceMailMergeSQL later
            ' finds nothing left to change.
            stbSQLStatement.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbSQLStatement
    End Function

    ''' <summary>
    ''' Picks a parameter set from the export type and loads its Code to Description rows into a
    ''' hashtable with lower-case keys. MedicationAlerts_Depot, Pallet_Depot and Consignment_Depot
    ''' all share EMAIL_FIELD_MATCH_DEPOT, and any unlisted type falls back to
    ''' EMAIL_FIELD_MATCH_DEBTOR. An empty dataset gives an empty hashtable.
    ''' </summary>
    Private Shared Function GetGridConfigFieldReplacementData(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars) As Hashtable
        Dim hstReturnStatements As New Hashtable

        Try
            Dim dstData As DataSet
            Dim dtbData As DataTable

            Select Case eEmailAndExportType
                Case EnumEmailAndExportType.Statement_Debtor

                    dstData = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEBTOR_STATEMENT", True, False)

                Case EnumEmailAndExportType.CreditNotes_Debtor

                    dstData = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEBTOR_CREDITNOTES", True, False)

                Case EnumEmailAndExportType.MedicationAlerts_Depot, EnumEmailAndExportType.Pallet_Depot

                    dstData = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEPOT", True, False)

                Case EnumEmailAndExportType.LabelScanForm_WebUser, EnumEmailAndExportType.WebComments_WebUser

                    dstData = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_WEBUSER", True, False)
                Case EnumEmailAndExportType.DriverPickUpDeliveryConsignments_PalletLoad
                    dstData = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_PALLETLOAD", True, False)
                Case EnumEmailAndExportType.Consignment_Depot
                    dstData = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEPOT", True, False)
                Case Else
                    dstData = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEBTOR", True, False)

            End Select

            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = TrueFalseErrorType.False Then
                dtbData = dstData.Tables(0)
                For intCounter As Integer = 0 To dtbData.Rows.Count - 1
                    ' Codes that differ only by case collapse onto one key, and the last such row
                    ' wins because the indexer overwrites.
                    hstReturnStatements(dtbData.Rows(intCounter).Item("Code").ToString().ToLower()) = dtbData.Rows(intCounter).Item("Description").ToString
                Next
                dtbData = Nothing
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return hstReturnStatements
    End Function

    ''' <summary>
    ''' Fills the placeholders named in the grid configuration. For example, a grid line with
    ''' DBFieldName "Email" replaces "%Email%" with the description stored under key "email". A key
    ''' the hashtable lacks yields Nothing, which removes the token instead of filling it. Returns
    ''' False only on a dataset error or an exception.
    ''' </summary>
    Private Shared Function ReplaceMailMergeSQL_GridConfigField(ByVal sSQLStatementName As String, ByRef stbSQLStatement As System.Text.StringBuilder, ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim dstGridInfo As DataSet
            Dim sKey As String = ""
            Dim hstReturnStatements As New Hashtable

            hstReturnStatements = GetGridConfigFieldReplacementData(eEmailAndExportType, typConnection)

            'Get the field list from Grid config
            dstGridInfo = clsGridInfo.GetGridInfoLines(sSQLStatementName, typConnection)

            ' An empty grid-info result matches no case, so nothing is replaced and the method
            ' still reports success.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstGridInfo)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case TrueFalseErrorType.False
                    For intCounter As Integer = 0 To dstGridInfo.Tables(0).Rows.Count - 1
                        With dstGridInfo.Tables(0).Rows(intCounter)
                            sKey = CStr("%" & .Item("DBFieldName") & "%")
                            ' Only the hashtable lookup ignores case; StringBuilder.Replace
                            ' matches the token case-sensitively, so "%email%" in the SQL would
                            ' not match DBFieldName "Email".
                            stbSQLStatement.Replace(sKey, hstReturnStatements(LCase(.Item("DBFieldName"))))
                        End With
                    Next
            End Select

            blnReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Loads DOCUMENT_COMPANY_INFO_FIELD_MATCH into a lower-case keyed hashtable and replaces
    ''' eleven fixed company tokens. If the parameter set is empty, every one of those tokens is
    ''' removed.
    ''' </summary>
    Private Shared Function ReplaceMailMergeSQL_CompanyInfo(ByVal sSQLStatementName As String, ByRef stbSQLStatement As System.Text.StringBuilder, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim dstData As DataSet
            Dim hstReturnStatements As New Hashtable

            'Load Company information

            dstData = typConnection.prmParameters.GetParamDataset("DOCUMENT_COMPANY_INFO_FIELD_MATCH", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = TrueFalseErrorType.False Then
                Dim dtbData As DataTable
                dtbData = dstData.Tables(0)
                For intCounter As Integer = 0 To dtbData.Rows.Count - 1
                    hstReturnStatements(dtbData.Rows(intCounter).Item("Code").ToString().ToLower()) = dtbData.Rows(intCounter).Item("Description").ToString
                Next
                dtbData = Nothing
            End If

            stbSQLStatement.Replace("%CompanyName%", hstReturnStatements("companyname"))
            stbSQLStatement.Replace("%CompanyPostalAddress%", hstReturnStatements("companypostaladdress"))
            ' The token is %CompanyOperationalAddress%, but the lookup key is
            ' "companyoperationaddress", so the parameter code must use that exact spelling.
            stbSQLStatement.Replace("%CompanyOperationalAddress%", hstReturnStatements("companyoperationaddress"))
            stbSQLStatement.Replace("%CompanyPostalContact%", hstReturnStatements("companypostalcontact"))
            stbSQLStatement.Replace("%CompanyOperationContact%", hstReturnStatements("companyoperationcontact"))
            stbSQLStatement.Replace("%CompanyTradingName%", hstReturnStatements("companytradingname"))
            stbSQLStatement.Replace("%CompanyTelephoneNo%", hstReturnStatements("companytelephoneno"))
            stbSQLStatement.Replace("%CompanyFaxNo%", hstReturnStatements("companyfaxno"))
            stbSQLStatement.Replace("%CompanyEmailAddress%", hstReturnStatements("companyemailaddress"))
            stbSQLStatement.Replace("%CompanyABN%", hstReturnStatements("companyabn"))
            stbSQLStatement.Replace("%CompanyWebAddress%", hstReturnStatements("companywebaddress"))

            blnReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function
    ''' <summary>
    ''' Replaces the debtor-specific tokens, then the grid-config and company tokens. A debtor ID
    ''' below 1 returns False and leaves the builder untouched. If a later step fails, the builder
    ''' stays partly replaced and no CRLF is appended.
    ''' </summary>
    Public Shared Function ReplaceMailMergeSQL(ByVal sGridConfigName As String, ByRef stbSQLStatement As System.Text.StringBuilder, ByVal lDebtorID As Long, ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            If lDebtorID < 1 Then Exit Try

            'I need to add Specific Debtor
            stbSQLStatement.Replace("%DebtorID%", CStr(lDebtorID))

            ' Val reads the leading number of the parameter value, for example "3" gives 3, and
            ' text that does not start with a digit gives 0.
            stbSQLStatement.Replace("%FaxTypeID%", Val(clsParamVar.GetValue(typConnection, "TELEPHONE_TYPE", ReturnTypes.NumField1, YesNoType.No, ReturnTypes.ID, False, False)))

            ' The default fax and telephone numbers are looked up for the debtor on every call,
            ' whether or not the SQL contains these tokens.
            stbSQLStatement.Replace("%Get_Default_Fax_Nbr%", clsTelephone.GetDefaultPhoneNoOrFaxNo(ReferenceType.Debtor, lDebtorID, TelephoneType.Fax, typConnection))
            stbSQLStatement.Replace("%Get_Default_Telephone_Nbr%", clsTelephone.GetDefaultPhoneNoOrFaxNo(ReferenceType.Debtor, lDebtorID, TelephoneType.Telephone, typConnection))

            'Add language field 
            stbSQLStatement.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            'Add User SystemAuthorName
            If Not typConnection.chlHandler.SecurityObject Is Nothing Then
                ' The author name is looked up only when a security object exists; otherwise the
                ' token is blanked.
                stbSQLStatement.Replace("%SystemAuthorName%", clsUser.GetUser(typConnection.chlHandler.UserID, typConnection).Name)
            Else
                stbSQLStatement.Replace("%SystemAuthorName%", "")
            End If
            ' Grid-config tokens come after the fixed tokens, so a grid line whose DBFieldName
            ' matches a fixed token such as DebtorID finds it already replaced.
            If Not ReplaceMailMergeSQL_GridConfigField(sGridConfigName, stbSQLStatement, eEmailAndExportType, typConnection) Then Exit Try

            If Not ReplaceMailMergeSQL_CompanyInfo(sGridConfigName, stbSQLStatement, typConnection) Then Exit Try

            'Add Return in last line of SQL text
            stbSQLStatement.Append(vbCrLf)
            ' Reached only when both helper steps returned True.
            blnReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function
    ''' <summary>
    ''' Follows the same order as ReplaceMailMergeSQL but is keyed by consignment. It fills no phone
    ''' or fax tokens and leaves any %DebtorID% in place.
    ''' </summary>
    Public Shared Function ReplaceMailMergeSQL_Consignment(ByVal sGridConfigName As String, ByRef stbSQLStatement As System.Text.StringBuilder, ByVal lConsignmentID As Long, ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            ' A consignment ID below 1 returns False with the builder unchanged.
            If lConsignmentID < 1 Then Exit Try

            'I need to add Specific Consignment
            stbSQLStatement.Replace("%ConsignmentID%", CStr(lConsignmentID))

            stbSQLStatement.Replace("%FaxTypeID%", Val(clsParamVar.GetValue(typConnection, "TELEPHONE_TYPE", ReturnTypes.NumField1, YesNoType.No, ReturnTypes.ID, False, False)))

            'Add language field 
            stbSQLStatement.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            'Add User SystemAuthorName
            If Not typConnection.chlHandler.SecurityObject Is Nothing Then
                stbSQLStatement.Replace("%SystemAuthorName%", clsUser.GetUser(typConnection.chlHandler.UserID, typConnection).Name)
            Else
                stbSQLStatement.Replace("%SystemAuthorName%", "")
            End If
            If Not ReplaceMailMergeSQL_GridConfigField(sGridConfigName, stbSQLStatement, eEmailAndExportType, typConnection) Then Exit Try

            If Not ReplaceMailMergeSQL_CompanyInfo(sGridConfigName, stbSQLStatement, typConnection) Then Exit Try

            'Add Return in last line of SQL text
            stbSQLStatement.Append(vbCrLf)
            ' As in the debtor variant, the CRLF and the True result appear only after every
            ' replacement step succeeded.
            blnReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Releases nothing; it only marks the instance as disposed, so repeated calls are harmless.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
        End If
        disposedValue = True
    End Sub

    ''' <summary>
    ''' Follows the standard dispose pattern. SuppressFinalize matters only if a derived class adds
    ''' a finalizer.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
