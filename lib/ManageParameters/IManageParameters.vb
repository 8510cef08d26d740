' Declares the parameter-list operations that clsManageParameters implements and clsParam calls:
' every read filters [Param] by list name, and browsing shows a pick list over the same search.
' CentralHandler must be set before other members are used, since reads and error reports both go
' through it.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Reads the parameter lists of the [Param] table (one list per [Param] name, rows with Code,
''' Description, NumField, FlagField, TextField and DateField columns) through the central
''' handler's database object, and lets the user browse a list.
''' </summary>
Public Interface IManageParameters

    Property CentralHandler As CentralHandlerLibrary.IHandler

    ''' <summary>
    ''' In clsManageParameters, bActiveOnly wraps sCondition with an [Active] = 1 test; an error is
    ''' reported and Nothing returned.
    ''' </summary>
    Function GetParamDataset(ByVal sParam As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bIncludeSorting As Boolean = False, Optional ByVal sCondition As String = "") As DataSet
    Function GetParamDataView(ByVal sParam As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bIncludeSorting As Boolean = False, Optional ByVal sCondition As String = "") As DataView
    Function GetParamID(ByVal sParam As String, Optional ByVal eSearchType As SearchParam_Types = SearchParam_Types.Code_EqualTo, Optional ByVal sSearchKey As String = "", Optional ByVal enumSortBy As SearchParam_SortByTypes = SearchParam_SortByTypes.Code) As Long
    ''' <summary>
    ''' With several matches the result is FOUND_MANY and lID takes the first match in Code order.
    ''' </summary>
    Function SearchParamID(ByVal sParam As String, ByVal eSearchType As SearchParam_Types, ByVal sSearchKey As String, ByRef lID As Long, ByVal htOptions As Hashtable) As RecordsFound
    Function GetParamClass(ByVal sParam As String) As cls_Param
    Function GetParamClass(ByVal sParam As String, ByVal lID As Long) As cls_Param
    Function GetParamClass(ByVal sParam As String, ByVal eSearchField As SearchParam_SortByTypes, ByVal oSearchValue As Object) As cls_Param
    Function PopulateParam(ByVal dtsParams As DataSet, ByVal iRow As Integer) As cls_Param
    Sub BrowseParameter(ByVal sParam As String, ByVal txtBrowse As Object)
    Sub BrowseParameter(ByVal sParam As String, ByRef lID As Long, ByVal sSearchKey As String, ByVal htOptions As Hashtable)
    ''' <summary>
    ''' lID is 0 after a cancel, after an error, or when messages are suppressed.
    ''' </summary>
    Sub BrowseParameter(ByVal sParam As String, ByVal txtBrowse As Object, ByVal frmOwner As Object, ByRef lID As Long, ByVal sSearchKey As String, ByVal htOptions As Hashtable)
    Sub GetNonParamDetails(ByVal lReferenceTableID As Long, ByVal txtOutput As Object)
    ''' <summary>
    ''' The counts are read once per process and shared by all instances.
    ''' </summary>
    Function GetNumberNumFields() As Integer
    Function GetNumberTextFields() As Integer
    Function GetNumberFlagFields() As Integer
    Function GetNumberDateFields() As Integer

End Interface
