Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Prospective customers of the CRM ([CRM_Prospect], numbered by the CRM_PROSPECT auto number),
''' quoted and written to before they become debtors.
''' </summary>
Public Class clsProspect

    ''' <summary>
    ''' The prospect with this ID (a blank prospect when there is none); unless bHeaderOnly, its
    ''' postal address too.
    ''' </summary>
    Public Shared Function GetProspect(ByVal lProspectID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_Prospect
        Dim typProspect As New cls_Prospect
        Try
            Dim dtsProspect As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ProspectNo], [ProspectName], [PostalAddressID], [PostalContactPerson] FROM [CRM_Prospect] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lProspectID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProspect)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsProspect.Tables(0).Rows(0)
                        typProspect.ProspectNo = .Item("ProspectNo").ToString
                        typProspect.ProspectName = .Item("ProspectName").ToString
                        If Not IsDBNull(.Item("PostalAddressID")) Then typProspect.PostalAddressID = CLng(.Item("PostalAddressID"))
                        typProspect.PostalContactPerson = .Item("PostalContactPerson").ToString
                    End With
                    If Not bHeaderOnly AndAlso typProspect.PostalAddressID > 0 Then clsAddress.GetAddress(typConnection, typProspect.PostalAddressID, typProspect.PostalAddress)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProspect
    End Function

End Class
