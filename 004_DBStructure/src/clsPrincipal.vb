Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The warehouse principals ([WMS_Principal]): the customer (debtor) whose stock a warehouse
''' holds, with the principal's own settings.
''' </summary>
Public Class clsPrincipal

    Public Shared Function GetSQL_WMS_Principal(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT [WMS_Principal].* FROM [WMS_Principal] " & sCondition
        Catch ex As Exception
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
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) <> TrueFalseErrorType._False OrElse dtsDataset.Tables(0).Rows.Count <= iRow Then Return typPrincipal
            With dtsDataset.Tables(0).Rows(iRow)
                typPrincipal.ID = CLng(.Item("ID"))
                typPrincipal.CustomerID = CLng(Val(.Item("CustomerID").ToString))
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
        Return GetPrincipal(typConnection, " WHERE [ID] = " & lPrincipalID, bPrincipalOnly)
    End Function

    ''' <summary>
    ''' The first principal that sSearchClause (with its own WHERE) selects; a blank principal when
    ''' none does. Unless bPrincipalOnly, its Customer is loaded too.
    ''' </summary>
    Public Shared Function GetPrincipal(ByVal typConnection As IConnectionVars, ByVal sSearchClause As String, Optional ByVal bPrincipalOnly As Boolean = False) As cls_WMS_Principal
        Dim typPrincipal As New cls_WMS_Principal
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_WMS_Principal(typConnection, sSearchClause))
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typPrincipal
            End If
            typPrincipal = Populate_WMS_Principal(typConnection, dtsDataset, 0)
            If Not bPrincipalOnly AndAlso typPrincipal.CustomerID > 0 Then
                typPrincipal.Customer = clsDebtor.GetDebtor(typPrincipal.CustomerID, typConnection, True)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPrincipal
    End Function

End Class
