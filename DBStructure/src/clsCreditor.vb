' Builds and runs the SQL for creditors: a select that resolves the text fields for the current
' language, and an update that adjusts a stored balance. GetCreditor passes a WHERE clause to
' GetSQL_Creditor, runs the select, maps the first row through Populate_Creditor and then, unless
' only the header is asked for, loads the two addresses and the GL accounts. GetDetails serves the
' AdvancedTextBox lookup with its own parameterised query on the base table. Failures go to the
' connection's Err_Handler, and the methods return an empty or partly filled object, False or
' fallback SQL instead of throwing.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Creditors (suppliers, subcontractors): [Creditor], with the text fields per language in
''' [Creditor_ML] (clsCreditor_ML), addresses through clsAddress and GL accounts through
''' clsCreditorGLAccount.
''' </summary>
Public Class clsCreditor
    Implements AdvancedTextBox.iGetDetails

#Region "SQL Functions"

    ''' <summary>
    ''' The creditor select. The columns stand in a derived table named [Creditor], so sCondition
    ''' (" WHERE ...", appended as is) names them without a table, e.g. " WHERE ID = 5".
    ''' </summary>
    Public Shared Function GetSQL_Creditor(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The outer SELECT * wraps the joined query as a derived table, so a condition can
            ' filter on the language-resolved columns such as Code or Name by their plain names.
            sSQL = " SELECT * FROM ( "
            sSQL &= " SELECT "
            sSQL &= "  [Creditor].[ID] "
            ' Each text column goes through GetSQL_MLField with Creditor as the base table and
            ' Creditor_ML as the language table. Its alias is the column name that
            ' Populate_Creditor reads back.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Creditor", "Creditor_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "Creditor", "Creditor_ML", "Name")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "PostalContactPerson", "Creditor", "Creditor_ML", "PostalContactPerson")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "OperationalContactPerson", "Creditor", "Creditor_ML", "OperationalContactPerson")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "Creditor", "Creditor_ML", "Notes")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "Creditor", "Creditor_ML", "UserDef1")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "Creditor", "Creditor_ML", "UserDef2")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "Creditor", "Creditor_ML", "UserDef3")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "Creditor", "Creditor_ML", "UserDef4")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "CompBranch", "Creditor", "Creditor_ML", "CompBranch")
            sSQL &= ", [Creditor].[ABN] "
            ' ISNULL gives the ID and flag columns 0 in place of NULL, so CLng and CInt in
            ' Populate_Creditor never receive DBNull. ABN and LodgementReference stay nullable
            ' because they are read with ToString, which turns DBNull into "".
            sSQL &= ", ISNULL([Creditor].[CreditorTypeID],0) AS [CreditorTypeID] "
            sSQL &= ", ISNULL([Creditor].[IsOverseasCreditor],0) AS [IsOverseasCreditor] "
            sSQL &= ", [Creditor].[LodgementReference] "
            sSQL &= ", ISNULL([Creditor].[PostalAddressID],0) AS [PostalAddressID] "
            sSQL &= ", ISNULL([Creditor].[OperationalAddressID],0) AS [OperationalAddressID] "
            sSQL &= ", ISNULL([Creditor].[TermsID],0) AS [TermsID] "
            sSQL &= " FROM [Creditor] "
            ' The language test sits in the ON clause of a LEFT JOIN, so a creditor with no
            ' Creditor_ML row for the current language is still returned.
            sSQL &= " LEFT JOIN [Creditor_ML] ON ([Creditor_ML].[CreditorID] = [Creditor].[ID] "
            sSQL &= " AND [Creditor_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " ) AS [Creditor] "
            ' sCondition is appended unchanged, so an empty string selects every creditor.
            sSQL &= sCondition
        Catch ex As Exception
            ' On failure the caller receives a call to the LogCriticalError procedure, naming this
            ' method, in place of a partly built select.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Adds dAmountToBeAdded (negative lowers it) to the creditor's stored balance; the caller runs
    ''' the SQL, several of them in one batch.
    ''' </summary>
    Public Shared Function GetSQL_Update_CreditorCurrentBalance(ByVal lCreditorID As Long, ByVal dAmountToBeAdded As Double, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [Creditor] "
            ' InvariantCulture keeps a point as the decimal separator in every culture. For
            ' example, -12.5 gives "+ -12.5". ISNULL makes a NULL balance count as 0, so adding
            ' 100 to it stores 100.
            sSQL &= " SET [CurrentBalance] = ISNULL([CurrentBalance],0) + " & dAmountToBeAdded.ToString(Globalization.CultureInfo.InvariantCulture) & " "
            ' The trailing vbNewLine ends each statement, so several of them can be concatenated
            ' into one batch.
            sSQL &= " WHERE [ID] = " & lCreditorID & " " & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Population Routines"

    ''' <summary>
    ''' Row lRow of GetSQL_Creditor's select; an empty or failed dataset gives an empty creditor.
    ''' </summary>
    Public Shared Function Populate_Creditor(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_Creditor
        Dim typCreditor As New cls_Creditor
        Try
            ' An empty dataset (True) matches no case, so the creditor is returned with nothing
            ' filled in.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' A row index past the end gives the empty creditor. For example, lRow 2 with
                    ' two rows returns it.
                    If dtsDataset.Tables(0).Rows.Count <= lRow Then Return typCreditor
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typCreditor.ID = CLng(.Item("ID"))
                        typCreditor.Code = .Item("Code").ToString
                        typCreditor.Name = .Item("Name").ToString
                        typCreditor.PostalContactPerson = .Item("PostalContactPerson").ToString
                        typCreditor.OperationalContactPerson = .Item("OperationalContactPerson").ToString
                        typCreditor.Notes = .Item("Notes").ToString
                        typCreditor.UserDef1 = .Item("UserDef1").ToString
                        typCreditor.UserDef2 = .Item("UserDef2").ToString
                        typCreditor.UserDef3 = .Item("UserDef3").ToString
                        typCreditor.UserDef4 = .Item("UserDef4").ToString
                        typCreditor.CompBranch = .Item("CompBranch").ToString
                        typCreditor.ABN = .Item("ABN").ToString
                        typCreditor.CreditorTypeID = CLng(.Item("CreditorTypeID"))
                        ' The flag arrives as 0 or 1, or as 0 when it was NULL. It goes through
                        ' CInt before being cast to YesNoType.
                        typCreditor.IsOverseasCreditor = CType(CInt(.Item("IsOverseasCreditor")), YesNoType)
                        typCreditor.LodgementReference = .Item("LodgementReference").ToString
                        typCreditor.PostalAddressID = CLng(.Item("PostalAddressID"))
                        typCreditor.OperationalAddressID = CLng(.Item("OperationalAddressID"))
                        typCreditor.TermsID = CLng(.Item("TermsID"))
                    End With
            End Select
        Catch ex As Exception
            ' Fields assigned before the exception keep their values, so the caller can receive a
            ' partly filled creditor.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCreditor
    End Function

#End Region

#Region "Get Routines"

    Public Shared Function GetCreditor(ByVal lCreditorID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_Creditor
        ' The ID is passed as the @ID parameter, not concatenated into the clause.
        Return GetCreditor(" WHERE [ID] = @ID", typConnection, bHeaderOnly, New Hashtable From {{"@ID", lCreditorID}})
    End Function

    ''' <summary>
    ''' The first creditor that sSearchClause selects (an empty one when none). Unless bHeaderOnly,
    ''' its postal and operational addresses and GL accounts are loaded too.
    ''' </summary>
    Public Shared Function GetCreditor(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False, Optional ByVal htParameters As Hashtable = Nothing) As cls_Creditor
        Dim typCreditor As New cls_Creditor
        Try
            ' Populate_Creditor uses its default row 0, so when the clause matches several
            ' creditors only the first is returned.
            typCreditor = Populate_Creditor(typConnection.dbcConnector.GetDataSet(GetSQL_Creditor(sSearchClause, typConnection), "Table", htParameters), typConnection)
            ' Only a creditor with a positive ID has its addresses and GL accounts loaded.
            If typCreditor.ID > 0 AndAlso Not bHeaderOnly Then
                ' The address IDs are 0 when the column is NULL, because of the ISNULL in
                ' GetSQL_Creditor.
                clsAddress.GetAddress(typConnection, typCreditor.PostalAddressID, typCreditor.PostalAddress)
                clsAddress.GetAddress(typConnection, typCreditor.OperationalAddressID, typCreditor.OperationalAddress)
                typCreditor.CreditorGLAccounts = clsCreditorGLAccount.GetCreditorGLAccounts(typCreditor.ID, typConnection)
            End If
        Catch ex As Exception
            ' A failure while loading addresses or GL accounts still returns the header already
            ' read.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCreditor
    End Function

#End Region

    Private Function iGetDetails_GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' The interface member forwards every argument, so both entry points behave the same.
        Return GetDetails(lID, sCode, sDescription, sSearch1, sSearch2, eSearch, chlHandler)
    End Function

    ''' <summary>
    ''' Looks a creditor up by ID (the default), Code or Name. On exactly one match it fills lID,
    ''' sCode and sDescription (the name) and returns True.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, Optional ByRef sCode As String = "", Optional ByRef sDescription As String = "", Optional ByVal sSearch1 As String = "", Optional ByVal sSearch2 As String = "", Optional ByVal eSearch As AdvancedTextBox.eSearchField = AdvancedTextBox.eSearchField.ID, Optional ByVal chlHandler As CentralHandlerLibrary.Handler = Nothing) As Boolean
        Try
            ' This queries [Creditor] directly, without the Creditor_ML join that GetSQL_Creditor
            ' uses.
            Dim sSQL As String = " SELECT [ID], [Code], [Name] FROM [Creditor] "
            Dim htParameters As New Hashtable
            Select Case eSearch
                Case AdvancedTextBox.eSearchField.ID
                    sSQL &= " WHERE [ID] = @ID"
                    htParameters.Add("@ID", lID)
                Case AdvancedTextBox.eSearchField.Code
                    sSQL &= " WHERE [Code] = @Code"
                    ' If() turns a Nothing code into "" before it becomes a parameter.
                    htParameters.Add("@Code", If(sCode, ""))
                Case AdvancedTextBox.eSearchField.Description
                    sSQL &= " WHERE [Name] = @Name"
                    htParameters.Add("@Name", If(sDescription, ""))
                ' Any other search field returns False without querying.
                Case Else
                    Return False
            End Select
            Dim dtsDataSet As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL, "Table", htParameters)
            ' An empty result (True) falls through to the final Return False and leaves the ByRef
            ' arguments unchanged.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' A code or name found more than once fills nothing in.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then Return False
                    ' Exactly one row remains here, and the ByRef arguments are overwritten from
                    ' it.
                    lID = CLng(dtsDataSet.Tables(0).Rows(0)("ID"))
                    sCode = dtsDataSet.Tables(0).Rows(0)("Code").ToString
                    sDescription = dtsDataSet.Tables(0).Rows(0)("Name").ToString
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached on no match, a dataset error or a caught exception.
        Return False
    End Function

End Class
