''' <summary>
''' Builds booking request objects for a manifest from database rows that describe consignments and
''' transport packages. CreateBookingsRequests asks GetSQL_RetreiveBookingData for one query
''' covering both ID lists and runs it through the connection's connector. It then passes each
''' result row, with the manifest ID, to MapConsignmentDataToBookingRequest. That method fills a
''' cls_CreateBookingRequest from the row's dimensions and weights, plus the consignment and
''' manifest entities it loads. Errors go to the connection's chlHandler rather than being thrown.
''' </summary>
Public Class clsEDEABusiness
    Public Shared Function CreateBookingsRequests(lstConsignmentIDs As List(Of Long), lstTransportPackages As List(Of Long), lManifestID As Long, typConnection As clsConnectionVars) As List(Of cls_CreateBookingRequest)
        Try
            Dim lstBookingsRequests As New List(Of cls_CreateBookingRequest)
            ' The query returns one row per consignment or package and distinct dimension/tare
            ' combination, so the list can hold more requests than there are IDs.
            Dim strSQL As String = GetSQL_RetreiveBookingData(lstConsignmentIDs, lstTransportPackages)

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Only an Err result stops early: the handler gets the connector's last exception and
            ' the caller gets an empty list, so an empty list alone does not tell failure from no
            ' rows.
            If typConnection.dbcConnector.DatasetIsEmpty(dsData) = LANTAVIA.Enums.TrueFalseErrorType.Err Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return lstBookingsRequests
            End If

            ' Only the first table is read; it holds the consignment rows and, after the UNION
            ' ALL, the transport package rows.
            For Each rowConsign As DataRow In dsData.Tables.Item(0).Rows
                Dim typBookingRequest As New cls_CreateBookingRequest

                ' The request is filled in place by the mapper, which loads the consignment and
                ' the manifest again for every row.
                MapConsignmentDataToBookingRequest(rowConsign, lManifestID, typBookingRequest, typConnection)

                lstBookingsRequests.Add(typBookingRequest)
            Next

            'Returns the boking request
            Return lstBookingsRequests
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function CreateCancelBookingRequests(lstConsignmentIDs As List(Of Long), lstTransportPackages As List(Of Long), typConnection As clsConnectionVars) As List(Of cls_CancelBookingRequest)
        Dim lstCancelBookingsRequests As New List(Of cls_CancelBookingRequest)

    End Function

    ''' <summary>
    ''' Returns an empty string when both lists are empty, otherwise one or two SELECTs joined by
    ''' UNION ALL. IDs are written straight into IN lists, so [5, 9] gives "WHERE TMS_Consignment.ID
    ''' in (5,9)".
    ''' </summary>
    Private Shared Function GetSQL_RetreiveBookingData(lstConsignmentIDs As List(Of Long), lstTransportPackages As List(Of Long)) As String
        Dim strSQL, strSelectStatement As String
        strSQL = ""

        'Builds the filter for the consignments
        If lstConsignmentIDs.Count > 0 Then
            strSelectStatement = ""
            strSelectStatement += " SELECT TMS_Consignment.ID AS ConsignmentID"
            ' TransportPackageID is fixed at 0 so consignment rows line up column for column with
            ' the package SELECT, which does the reverse with ConsignmentID.
            strSelectStatement += " , 0 as TransportPackageID"
            strSelectStatement += " , TMS_Consignment.Consignment_Number"
            strSelectStatement += " , TMS_Consignment.TotalWeight"

            'Container Dimensions retreived by container type
            strSelectStatement += " , ISNULL(P_ContainerType.NumField1, Fleet.BodySizeInternalLength) AS [Length]"
            ' Each dimension comes from the container type's Param number field when it is not
            ' NULL, otherwise from the fleet unit's internal body size; NumField3 NULL and
            ' BodySizeInternaWidth 2.4 give Width 2.4.
            strSelectStatement += " , ISNULL(P_ContainerType.NumField3, Fleet.BodySizeInternaWidth) AS [Width]"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField4, Fleet.BodySizeInternaHeight) AS [Height]"
            ' Adds the consignment weight to the first non-NULL of fleet tare and container
            ' weight: TotalWeight 1200, Tare NULL and container Weight 2300 give 3500, and all
            ' three NULL give 0.
            strSelectStatement += " , ISNULL(TMS_Consignment.TotalWeight, 0) + COALESCE(Fleet.Tare, TMS_Container.Weight, 0) AS GrossWeight"

            strSelectStatement += " FROM TMS_Consignment "
            ' This join repeats a consignment once per line; the GROUP BY below folds those
            ' repeats back into a single row.
            strSelectStatement += " LEFT JOIN TMS_ConsignmentLine ON TMS_Consignment.ID = TMS_ConsignmentLine.ConsignmentID"
            strSelectStatement += " LEFT JOIN TMS_ConsignmentContainer ON TMS_Consignment.ID = TMS_ConsignmentContainer.ConsignmentID"
            strSelectStatement += " LEFT JOIN TMS_Container ON TMS_ConsignmentContainer.ContainerID = TMS_Container.ID"
            strSelectStatement += " LEFT JOIN Param AS P_ContainerType ON TMS_Container.ContainerTypeID = P_ContainerType.ID"
            strSelectStatement += " LEFT JOIN TMS_ConsignmentFleet ON TMS_Consignment.ID = TMS_ConsignmentFleet.ConsignmentID"
            strSelectStatement += " LEFT JOIN Fleet ON TMS_ConsignmentFleet.FleetID = Fleet.ID"

            strSelectStatement += String.Format(" WHERE TMS_Consignment.ID in ({0}) ", String.Join(",", lstConsignmentIDs))

            ' Grouping uses the same expressions as the SELECT, so a consignment linked to two
            ' containers of different types still comes out as two rows.
            strSelectStatement += " GROUP BY"
            strSelectStatement += "   TMS_Consignment.ID"
            strSelectStatement += " , TMS_Consignment.Consignment_Number"
            strSelectStatement += " , TMS_Consignment.TotalWeight"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField1, Fleet.BodySizeInternalLength)"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField3, Fleet.BodySizeInternaWidth)"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField4, Fleet.BodySizeInternaHeight)"
            strSelectStatement += " , COALESCE(Fleet.Tare, TMS_Container.Weight, 0)"

            strSQL += strSelectStatement
        End If

        'Builds the filter for the transport package
        If lstTransportPackages.Count > 0 Then
            'Adds the unionAll if we have a previuos filter
            If lstConsignmentIDs.Count > 0 Then
                ' UNION ALL keeps every row, and result column names come from whichever SELECT is
                ' first, so both SELECTs use the same aliases in the same order.
                strSQL += " UNION ALL "
            End If

            strSelectStatement = ""
            strSelectStatement += " SELECT 0 as ConsignmentID"
            strSelectStatement += " , TMS_TransportPackage.ID as TransportPackageID"
            strSelectStatement += " , TMS_TransportPackage.PackageNumber AS Consignment_Number"
            ' MAX is needed because the item weight is not grouped; each package joins to one item
            ' line through CNItemLineID, so the package line join only repeats that value and MAX
            ' returns it once.
            strSelectStatement += " , MAX(ISNULL(PackageItem.Weight, 0)) AS [TotalWeight]"

            'Container Dimensions retreived by container type
            strSelectStatement += " , ISNULL(P_ContainerType.NumField1, Fleet.BodySizeInternalLength) AS [Length]"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField3, Fleet.BodySizeInternaWidth) AS [Width]"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField4, Fleet.BodySizeInternaHeight) AS [Height]"
            ' Same gross weight rule as for consignments, with the package item weight in place of
            ' TotalWeight.
            strSelectStatement += " , MAX(ISNULL(PackageItem.Weight, 0)) + COALESCE(Fleet.Tare, TMS_Container.Weight, 0) AS GrossWeight"

            strSelectStatement += " FROM TMS_TransportPackage "
            strSelectStatement += " LEFT JOIN TMS_TransportPackageLine ON TMS_TransportPackage.ID = TMS_TransportPackageLine.TransportPackageID"
            strSelectStatement += " LEFT JOIN TMS_CNItemLine AS PackageItem ON TMS_TransportPackage.CNItemLineID = PackageItem.ID"
            strSelectStatement += " LEFT JOIN TMS_Container ON TMS_TransportPackage.ContainerID = TMS_Container.ID"
            strSelectStatement += " LEFT JOIN Param AS P_ContainerType ON TMS_Container.ContainerTypeID = P_ContainerType.ID"
            strSelectStatement += " LEFT JOIN Fleet ON TMS_TransportPackage.FleetID = Fleet.ID"

            strSelectStatement += String.Format(" WHERE TMS_TransportPackage.ID in ({0}) ", String.Join(",", lstTransportPackages))

            strSelectStatement += " GROUP BY"
            strSelectStatement += "   TMS_TransportPackage.ID"
            strSelectStatement += " , TMS_TransportPackage.PackageNumber"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField1, Fleet.BodySizeInternalLength)"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField3, Fleet.BodySizeInternaWidth)"
            strSelectStatement += " , ISNULL(P_ContainerType.NumField4, Fleet.BodySizeInternaHeight)"
            strSelectStatement += " , COALESCE(Fleet.Tare, TMS_Container.Weight, 0)"

            strSQL += strSelectStatement
        End If

        Return strSQL
    End Function

    ''' <summary>
    ''' Origin, destination and departure come from the manifest, dimensions and weights from the
    ''' query row, and names, phone numbers and commodity from the consignment entity.
    ''' </summary>
    Private Shared Sub MapConsignmentDataToBookingRequest(rowConsign As DataRow, lManifestID As Long, typCreateBookingRequest As cls_CreateBookingRequest, typConnection As clsConnectionVars)
        Dim typConsignment As LANTAVIA.Entities.cls_TMS_Consignment = clsConsignment.GetConsignment(rowConsign.Item("ConsignmentID"), typConnection, False, True)
        Dim typManifest As LANTAVIA.Entities.cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, False)

        'Basic data
        typCreateBookingRequest.Origin = CStr(typManifest.FromDepotID)
        typCreateBookingRequest.Destination = CStr(typManifest.ToDepotID)

        ' CStr formats the date with the current culture settings.
        typCreateBookingRequest.DateDepart = CStr(typManifest.EstStartDateTime)
        typCreateBookingRequest.ProductType = "Container or Trailor"
        ' Both values come from the B2B_COMMODITY parameter, looked up with the consignment's
        ' ExternalCommodityID as an ID; the two calls differ only in returning the Code or the
        ' Description.
        typCreateBookingRequest.CommodityCode = clsParamVar.GetValue(typConnection, "B2B_COMMODITY", LANTAVIA.Enums.ReturnTypes.ID, typConsignment.ExternalCommodityID, LANTAVIA.Enums.ReturnTypes.Code, False, False)
        typCreateBookingRequest.CommodityName = clsParamVar.GetValue(typConnection, "B2B_COMMODITY", LANTAVIA.Enums.ReturnTypes.ID, typConsignment.ExternalCommodityID, LANTAVIA.Enums.ReturnTypes.Description, False, False)

        'Amounts and weight
        typCreateBookingRequest.ProductGrossWeight = rowConsign("GrossWeight")
        ' "yes" when the consignment has at least one container line, "no" when it has none.
        typCreateBookingRequest.Container = If(typConsignment.ContainerLines.Count > 0, "yes", "no")
        typCreateBookingRequest.ProductHeight = rowConsign("Height")
        typCreateBookingRequest.ProductWidth = rowConsign("Width")
        typCreateBookingRequest.ProductLength = rowConsign("Length")
        ' ContentWeight is the load weight without tare, while ProductGrossWeight above includes
        ' it.
        typCreateBookingRequest.ContentWeight = rowConsign("TotalWeight")

        'Consignor
        typCreateBookingRequest.ConsignorName = If(String.IsNullOrEmpty(typConsignment.SenderName), typConsignment.SenderContactName, typConsignment.SenderName)
        ' The name above falls back to the sender contact name only when SenderName is Nothing or
        ' empty. Confirmation is always requested, and the email and vehicle fields are sent as
        ' empty strings.
        typCreateBookingRequest.ConsignorSendConfirm = "yes"
        typCreateBookingRequest.ConsignorMobile = typConsignment.SenderTelephoneNo
        typCreateBookingRequest.ConsignorEmail = ""
        typCreateBookingRequest.ConsignorRego = ""
        typCreateBookingRequest.ConsignorMake = ""
        typCreateBookingRequest.ConsignorModel = ""

        'Consignee
        typCreateBookingRequest.ConsigneeName = If(String.IsNullOrEmpty(typConsignment.ReceiverName), typConsignment.ReceiverContactName, typConsignment.ReceiverName)
        ' Mirrors the consignor block using the receiver fields, including the same name fallback.
        typCreateBookingRequest.ConsigneeSendConfirm = "yes"
        typCreateBookingRequest.ConsigneeMobile = typConsignment.ReceiverTelephoneNo
        typCreateBookingRequest.ConsigneeEmail = ""
        typCreateBookingRequest.ConsigneeRego = ""
        typCreateBookingRequest.ConsigneeMake = ""
        typCreateBookingRequest.ConsigneeModel = ""
    End Sub
End Class
