' Manages import templates kept as rows of the generic Param table. GetSQL_Insert_Param builds an
' INSERT statement for one Param row. DeleteTemplate removes a template's name, order,
' pricing-link and field rows inside one transaction. PrepareToCreateTemplate builds pricing-code
' SQL from a set of grid content flags. The insert's column list and value list come from matching
' loops over the same four field counts, so their order must stay in step. After a committed
' delete, the cached parameter lists for the four template Param names are reset.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.InterfacesWin
Imports ManageParameters
Imports LANTAVIA_DX_TreeList
Imports DevExpress.XtraTreeList

Partial Public Class clsImport
    Implements IDisposable
#Region " Global Variables "

#End Region
#Region " Functions "

    ''' <summary>
    ''' Returns an empty string, after reporting through the handler, when the name is empty or any
    ''' exception occurs, so callers must check for an empty result before running it.
    ''' </summary>
    Private Function GetSQL_Insert_Param(ByVal sParamName As String, ByVal typParam As cls_Param, ByVal chlHandler As Handler) As String
        Try
            Dim sSQL As String = ""
            Dim i As Integer

            If sParamName = "" Then
                chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Param] cannot be empty.", MsgBoxStyle.Critical)
                Return ""
            End If

            sSQL = " INSERT INTO [Param] "
            sSQL &= " ( "
            sSQL &= " [Param], "
            sSQL &= " [Code], "
            sSQL &= " [Description], "
            ' Each column loop runs from 1 to its configured count and adds nothing when the count
            ' is 0; for example, _iNumTextFields = 3 adds TextField1, TextField2 and TextField3.
            For i = 1 To _iNumTextFields
                sSQL &= " [TextField" & i & "], "
            Next
            For i = 1 To _iNumNumericFields
                sSQL &= " [NumField" & i & "], "
            Next
            For i = 1 To _iNumFlagFields
                sSQL &= " [FlagField" & i & "], "
            Next
            For i = 1 To _iNumDateFields
                sSQL &= " [DateField" & i & "], "
            Next
            sSQL &= " [Active], "
            sSQL &= " [LastUpdated], "
            sSQL &= " [UserID], "
            sSQL &= " [IsModified] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            sSQL &= chlHandler.DatabaseObject.Str2SQL(sParamName) & ", "
            sSQL &= chlHandler.DatabaseObject.Str2SQL(typParam.Code) & ", "
            sSQL &= chlHandler.DatabaseObject.Str2SQL(typParam.Description) & ", "
            ' Value loops must use the same order and counts as the column loops above, or values
            ' land in the wrong columns.
            For i = 1 To _iNumTextFields
                sSQL &= chlHandler.DatabaseObject.Str2SQL(typParam.GetTextField(i).ToString) & ", "
            Next
            For i = 1 To _iNumNumericFields
                ' Numeric and flag values are appended as their plain text without quoting, while
                ' text values go through Str2SQL and dates through Date2SQL.
                sSQL &= typParam.GetNumfield(i).ToString & ", "
            Next
            For i = 1 To _iNumFlagFields
                sSQL &= typParam.GetFlagField(i) & ", "
            Next
            For i = 1 To _iNumDateFields
                sSQL &= chlHandler.DatabaseObject.Date2SQL(typParam.GetDateField(i)) & ", "
            Next
            ' Sets Active = 1, LastUpdated from the server clock, UserID to the current security
            ' user and IsModified = 1.
            sSQL &= " 1, "
            sSQL &= " GETDATE(), "
            sSQL &= " " & chlHandler.SecurityObject.UserID & ", "
            sSQL &= " 1 "
            sSQL &= " ) "

            Return sSQL
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns True only if the transaction begins, the deletes run and the commit succeeds; an ID
    ''' of zero or below returns False without touching the database.
    ''' </summary>
    Public Function DeleteTemplate(ByVal DeleteTemplateID As Long) As Boolean
        Dim blnSaved As Boolean = False

        Try
            Dim sSQL As String = ""
            If DeleteTemplateID <= 0 Then Exit Function
            blnSaved = _typConnection.dbcConnector.BeginTransaction

            If Not blnSaved Then Exit Function

            ' The template name row is matched by its own ID, while order, pricing-link and field
            ' rows point back to it through Numfield1; all four statements are sent as one batch.
            sSQL &= " DELETE FROM Param WHERE Param = 'IMPORT_TEMPLATE_NAMES' AND ID = " & DeleteTemplateID & vbCrLf
            sSQL &= " DELETE FROM Param WHERE Param = 'IMPORT_TEMPLATE_ORDER' AND Numfield1 = " & DeleteTemplateID & vbCrLf
            sSQL &= " DELETE FROM Param WHERE Param = 'IMPORT_TEMPLATE_LINK_PRICING' AND Numfield1 = " & DeleteTemplateID & vbCrLf
            sSQL &= " DELETE FROM Param WHERE Param = 'IMPORT_TEMPLATE_FIELDS' AND Numfield1 = " & DeleteTemplateID & vbCrLf

            If blnSaved Then blnSaved = _typConnection.dbcConnector.ExecSQL(sSQL)

            ' On failure the error is reported and cleared, then the transaction is rolled back;
            ' the result is forced to False whatever the rollback returns.
            If Not blnSaved Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
                blnSaved = _typConnection.dbcConnector.RollbackTransaction
                blnSaved = False

            Else
                ' The result is the commit outcome, and the cache resets run whether or not the
                ' commit succeeded.
                blnSaved = _typConnection.dbcConnector.CommitTransaction
                Call clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_NAMES")
                Call clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_ORDER")
                Call clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING")
                Call clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_FIELDS")

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnSaved
    End Function


    ''' <summary>
    ''' Adds the minimum value flag only when IsHideMinimumValue is set, and passes a fresh search
    ''' object with the mask to the pricing code; a Nothing pricing code exits at once.
    ''' </summary>
    Private Function PrepareToCreateTemplate(ByVal typPriceCode As INewPricingCodeVariables) As Object
        Try
            Dim sValue As String = String.Empty
            Dim SearchType As eGridContents = eGridContents.Default

            If typPriceCode Is Nothing Then Exit Function

            ' Flags are combined with Or, so each line adds its bit and keeps the ones already
            ' set, starting from Default.
            SearchType = SearchType Or eGridContents.StandardFieldTotal
            SearchType = SearchType Or eGridContents.StandardFieldUnitPrice
            SearchType = SearchType Or eGridContents.StandardFieldRetailFrom
            SearchType = SearchType Or eGridContents.StandardFieldRetailTo
            SearchType = SearchType Or eGridContents.StandardFieldMultiplier

            If typPriceCode.IsHideMinimumValue Then SearchType = SearchType Or eGridContents.StandardFieldMinimumValue

            Dim objPrcSearch As New cls_PricingSearch
            sValue = typPriceCode.GetSQL_PricingCode(objPrcSearch, SearchType)
            If sValue = String.Empty Then

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


#End Region

End Class
