''' <summary>
''' Finds the pickup/delivery area of a suburb and postcode (PostCodeToDeliveryArea), with the
''' areas set for particular customers or customer groups (PostCodeToDeliveryAreaCustomer).
''' </summary>
Public Class clsPostcodeToDeliveryArea

    ''' <summary>
    ''' The active area link for the suburb and postcode. A customer's own area (or else its
    ''' customer group's) replaces the link's area and sets _IsDebtorOverride. With bCustomerOnly
    ''' only such an override counts; without one a new link (area 0) is returned.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryArea_Customer(ByVal sSuburb As String, ByVal sPostcode As String, ByVal lCustomerID As Long, ByVal lCustomerGroupID As Long,
                                                              ByVal typConnection As IConnectionVars, ByVal bCustomerOnly As Boolean) As cls_PostCodeToDeliveryArea
        ' This stays as it is (a new link with area 0) on a query error, when no active link
        ' matches, or when bCustomerOnly finds no override.
        Dim typArea As New cls_PostCodeToDeliveryArea
        Try
            ' The correlated subquery gives each link one override area. Because it sorts by
            ' CustomerID DESC, a row for the customer itself comes before group rows whose
            ' CustomerID is 0. The "<> 0" checks keep a customer or group ID of 0 from matching
            ' rows that leave that column 0, and ISNULL turns "no override" into 0.
            Dim sSQL As String = "SELECT P.*, ISNULL((SELECT TOP 1 C.[PickupDeliveryAreaID] FROM [PostCodeToDeliveryAreaCustomer] AS C WHERE C.[PostCodeToDeliveryAreaID] = P.[ID]" &
                                 " AND ((C.[CustomerID] = @CustomerID AND C.[CustomerID] <> 0) OR (C.[CustomerGroupID] = @CustomerGroupID AND C.[CustomerGroupID] <> 0))" &
                                 " ORDER BY C.[CustomerID] DESC), 0) AS [CustomerAreaID]" &
                                 " FROM [PostCodeToDeliveryArea] AS P WHERE P.[Active] = 1" &
                                 " AND P.[Suburb] = @Suburb" &
                                 " AND P.[PostCode] = @PostCode" &
                                 " ORDER BY P.[ID]"
            ' A Nothing suburb or postcode becomes an empty string, and both are trimmed before
            ' they are compared as parameters.
            Dim dtsAreas As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@CustomerID", lCustomerID}, {"@CustomerGroupID", lCustomerGroupID},
                                                                                                       {"@Suburb", If(sSuburb, "").Trim}, {"@PostCode", If(sPostcode, "").Trim}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsAreas)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim drwArea As DataRow = dtsAreas.Tables(0).Rows(0)
                    ' The first row in ID order that has an override wins; otherwise the lowest-ID
                    ' link is used. For example, rows ID 3 (CustomerAreaID 0) and ID 7
                    ' (CustomerAreaID 12) give link 7 with area 12 and _IsDebtorOverride set.
                    For Each drwRow As DataRow In dtsAreas.Tables(0).Rows
                        If Val(drwRow("CustomerAreaID").ToString) > 0 Then drwArea = drwRow : Exit For
                    Next
                    Dim lCustomerAreaID As Long = Val(drwArea("CustomerAreaID").ToString)
                    If bCustomerOnly AndAlso lCustomerAreaID <= 0 Then Return typArea
                    With typArea
                        .ID = Val(drwArea("ID").ToString)
                        .Suburb = drwArea("Suburb").ToString
                        .PostCode = drwArea("PostCode").ToString
                        .PickupDeliveryAreaID = Val(drwArea("PickupDeliveryAreaID").ToString)
                        ' This is set without reading the column, because the query only returns
                        ' rows with Active = 1.
                        .Active = YesNoType.Yes
                        If lCustomerAreaID > 0 Then
                            .PickupDeliveryAreaID = lCustomerAreaID
                            ._IsDebtorOverride = True
                        End If
                    End With
            End Select
        Catch ex As Exception
            ' After an exception, the fields filled before the failure are kept in the returned
            ' link.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typArea
    End Function

End Class
