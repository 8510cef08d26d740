Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' The BAS (tax report) categories are the parameters of group BAS_CATEGORY, whose Code is the
''' category's label (G14, W01, 01C ...), the name of the matching eBASCategories member.
''' </summary>
Public Class clsBASCategory

    ''' <summary>
    ''' The Param ID of a BAS category, found by its code. 0 when the category is not set up.
    ''' </summary>
    Public Shared Function GetBASCategoryID(ByVal eCategory As eBASCategories, ByVal typConnection As IConnectionVars) As Long
        Try
            Dim sCode As String = ""
            ' Several names can share one value (G14 and Zahlungsbedingungen); the code is the
            ' three-character label, without the underscore that digits need in an identifier.
            For Each sName As String In [Enum].GetNames(GetType(eBASCategories))
                If CInt([Enum].Parse(GetType(eBASCategories), sName)) = CInt(eCategory) AndAlso sName.TrimStart("_"c).Length = 3 Then
                    sCode = sName.TrimStart("_"c)
                    Exit For
                End If
            Next
            If sCode = "" Then Return 0
            Return typConnection.prmParameters.GetParamID("BAS_CATEGORY", SearchParam_Types.Code_EqualTo, sCode, SearchParam_SortByTypes.Code)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

End Class
