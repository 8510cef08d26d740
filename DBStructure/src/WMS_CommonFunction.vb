''' <summary>
''' Helpers shared by the warehouse and inventory screens that depend on the system type (WMS,
''' IMS, IMS raw materials, RMS): the principal that stands for the company's own stock of that
''' system (e_IMS_PrincipalID) and the product look-up menu of that system.
''' </summary>
Public Class WMS_CommonFunction

    ''' <summary>
    ''' The principal ID of the system's own stock; 0 for WMS, where the principals are customers.
    ''' </summary>
    Public Shared Function GetIMS_PrincipalID(ByVal eSystemType As e_SystemType, ByVal typConnection As IConnectionVars) As Long
        Select Case eSystemType
            Case e_SystemType.WMS
                Return 0
            Case e_SystemType.IMS_RM
                Return e_IMS_PrincipalID.IMS_RM_PrincipalID
            Case e_SystemType.RMS
                Return e_IMS_PrincipalID.RMS_PrincipalID
            Case Else
                Return e_IMS_PrincipalID.IMS_PrincipalID
        End Select
    End Function

    ''' <summary>
    ''' The menu name of the product look-up list of the system type.
    ''' </summary>
    Public Shared Function GetProduct_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As IConnectionVars) As String
        Select Case eSystemType
            Case e_SystemType.WMS
                Return "mnuWMS_Product_Listbox"
            Case e_SystemType.IMS_RM
                Return "mnuIMS_RM_Product_Listbox"
            Case e_SystemType.RMS
                Return "mnuRMS_Product_Listbox"
            Case Else
                Return "mnuIMS_Product_Listbox"
        End Select
    End Function

End Class
