Namespace Global.CentralHandlerLibrary

    ''' <summary>
    ''' The security object of a program (users, permissions, menu security), handed to the handler
    ''' as its SecurityObject. Compiled in BrataTec: its signatures name the tree list and accordion
    ''' controls, which this library does not reference.
    ''' </summary>
    Public Interface ISecurityInterface

        ReadOnly Property UserID As Long
        ReadOnly Property IsSuperUser As Boolean
        ReadOnly Property RestrictToWarehouses As Boolean
        Function FunctionExists(ByVal sName As String) As Boolean
        Function Permission(ByVal sName As String) As Boolean
        Function Login(ByVal sUsername As String, ByVal sPassword As String, ByVal bSSO As Boolean) As Boolean
        Function ChangePassword() As Form
        Function RemoveNodeSecurity(ByVal ndeCurrent As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode) As Boolean
        Function RemoveNodeSecurity(ByVal ndeCurrent As DevExpress.XtraBars.Navigation.AccordionControlElement) As Boolean
        Function RemoveMenuSecurity(ByVal sCode As String) As Boolean
        Function AddSelectedNodeSecurity(ByVal tlMenu As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList, ByVal eMenuItemType As LANTAVIA.Enums.enumLANTAVIAMenuItemType) As Boolean
        Function AddSelectedNodeSecurity(ByVal ndeCurrent As DevExpress.XtraBars.Navigation.AccordionControlElement, ByVal eMenuItemType As LANTAVIA.Enums.enumLANTAVIAMenuItemType) As Boolean
        Function AddMenuSecurity(ByVal sCode As String, ByVal sDescription As String, ByVal sParentCode As String, ByVal eType As LANTAVIA.Enums.enumFunctionType, Optional ByVal sNotes As String = "") As Boolean

    End Interface

End Namespace
