' Chooses which iGetDetails implementation serves a given pricing table type. Several types share
' one class, and types with no class return Nothing.
Imports AdvancedTextBox
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsPricingTable

    ''' <summary>
    ''' Instantiates a new instance of the table object that is to be assigned to the pricing code control
    ''' </summary>
    Public Shared Function GetDetailsObject(typPricingTable As cls_PricingTable) As iGetDetails

        Dim typGetDetails As iGetDetails

        ' There is no Try block here, so a Nothing typPricingTable throws straight to the caller
        ' instead of going to an error handler.
        Select Case typPricingTable.TableTypeEnum
            Case enumPricingTableType.Debtor : typGetDetails = New clsDebtor
            Case enumPricingTableType.Creditor : typGetDetails = New clsCreditor
            Case enumPricingTableType.ChargeZone : typGetDetails = New clsChargeZone
            ' Paired types share a class: both charge zone variants use clsTMS_Depot, both
            ' pickup/delivery area variants use clsPickupDeliveryArea, and Sender and Receiver
            ' both use clsSenderReceiver.
            Case enumPricingTableType.ChargeZoneAddress, enumPricingTableType.ChargeZoneWarehouse : typGetDetails = New clsTMS_Depot
            Case enumPricingTableType.PickupDeliveryArea, enumPricingTableType.PickupDeliveryAreaWarehouse : typGetDetails = New clsPickupDeliveryArea
            Case enumPricingTableType.Sender, enumPricingTableType.Receiver : typGetDetails = New clsSenderReceiver
            Case enumPricingTableType.Principal : typGetDetails = New clsPrincipal
            Case enumPricingTableType.TransportContractor : typGetDetails = New clsSubcontractor
            Case enumPricingTableType.SubcontractorZone : typGetDetails = New clsTMS_SubcontractorZone
            Case enumPricingTableType.Driver : typGetDetails = New clsDriver
            Case enumPricingTableType.Warehouse : typGetDetails = New clsWarehouse
            Case enumPricingTableType.Product : typGetDetails = New clsProduct
            ' ServiceProviderID reuses clsCreditor, the same class as Creditor.
            Case enumPricingTableType.ServiceProviderID : typGetDetails = New clsCreditor
            Case enumPricingTableType.RouteHeader : typGetDetails = New clsRouteHeader
            Case enumPricingTableType.VehicleType : typGetDetails = New clsVehicleType

                'Not yet implemented:
            Case enumPricingTableType.BusinessPartners,
                    enumPricingTableType.BusinessPartnerAddress,
                    enumPricingTableType.BusinessPartnerChargeZone,
                    enumPricingTableType.BusinessPartnerDeliveryArea,
                    enumPricingTableType.BusinessPartnerStorageArea,
                    enumPricingTableType.AllowanceType,
                    enumPricingTableType.Warehouse2,
                    enumPricingTableType.ProductGroup,
                    enumPricingTableType.PackageType,
                    enumPricingTableType.RouteDetail,
                    enumPricingTableType.UnitOfMeasure,
                    enumPricingTableType.HubType1,
                    enumPricingTableType.ServiceCode,
                    enumPricingTableType.Commodity,
                    enumPricingTableType.ChargeType,
                    enumPricingTableType.TotalCubicRange,
                    enumPricingTableType.ConsignmentType,
                    enumPricingTableType.TotalItemRange,
                    enumPricingTableType.PalletType

                ' These types, and any type that is not listed, return Nothing, so callers must
                ' test for Nothing before using the result.
                typGetDetails = Nothing

            Case Else
                typGetDetails = Nothing
        End Select

        ' A new object is built on every call, and nothing is cached between calls.
        Return typGetDetails

    End Function

End Class
