' Reads branch rows from [Branch]: GetSQL_Branch builds the SELECT, and Populate_Branch turns one
' result row into a cls_Branch. GetBranch chains the two to look up a branch by ID. GetDetails
' serves the lookup text box: it builds its own connection from the given handler, chooses the
' WHERE clause from the search field and fills the caller's ByRef ID, code and name from a single
' match. The queries pass their values as named parameters in a Hashtable.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Company branches ([Branch]: ID, Code, Name), shown with warehouses, depots and users. The
''' members are shared except GetDetails, which serves the AdvancedTextBox lookup.
''' </summary>
Public Class clsBranch
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' sCondition is added after a space only when it is non-empty, so it must be a complete
    ''' clause. The caller must supply any @ parameter it names in the GetDataSet Hashtable, as
    ''' GetBranch and GetDetails do.
    ''' </summary>
    Public Shared Function GetSQL_Branch(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        sSQL = " SELECT [ID], [Code], [Name] FROM [Branch] "
        If sCondition <> "" Then sSQL &= " " & sCondition
        Return sSQL
    End Function

    ''' <summary>
    ''' A new cls_Branch in every case; past the last row it keeps its initial values.
    ''' </summary>
    Public Shared Function Populate_Branch(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal iRow As Integer = 0) As cls_Branch
        Dim typBranch As New cls_Branch
        Try
            ' A Nothing dataset is reported with the connector's last error. A dataset with no
            ' table, or with too few rows, is not reported and gives the blank entity.
            If dtsDataset Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtsDataset.Tables.Count > 0 AndAlso dtsDataset.Tables(0).Rows.Count > iRow Then
                With dtsDataset.Tables(0).Rows(iRow)
                    typBranch.Code = .Item("Code").ToString
                    typBranch.Name = .Item("Name").ToString
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBranch
    End Function

    Public Shared Function GetBranch(ByVal lBranchID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_Branch
        ' Only row 0 is read, so an ID with no branch gives a blank entity.
        Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_Branch(typConnection, " WHERE [ID] = @ID"), "Table", New Hashtable From {{"@ID", lBranchID}})
        Return Populate_Branch(typConnection, dtsDataset, 0)
    End Function

    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim typConnection As LANTAVIA.Interfaces.IConnectionVars
            Dim clsManageParameters As New ManageParameters.clsManageParameters
            clsManageParameters.CentralHandler = chlHandler
            ' The interface signature carries no connection, so one is built on each call from the
            ' handler's database and multilingual objects.
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, clsManageParameters)

            Select Case eSearch
                Case AdvancedTextBox.eSearchField.SearchedByID
                    sSQL = GetSQL_Branch(typConnection, " WHERE [ID] = @ID")
                Case AdvancedTextBox.eSearchField.SearchedByCode
                    sSQL = GetSQL_Branch(typConnection, " WHERE [Code] = @Code")
                Case Else
                    sSQL = GetSQL_Branch(typConnection, " WHERE [Name] = @Name")
            End Select

            ' All three parameters are always supplied, and the SQL uses only the one its clause
            ' names. A Nothing code or name is sent as an empty string.
            dsData = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ID", lID}, {"@Code", If(sCode, "")}, {"@Name", If(sDescription, "")}})

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType._True
                    Return False
                Case Else
                    ' A code or name found more than once fills nothing in.
                    If dsData.Tables(0).Rows.Count > 1 Then Return False
                    ' On a single match all three ByRef values are overwritten. For example, a
                    ' search by a unique code also returns that branch's ID and name.
                    lID = CLng(dsData.Tables(0).Rows(0)("ID"))
                    sCode = dsData.Tables(0).Rows(0)("Code").ToString
                    sDescription = dsData.Tables(0).Rows(0)("Name").ToString
                    Return True
            End Select
        Catch ex As Exception
            ' The passed handler is used here because typConnection is declared inside the Try and
            ' is out of scope in the Catch.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
