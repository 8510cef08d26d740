Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The parameter lists of the [Param] table, read through CentralHandler.DatabaseObject (an
''' IDatabaseInterface, late-bound) with their values as parameters. Code and Description come
''' from [Param_ML] of the handler's current language where that has a value. Errors are reported
''' through CentralHandler.Err_Handler.
''' </summary>
Public Class clsManageParameters
    Implements IManageParameters

    Private Shared ReadOnly _dicFieldCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public Property CentralHandler As CentralHandlerLibrary.IHandler Implements IManageParameters.CentralHandler

    Public Sub New()
    End Sub

    Public Sub New(ByVal chlHandler As CentralHandlerLibrary.IHandler)
        CentralHandler = chlHandler
    End Sub

#Region "Reading"

    ''' <summary>
    ''' Rows of list sParam that meet sWhere (SQL over the [Param] columns, its values given in
    ''' oNamesAndValues as name/value pairs), ordered by sOrderBy, in a table named "Table".
    ''' </summary>
    Private Function GetParamTable(ByVal sParam As String, ByVal sWhere As String, ByVal sOrderBy As String, ByVal ParamArray oNamesAndValues() As Object) As DataTable
        Dim lLanguageID As Long = 1
        If CentralHandler.Language IsNot Nothing Then lLanguageID = CentralHandler.Language.CurrentLanguageID
        Dim sSQL As String = "SELECT [Param].*, [Param_ML].[Code] AS [ML_Code], [Param_ML].[Description] AS [ML_Description] FROM [Param] " &
                             " LEFT JOIN [Param_ML] ON [Param_ML].[ParamID] = [Param].[ID] AND [Param_ML].[LanguageID] = @LanguageID " &
                             " WHERE [Param].[Param] = @Param"
        If sWhere <> "" Then sSQL &= " AND (" & sWhere & ")"
        If sOrderBy <> "" Then sSQL &= " ORDER BY " & sOrderBy

        Dim lstValues As New List(Of Object)({"@LanguageID", lLanguageID, "@Param", sParam})
        lstValues.AddRange(oNamesAndValues)
        Dim dtbParams As DataTable = CentralHandlerLibrary.Handler.GetDataTable(CentralHandler.DatabaseObject, sSQL, lstValues.ToArray)

        dtbParams.Columns("Code").ReadOnly = False
        dtbParams.Columns("Description").ReadOnly = False
        For Each drwParam As DataRow In dtbParams.Rows
            If Not IsDBNull(drwParam("ML_Code")) AndAlso drwParam("ML_Code").ToString <> "" Then drwParam("Code") = drwParam("ML_Code")
            If Not IsDBNull(drwParam("ML_Description")) AndAlso drwParam("ML_Description").ToString <> "" Then drwParam("Description") = drwParam("ML_Description")
        Next
        dtbParams.Columns.Remove("ML_Code")
        dtbParams.Columns.Remove("ML_Description")
        dtbParams.AcceptChanges()
        Return dtbParams
    End Function

    ''' <summary>
    ''' sCondition is the caller's own SQL over the [Param] columns (for example "FlagField1 = 1").
    ''' bIncludeSorting orders the rows by Code. Nothing is returned after an error.
    ''' </summary>
    Public Function GetParamDataset(ByVal sParam As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bIncludeSorting As Boolean = False, Optional ByVal sCondition As String = "") As DataSet Implements IManageParameters.GetParamDataset
        Try
            Dim sWhere As String = If(sCondition Is Nothing, "", sCondition.Trim)
            If bActiveOnly Then sWhere = If(sWhere = "", "", "(" & sWhere & ") AND ") & "[Param].[Active] = 1"
            Dim dtsParams As New DataSet
            dtsParams.Tables.Add(GetParamTable(sParam, sWhere, If(bIncludeSorting, "[Param].[Code]", "")))
            Return dtsParams
        Catch ex As Exception
            CentralHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    Public Function GetParamDataView(ByVal sParam As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bIncludeSorting As Boolean = False, Optional ByVal sCondition As String = "") As DataView Implements IManageParameters.GetParamDataView
        Dim dtsParams As DataSet = GetParamDataset(sParam, bActiveOnly, bIncludeSorting, sCondition)
        If dtsParams Is Nothing Then Return Nothing
        Return dtsParams.Tables(0).DefaultView
    End Function

    ''' <summary>
    ''' The condition that eSearchType puts on @SearchKey: equality on the column it stands for
    ''' (ID, Code, NumField1, FlagField1, ...), a prefix match for Code_SearchLIKE and Description.
    ''' Mapped by value, so other names of the same member map alike.
    ''' </summary>
    Private Shared Function GetSearchCondition(ByVal eSearchType As SearchParam_Types, ByRef sSearchKey As String) As String
        Dim iValue As Integer = CInt(eSearchType)
        Select Case iValue
            Case SearchParam_Types.ID
                Return "[Param].[ID] = @SearchKey"
            Case SearchParam_Types.Code_SearchLIKE
                sSearchKey &= "%"
                Return "[Param].[Code] LIKE @SearchKey"
            Case SearchParam_Types.Description
                sSearchKey &= "%"
                Return "[Param].[Description] LIKE @SearchKey"
            Case SearchParam_Types.NumField1 To SearchParam_Types.NumField5
                Return "[Param].[NumField" & (iValue - SearchParam_Types.NumField1 + 1) & "] = @SearchKey"
            Case SearchParam_Types.FlagField1 To SearchParam_Types.FlagField5
                Return "[Param].[FlagField" & (iValue - SearchParam_Types.FlagField1 + 1) & "] = @SearchKey"
            Case SearchParam_Types.Numfield6 To SearchParam_Types.Numfield10
                Return "[Param].[NumField" & (iValue - SearchParam_Types.Numfield6 + 6) & "] = @SearchKey"
            Case Else
                Return "[Param].[Code] = @SearchKey"
        End Select
    End Function

    ''' <summary>
    ''' The column eField stands for, mapped by value; Code for a value it does not name.
    ''' </summary>
    Private Shared Function GetColumnName(ByVal eField As SearchParam_SortByTypes) As String
        Dim iValue As Integer = CInt(eField)
        Select Case iValue
            Case SearchParam_SortByTypes.Description : Return "[Param].[Description]"
            Case SearchParam_SortByTypes.ID : Return "[Param].[ID]"
            Case SearchParam_SortByTypes.NumField1, SearchParam_SortByTypes.NumField2
                Return "[Param].[NumField" & (iValue - SearchParam_SortByTypes.NumField1 + 1) & "]"
            Case SearchParam_SortByTypes.NumField3 To SearchParam_SortByTypes.NumField5
                Return "[Param].[NumField" & (iValue - SearchParam_SortByTypes.NumField3 + 3) & "]"
            Case SearchParam_SortByTypes.FlagField1 To SearchParam_SortByTypes.FlagField5
                Return "[Param].[FlagField" & (iValue - SearchParam_SortByTypes.FlagField1 + 1) & "]"
            Case SearchParam_SortByTypes.TextField1 To SearchParam_SortByTypes.TextField5
                Return "[Param].[TextField" & (iValue - SearchParam_SortByTypes.TextField1 + 1) & "]"
            Case Else
                Return "[Param].[Code]"
        End Select
    End Function

    ''' <summary>
    ''' Rows of the list matching the search (all rows when sSearchKey is empty) and the
    ''' "INNERSQL" condition of htOptions, if any.
    ''' </summary>
    Private Function SearchParam(ByVal sParam As String, ByVal eSearchType As SearchParam_Types, ByVal sSearchKey As String,
                                 ByVal eSortBy As SearchParam_SortByTypes, ByVal htOptions As Hashtable) As DataTable
        Dim sWhere As String = ""
        If Not String.IsNullOrEmpty(sSearchKey) Then sWhere = GetSearchCondition(eSearchType, sSearchKey)
        If htOptions IsNot Nothing AndAlso htOptions.ContainsKey("INNERSQL") AndAlso CStr(htOptions("INNERSQL")).Trim <> "" Then
            sWhere = If(sWhere = "", "", sWhere & " AND ") & "(" & CStr(htOptions("INNERSQL")) & ")"
        End If
        Return GetParamTable(sParam, sWhere, GetColumnName(eSortBy), "@SearchKey", sSearchKey)
    End Function

    ''' <summary>
    ''' The ID of the first row found, in eSortBy order; 0 when none.
    ''' </summary>
    Public Function GetParamID(ByVal sParam As String, Optional ByVal eSearchType As SearchParam_Types = SearchParam_Types.Code_EqualTo, Optional ByVal sSearchKey As String = "", Optional ByVal enumSortBy As SearchParam_SortByTypes = SearchParam_SortByTypes.Code) As Long Implements IManageParameters.GetParamID
        Try
            Dim dtbParams As DataTable = SearchParam(sParam, eSearchType, sSearchKey, enumSortBy, Nothing)
            If dtbParams.Rows.Count > 0 Then Return CLng(dtbParams.Rows(0)("ID"))
        Catch ex As Exception
            CentralHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Whether none, one or many rows match; lID gets the ID of the only (or first) match, 0 when none.
    ''' </summary>
    Public Function SearchParamID(ByVal sParam As String, ByVal eSearchType As SearchParam_Types, ByVal sSearchKey As String, ByRef lID As Long, ByVal htOptions As Hashtable) As RecordsFound Implements IManageParameters.SearchParamID
        lID = 0
        Try
            Dim dtbParams As DataTable = SearchParam(sParam, eSearchType, sSearchKey, SearchParam_SortByTypes.Code, htOptions)
            If dtbParams.Rows.Count = 0 Then Return RecordsFound.FOUND_NONE
            lID = CLng(dtbParams.Rows(0)("ID"))
            Return If(dtbParams.Rows.Count = 1, RecordsFound.FOUND_ONE, RecordsFound.FOUND_MANY)
        Catch ex As Exception
            CentralHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return RecordsFound.FOUND_NONE
    End Function

    ''' <summary>
    ''' The first row of the list in Code order; an empty class when the list has none.
    ''' </summary>
    Public Function GetParamClass(ByVal sParam As String) As cls_Param Implements IManageParameters.GetParamClass
        Return GetFirstParam(sParam, "", "[Param].[Code]")
    End Function

    Public Function GetParamClass(ByVal sParam As String, ByVal lID As Long) As cls_Param Implements IManageParameters.GetParamClass
        Return GetFirstParam(sParam, "[Param].[ID] = @Value", "", "@Value", lID)
    End Function

    ''' <summary>
    ''' The first row whose column eSearchField equals oSearchValue.
    ''' </summary>
    Public Function GetParamClass(ByVal sParam As String, ByVal eSearchField As SearchParam_SortByTypes, ByVal oSearchValue As Object) As cls_Param Implements IManageParameters.GetParamClass
        Return GetFirstParam(sParam, GetColumnName(eSearchField) & " = @Value", "", "@Value", oSearchValue)
    End Function

    Private Function GetFirstParam(ByVal sParam As String, ByVal sWhere As String, ByVal sOrderBy As String, ByVal ParamArray oNamesAndValues() As Object) As cls_Param
        Try
            Dim dtsParams As New DataSet
            dtsParams.Tables.Add(GetParamTable(sParam, sWhere, sOrderBy, oNamesAndValues))
            If dtsParams.Tables(0).Rows.Count > 0 Then Return PopulateParam(dtsParams, 0)
        Catch ex As Exception
            CentralHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_Param
    End Function

    ''' <summary>
    ''' A class from row iRow of the first table: each column fills the property of its name, a
    ''' NULL leaves the property at its default.
    ''' </summary>
    Public Function PopulateParam(ByVal dtsParams As DataSet, ByVal iRow As Integer) As cls_Param Implements IManageParameters.PopulateParam
        Dim typParam As New cls_Param
        Try
            Dim drwParam As DataRow = dtsParams.Tables(0).Rows(iRow)
            For Each dclColumn As DataColumn In drwParam.Table.Columns
                Dim prpField As PropertyInfo = GetType(cls_Param).GetProperty(dclColumn.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prpField Is Nothing OrElse Not prpField.CanWrite OrElse IsDBNull(drwParam(dclColumn)) Then Continue For
                Dim oValue As Object = drwParam(dclColumn)
                If prpField.PropertyType.IsEnum Then
                    oValue = [Enum].ToObject(prpField.PropertyType, Convert.ToInt32(oValue))
                Else
                    oValue = Convert.ChangeType(oValue, prpField.PropertyType)
                End If
                prpField.SetValue(typParam, oValue, Nothing)
            Next
        Catch ex As Exception
            CentralHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typParam
    End Function

#End Region

#Region "Field counts"

    ''' <summary>
    ''' How many columns of the [Param] table start with sPrefix (for example NumField1 to
    ''' NumField13 give 13), read once per process.
    ''' </summary>
    Private Function GetFieldCount(ByVal sPrefix As String) As Integer
        Try
            SyncLock _dicFieldCounts
                If _dicFieldCounts.Count = 0 Then
                    Dim dtbColumns As DataTable = CentralHandlerLibrary.Handler.GetDataTable(CentralHandler.DatabaseObject, "SELECT * FROM [Param] WHERE 1 = 0", New Object() {})
                    For Each sField As String In {"NumField", "TextField", "FlagField", "DateField"}
                        _dicFieldCounts(sField) = dtbColumns.Columns.Cast(Of DataColumn).Count(Function(dclColumn) dclColumn.ColumnName.StartsWith(sField, StringComparison.OrdinalIgnoreCase))
                    Next
                End If
                Return _dicFieldCounts(sPrefix)
            End SyncLock
        Catch ex As Exception
            CentralHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    Public Function GetNumberNumFields() As Integer Implements IManageParameters.GetNumberNumFields
        Return GetFieldCount("NumField")
    End Function

    Public Function GetNumberTextFields() As Integer Implements IManageParameters.GetNumberTextFields
        Return GetFieldCount("TextField")
    End Function

    Public Function GetNumberFlagFields() As Integer Implements IManageParameters.GetNumberFlagFields
        Return GetFieldCount("FlagField")
    End Function

    Public Function GetNumberDateFields() As Integer Implements IManageParameters.GetNumberDateFields
        Return GetFieldCount("DateField")
    End Function

#End Region

#Region "Browsing"

    ''' <summary>
    ''' Lets the user pick a row of the list and puts its ID, Code and Description into txtBrowse
    ''' (a lookup text box, late-bound). txtBrowse.Text is the starting search.
    ''' </summary>
    Public Sub BrowseParameter(ByVal sParam As String, ByVal txtBrowse As Object) Implements IManageParameters.BrowseParameter
        Dim lID As Long
        BrowseParameter(sParam, txtBrowse, Nothing, lID, CStr(txtBrowse.Text), Nothing)
    End Sub

    Public Sub BrowseParameter(ByVal sParam As String, ByRef lID As Long, ByVal sSearchKey As String, ByVal htOptions As Hashtable) Implements IManageParameters.BrowseParameter
        BrowseParameter(sParam, Nothing, Nothing, lID, sSearchKey, htOptions)
    End Sub

    ''' <summary>
    ''' Shows the active rows whose Code or Description starts with sSearchKey (and that meet the
    ''' "INNERSQL" condition of htOptions) in a list; lID gets the chosen row's ID, 0 when the user
    ''' cancels. No list is shown while the handler suppresses its messages (a server).
    ''' </summary>
    Public Sub BrowseParameter(ByVal sParam As String, ByVal txtBrowse As Object, ByVal frmOwner As Object, ByRef lID As Long, ByVal sSearchKey As String, ByVal htOptions As Hashtable) Implements IManageParameters.BrowseParameter
        lID = 0
        Try
            If CentralHandler.SuppressMessages Then Exit Sub
            Dim dtbParams As DataTable = SearchParam(sParam, SearchParam_Types.Code_SearchLIKE, "", SearchParam_SortByTypes.Code, htOptions)
            If dtbParams.Columns.Contains("Active") Then
                For Each drwInactive As DataRow In dtbParams.Select("Active = 0")
                    drwInactive.Delete()
                Next
                dtbParams.AcceptChanges()
            End If
            Dim dtvParams As New DataView(dtbParams)
            Using frmBrowse As New frmBrowseParameter(sParam, dtvParams, sSearchKey)
                If frmBrowse.ShowDialog(TryCast(frmOwner, IWin32Window)) <> DialogResult.OK OrElse frmBrowse.SelectedRow Is Nothing Then Exit Sub
                lID = CLng(frmBrowse.SelectedRow("ID"))
                If txtBrowse IsNot Nothing Then
                    txtBrowse.ID = lID
                    txtBrowse.Code = frmBrowse.SelectedRow("Code").ToString
                    txtBrowse.Description = frmBrowse.SelectedRow("Description").ToString
                    txtBrowse.Text = frmBrowse.SelectedRow("Code").ToString
                End If
            End Using
        Catch ex As Exception
            CentralHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shows in txtOutput the Code and Description of row txtOutput.ID of a table that is not a
    ''' parameter list: the REFERENCE_TABLE row lReferenceTableID names it in its Code.
    ''' </summary>
    Public Sub GetNonParamDetails(ByVal lReferenceTableID As Long, ByVal txtOutput As Object) Implements IManageParameters.GetNonParamDetails
        Try
            Dim typTable As cls_Param = GetParamClass("REFERENCE_TABLE", lReferenceTableID)
            If typTable.ID = 0 OrElse typTable.Code = "" Then Exit Sub
            Dim dtbRow As DataTable = CentralHandlerLibrary.Handler.GetDataTable(CentralHandler.DatabaseObject, "SELECT [Code], [Description] FROM [" & typTable.Code.Replace("]", "]]") & "] WHERE [ID] = @ID",
                                                   New Object() {"@ID", CLng(txtOutput.ID)})
            If dtbRow.Rows.Count = 0 Then Exit Sub
            txtOutput.Code = dtbRow.Rows(0)("Code").ToString
            txtOutput.Description = dtbRow.Rows(0)("Description").ToString
            txtOutput.Text = dtbRow.Rows(0)("Code").ToString
        Catch ex As Exception
            CentralHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
