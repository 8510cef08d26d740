' Caches unit-of-measure parameter records in two shared hashtables, one keyed by lower-cased code
' and one by UOM type, so repeated lookups skip the parameter store. Entries are added on the
' first lookup and are not removed here.
Imports DBConnector
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports System.Data.SqlClient
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports ManageParameters
Imports Multilingual
Public Class clsUnitOfMeasure_Cached

    Private Shared _hstID As New Hashtable
    Private Shared _hstID_Type As New Hashtable


    Public Shared Function GetClass(ByVal sCode As String, ByVal typConnection As IConnectionVars) As cls_Param
        Dim typParam As New cls_Param

        Try
            Dim sID As String = ""

            ' Lower-casing the key lets codes that differ only in case share one entry, although
            ' the first fetch uses the code as given.
            sID = sCode.ToLower()

            If IsNothing(_hstID(sID)) Then
                typParam = typConnection.prmParameters.GetParamClass("UNIT_OF_MEASURE", SearchParam_SortByTypes.ID, sCode)
                _hstID(sID) = typParam
            Else
                typParam = _hstID(sID)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try
        Return typParam


    End Function
    Public Shared Function GetClass(ByVal eType As eUOMType, ByVal typConnection As IConnectionVars) As cls_Param
        Dim typParam As New cls_Param

        Try
            If IsNothing(_hstID_Type(eType)) Then
                ' Finds the parameter ID of this UOM type, then fetches the unit whose parent is
                ' that type.
                Dim lTypeID As Long = Val(typConnection.prmParameters.GetParamID("UOM_TYPE", SearchParam_Types.ParamCodeParamDesc, eType, SearchParam_SortByTypes.ParamCode))
                ' An unknown type returns an empty record that is not cached, so it is looked up
                ' again on the next call.
                If lTypeID < 1 Then Return typParam
                typParam = typConnection.prmParameters.GetParamClass("UNIT_OF_MEASURE", SearchParam_SortByTypes.ParentID, lTypeID)

                _hstID_Type(eType) = typParam
            Else
                typParam = _hstID_Type(eType)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try
        Return typParam


    End Function
End Class
