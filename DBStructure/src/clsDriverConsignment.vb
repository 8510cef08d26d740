' Loads the consignment lines a driver has to work on for a manifest and maps them into
' cls_TMS_DriverConsignment objects. GetDriverConsignments gets the statement from
' GetSQL_DriverConsignment, runs it through the connector, and passes a dataset that has rows to
' Populate_TMS_DriverConsignments. That method drops repeated rows and pickups already collected,
' then builds a display address for each line. Failures are passed to typConnection's error
' handler, and an empty or partly filled list is returned.
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsDriverConsignment

    ''' <summary>
    ''' Same flow as the other loaders: only a dataset with rows is mapped, and the Empty and Error
    ''' statuses both return an empty list.
    ''' </summary>
    Public Shared Function GetDriverConsignments(lDriverID As Long, lManifestID As Long, bIncludeProposedManifests As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_DriverConsignment)

        Dim lstDriverCons As New List(Of cls_TMS_DriverConsignment)

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_DriverConsignment(lDriverID, lManifestID, bIncludeProposedManifests, typConnection)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Empty
                    'No results found
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    'Report error and exit
                Case TrueFalseErrorType.False
                    lstDriverCons = Populate_TMS_DriverConsignments(dtsDataset, typConnection)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstDriverCons

    End Function

    ''' <summary>
    ''' Rows are kept in dataset order. A row is skipped if it repeats one already added, or if it
    ''' is a pickup that has already been collected.
    ''' </summary>
    Public Shared Function Populate_TMS_DriverConsignments(ByVal dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_DriverConsignment)

        Dim lstDriverCons As New List(Of cls_TMS_DriverConsignment)

        Try

            Dim start As Date = DateTime.Now
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Empty
                    'No results found
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                    'Report error and exit
                Case TrueFalseErrorType.False

                    For Each dr As DataRow In dtsDataset.Tables(0).Rows
                        ' The duplicate key is ConsignmentID, TransportPackageID (DBNull read as
                        ' 0), ManifestID, ManifestLineID and DeliveryPickup, and the first
                        ' matching row wins. Only lines already added are searched, so a row
                        ' dropped by the next filter does not block a later row with the same key.
                        ' The non-short-circuit And evaluates all five comparisons, and each row
                        ' scans the whole list.
                        If lstDriverCons.Exists(Function(l) l.ConsignmentID = dr("ConsignmentID") And l.TransportPackageID = If(IsDBNull(dr("TransportPackageID")), 0, dr("TransportPackageID")) And l.ManifestID = dr("ManifestID") And l.ManifestLineID = dr("ManifestLineID") And l.DeliveryPickup = dr("DeliveryPickup")) Then
                            Continue For
                        End If

                        ' Delivery rows ("D") are always kept, and pickup rows ("P") are kept only
                        ' while PickedUp is 0. Any other code is dropped; for example, "P" with
                        ' PickedUp 1 is skipped.
                        If dr("DeliveryPickup") = "D" OrElse (dr("DeliveryPickup") = "P" And dr("PickedUp") = 0) Then
                            With dr

                                Dim clsDriverCons As New cls_TMS_DriverConsignment

                                ' ID, the consignment and manifest fields, OrderPosition, PickedUp
                                ' and DirectDeliveryFlag are read without a DBNull check. The
                                ' other fields fall back to 0, "" or Date.MinValue.
                                clsDriverCons.ID = .Item("ID")
                                clsDriverCons.LastUpdated = If(IsDBNull(.Item("LastUpdated")), Date.MinValue, .Item("LastUpdated"))
                                clsDriverCons.ConsignmentID = .Item("ConsignmentID")
                                clsDriverCons.Consignment_Number = .Item("Consignment_Number")
                                clsDriverCons.Consignment_Reference = .Item("Consignment_Reference")
                                clsDriverCons.CustomerReference = .Item("CustomerReference")
                                clsDriverCons.ContainerID = If(IsDBNull(.Item("ContainerID")), 0, .Item("ContainerID"))  'Default to 0, possibly not null with new schema
                                clsDriverCons.ContainerNo = If(IsDBNull(.Item("ContainerNo")), "", .Item("ContainerNo"))
                                clsDriverCons.ContainerDescription = If(IsDBNull(.Item("ContainerDescription")), "", .Item("ContainerDescription"))
                                clsDriverCons.TransportPackageID = If(IsDBNull(.Item("TransportPackageID")), 0, .Item("TransportPackageID"))  'Default to 0, possibly not null with new schema 
                                clsDriverCons.PackageNumber = If(IsDBNull(.Item("PackageNumber")), "", .Item("PackageNumber"))
                                clsDriverCons.ManifestID = .Item("ManifestID")
                                clsDriverCons.ManifestLineID = .Item("ManifestLineID")
                                clsDriverCons.ManifestType = .Item("ManifestType")
                                clsDriverCons.DeliveryPickup = .Item("DeliveryPickup")
                                clsDriverCons.OrderPosition = .Item("OrderPosition")
                                clsDriverCons.DriverRouteOrderPosition = If(IsDBNull(.Item("DriverRouteOrderPosition")), 0, .Item("DriverRouteOrderPosition"))
                                clsDriverCons.PickedUp = .Item("PickedUp")
                                clsDriverCons.ReceiverID = If(IsDBNull(.Item("ReceiverID")), 0, .Item("ReceiverID"))
                                clsDriverCons.SenderID = If(IsDBNull(.Item("SenderID")), 0, .Item("SenderID"))
                                clsDriverCons.ReceiverName = If(IsDBNull(.Item("ReceiverName")), "", .Item("ReceiverName"))
                                clsDriverCons.SenderName = If(IsDBNull(.Item("SenderName")), "", .Item("SenderName"))
                                clsDriverCons.ReceiverAddress = If(IsDBNull(.Item("ReceiverAddress")), "", .Item("ReceiverAddress"))
                                clsDriverCons.ReceiverSuburb = If(IsDBNull(.Item("ReceiverSuburb")), "", .Item("ReceiverSuburb"))
                                clsDriverCons.ReceiverState = If(IsDBNull(.Item("ReceiverState")), "", .Item("ReceiverState"))
                                clsDriverCons.ReceiverPostcode = If(IsDBNull(.Item("ReceiverPostcode")), "", .Item("ReceiverPostcode"))
                                clsDriverCons.SenderAddress = If(IsDBNull(.Item("SenderAddress")), "", .Item("SenderAddress"))
                                clsDriverCons.SenderSuburb = If(IsDBNull(.Item("SenderSuburb")), "", .Item("SenderSuburb"))
                                clsDriverCons.SenderState = If(IsDBNull(.Item("SenderState")), "", .Item("SenderState"))
                                clsDriverCons.SenderPostcode = If(IsDBNull(.Item("SenderPostcode")), "", .Item("SenderPostcode"))
                                clsDriverCons.DirectDeliveryFlag = .Item("DirectDeliveryFlag")
                                clsDriverCons.Latitude = If(IsDBNull(.Item("Latitude")), 0, .Item("Latitude"))
                                clsDriverCons.Longitude = If(IsDBNull(.Item("Longitude")), 0, .Item("Longitude"))

                                ' Pickups take the sender's address and all other lines take the
                                ' receiver's. The result is the street line, a space, a new line,
                                ' then suburb, state, a comma and the postcode. Empty parts stay
                                ' as blanks around the separators.
                                If (clsDriverCons.DeliveryPickup = "P") Then
                                    clsDriverCons.FullAddress = $"{clsDriverCons.SenderAddress} {vbNewLine}{clsDriverCons.SenderSuburb} {clsDriverCons.SenderState}, {clsDriverCons.SenderPostcode}"
                                Else
                                    clsDriverCons.FullAddress = $"{clsDriverCons.ReceiverAddress} {vbNewLine}{clsDriverCons.ReceiverSuburb} {clsDriverCons.ReceiverState}, {clsDriverCons.ReceiverPostcode}"
                                End If

                                clsDriverCons.AddressID = If(IsDBNull(.Item("AddressID")), 0, .Item("AddressID"))

                                'Check if the follow columns exist in the dataset, then assign their values (Consolidate)
                                If dtsDataset.Tables(0).Columns.Contains("ManifestLineArrived") AndAlso Not IsDBNull(dr("ManifestLineArrived")) Then clsDriverCons.Arrived = dr("ManifestLineArrived")
                                ' Both columns are optional in the result set. Each property is
                                ' set only when its column exists and the value is not null;
                                ' otherwise it keeps its default. IsConsolidated 1 gives True, and
                                ' any other non-null value gives False.
                                If dtsDataset.Tables(0).Columns.Contains("IsConsolidated") AndAlso Not IsDBNull(dr("IsConsolidated")) Then clsDriverCons.Consolidated = IIf(dr("IsConsolidated") = 1, True, False)

                                lstDriverCons.Add(clsDriverCons)
                            End With
                        End If

                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstDriverCons

    End Function

    Public Shared Function GetSQL_DriverConsignment(lDriverID As Long, lManifestID As Long, bIncludeProposedManifests As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DECLARE @LastUpdated DATETIME "
            sSQL &= " SET @LastUpdated = DATEADD(month,-3,GETDATE()) "
            sSQL &= $" EXEC dbo.PDA_GetConsignmentsForDelivery {lDriverID}, @LastUpdated, 0, 0, {lManifestID} "

            If bIncludeProposedManifests Then
                sSQL &= ", 1 "
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

End Class
