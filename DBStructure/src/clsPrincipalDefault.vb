' Loads a principal's default settings for one warehouse and product group, falling back to the
' all-group row, and maps that single row into cls_WMS_PrincipalDefault.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' A principal's defaults per warehouse and product group ([WMS_PrincipalDefault]).
''' </summary>
Public Class clsPrincipalDefault

    ''' <summary>
    ''' The defaults of the principal in the warehouse for the product group, or, when the group
    ''' has none, those for all groups (ProductGroupID 0); a blank entry (ID 0) when neither exists.
    ''' </summary>
    Public Shared Function GetPrincipalDefault(lPrincipalID As Long, lWarehouseID As Long, lProductGroupID As Long, typConnection As IConnectionVars) As cls_WMS_PrincipalDefault
        Dim typDefault As New cls_WMS_PrincipalDefault
        Try
            ' IN (0, @ProductGroupID) with ORDER BY DESC puts the specific group first; e.g. group
            ' 7 with rows for 7 and 0 returns 7 then 0, and only the first row is read. Passing
            ' group 0 matches only the all-group row.
            Dim sSQL As String = " SELECT [ID], [PrincipalID], [WarehouseID], [ProductGroupID], [StockOrderChargingUOM] FROM [WMS_PrincipalDefault] " &
                                 " WHERE [PrincipalID] = @PrincipalID AND [WarehouseID] = @WarehouseID" &
                                 " AND [ProductGroupID] IN (0, @ProductGroupID) ORDER BY [ProductGroupID] DESC "
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@PrincipalID", lPrincipalID}, {"@WarehouseID", lWarehouseID}, {"@ProductGroupID", lProductGroupID}})
            ' An empty result leaves typDefault blank with ID 0, which is how callers can tell no
            ' default exists; an error is reported and also returns that blank entry.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    With dtsDataset.Tables(0).Rows(0)
                        typDefault.ID = CLng(.Item("ID"))
                        ' Val maps null columns to 0, while a null ID goes through CLng and lands
                        ' in the Catch.
                        typDefault.PrincipalID = CLng(Val(.Item("PrincipalID").ToString))
                        typDefault.WarehouseID = CLng(Val(.Item("WarehouseID").ToString))
                        typDefault.ProductGroupID = CLng(Val(.Item("ProductGroupID").ToString))
                        typDefault.StockOrderChargingUOM = CLng(Val(.Item("StockOrderChargingUOM").ToString))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDefault
    End Function

End Class
