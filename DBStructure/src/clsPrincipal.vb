' Builds, runs and maps queries on the warehouse principal table. GetSQL_WMS_Principal supplies
' the SELECT text. The condition overload of GetPrincipal runs that text with its parameters,
' hands the dataset to Populate_WMS_Principal for the first row, and can then load the customer
' through clsDebtor. The ID overload only wraps it with a parameterized WHERE. GetDetails serves
' lookup text boxes on its own, joining principals to debtors so that ID, customer number and name
' come back together. Errors go to the connection's handler, and callers get a blank principal or
' False instead of an exception.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The warehouse principals ([WMS_Principal]): the customer (debtor) whose stock a warehouse
''' holds, with the principal's own settings.
''' </summary>
Public Class clsPrincipal
    Implements AdvancedTextBox.iGetDetails

    Public Shared Function GetSQL_WMS_Principal(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            ' sCondition is appended as it stands, so it must carry its own WHERE, or be empty to
            ' select every row; the ID overload passes its value as @ID rather than in the text.
            sSQL = " SELECT [WMS_Principal].* FROM [WMS_Principal] " & sCondition
        Catch ex As Exception
            ' On failure the caller still receives runnable SQL, a call to LogCriticalError naming
            ' this method, instead of an empty statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The principal of row iRow of the first table; a blank principal when there is no such row.
    ''' </summary>
    Public Shared Function Populate_WMS_Principal(ByVal typConnection As IConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal iRow As Integer = 0) As cls_WMS_Principal
        Dim typPrincipal As New cls_WMS_Principal
        Try
            ' Any result other than _False (empty or error), or an iRow past the last row, returns
            ' the blank principal; e.g. 3 rows with iRow 3 gives 3 <= 3, so blank.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) <> TrueFalseErrorType._False OrElse dtsDataset.Tables(0).Rows.Count <= iRow Then Return typPrincipal
            With dtsDataset.Tables(0).Rows(iRow)
                typPrincipal.ID = CLng(.Item("ID"))
                ' Val on the text turns a null CustomerID into 0, which GetPrincipal reads as no
                ' customer; ID uses CLng directly, so a null there lands in the Catch.
                typPrincipal.CustomerID = CLng(Val(.Item("CustomerID").ToString))
                ' These columns are read only when the query returned them, so a narrower SELECT
                ' leaves the properties at their defaults.
                If .Table.Columns.Contains("AllowPickSlipWithoutStock") Then typPrincipal.AllowPickSlipWithoutStock = CType(CInt(Val(.Item("AllowPickSlipWithoutStock").ToString)), YesNoType)
                If .Table.Columns.Contains("DespatchLabelMELNEREXFormID") Then typPrincipal.DespatchLabelMELNEREXFormID = CLng(Val(.Item("DespatchLabelMELNEREXFormID").ToString))
                If .Table.Columns.Contains("CycleCountLength") Then typPrincipal.CycleCountLength = CInt(Val(.Item("CycleCountLength").ToString))
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPrincipal
    End Function

    ''' <summary>
    ''' The principal with this ID; unless bPrincipalOnly, its Customer is loaded too.
    ''' </summary>
    Public Shared Function GetPrincipal(ByVal typConnection As IConnectionVars, ByVal lPrincipalID As Long, Optional ByVal bPrincipalOnly As Boolean = False) As cls_WMS_Principal
        Return GetPrincipal(typConnection, " WHERE [ID] = @ID", bPrincipalOnly, New Hashtable From {{"@ID", lPrincipalID}})
    End Function

    ''' <summary>
    ''' The first principal that sSearchClause (with its own WHERE) selects; a blank principal when
    ''' none does. Unless bPrincipalOnly, its Customer is loaded too.
    ''' </summary>
    Public Shared Function GetPrincipal(ByVal typConnection As IConnectionVars, ByVal sSearchClause As String, Optional ByVal bPrincipalOnly As Boolean = False, Optional ByVal htParameters As Hashtable = Nothing) As cls_WMS_Principal
        Dim typPrincipal As New cls_WMS_Principal
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_WMS_Principal(typConnection, sSearchClause), "Table", htParameters)
            ' Only an error is reported here; an empty result falls through, and
            ' Populate_WMS_Principal returns a blank principal with ID 0.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typPrincipal
            End If
            ' Only row 0 is used, even when the clause matches several principals.
            typPrincipal = Populate_WMS_Principal(typConnection, dtsDataset, 0)
            ' The customer is loaded only for a real CustomerID and when bPrincipalOnly is False;
            ' otherwise Customer stays as the new entity left it.
            If Not bPrincipalOnly AndAlso typPrincipal.CustomerID > 0 Then
                typPrincipal.Customer = clsDebtor.GetDebtor(typPrincipal.CustomerID, typConnection, True)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPrincipal
    End Function

    ''' <summary>
    ''' Looks up a principal for the advanced text boxes (iGetDetails): by its ID, or by its customer's
    ''' number (code) or name (description). A code or description that matches more than one
    ''' principal fills nothing and returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            ' TOP 2 is enough to tell a unique match from an ambiguous one. The INNER JOIN means a
            ' principal whose CustomerID has no Debtor row is never found.
            Dim sSQL As String = " SELECT TOP 2 [WMS_Principal].[ID], [Debtor].[DebtorNo] AS [Code], [Debtor].[DebtorName] AS [Description] " &
                                 " FROM [WMS_Principal] INNER JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID] "
            Dim htParameters As New Hashtable
            Select Case eSearch
                Case AdvancedTextBox.eSearchField.ID
                    sSQL &= " WHERE [WMS_Principal].[ID] = @ID"
                    htParameters.Add("@ID", lID)
                Case AdvancedTextBox.eSearchField.Code
                    sSQL &= " WHERE [Debtor].[DebtorNo] = @Code"
                    ' Nothing becomes an empty string, so the parameter always has a value.
                    htParameters.Add("@Code", If(sCode, ""))
                Case AdvancedTextBox.eSearchField.Description
                    sSQL &= " WHERE [Debtor].[DebtorName] = @Description"
                    htParameters.Add("@Description", If(sDescription, ""))
                Case Else
                    ' Other search fields return False with the ByRef values untouched.
                    Return False
            End Select
            Dim dtsDetails As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL, "Table", htParameters)
            ' An error is reported and then falls to the final False; an empty result (True) also
            ' ends in False.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Two rows mean the code or name belongs to several principals, e.g. a debtor
                    ' name used twice, so nothing is filled.
                    If dtsDetails.Tables(0).Rows.Count > 1 Then Return False
                    With dtsDetails.Tables(0).Rows(0)
                        ' All three ByRef values are overwritten from the row, so a search by ID
                        ' also brings back the customer's number and name.
                        lID = CLng(.Item("ID"))
                        sCode = .Item("Code").ToString
                        sDescription = .Item("Description").ToString
                    End With
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
