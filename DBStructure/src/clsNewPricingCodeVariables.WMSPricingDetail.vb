' Loads one WMS pricing request into this object's table-value dictionary and produces the search
' object for the pricing code lookup. AssignValuesToPricingCode first writes the value for each
' known table type from the WMS_PricingDetail. It then prepares a fresh cls_PricingSearch for the
' request's pricing date.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary.clsHandlerBase
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsNewPricingCodeVariables
    Implements INewPricingCodeVariables


#Region "Assign Values"
    ''' <summary>
    ''' Assigns the table values to the variables in memory
    ''' </summary>
    Private Sub AssignPricingTableValues(typWMSPricingDetail As WMS_PricingDetail)

        Try
            ' The loop runs over a copy of the keys because values in the same dictionary are
            ' overwritten inside it. Only table types already present as keys are filled, and
            ' present types that no case handles keep their previous value.
            For Each iPricingTableType In _dicAllTableValues.Keys.ToList()

                Select Case iPricingTableType
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.CustomerID
                        ' Debtor and Warehouse also record a parent ID through
                        ' AssignParentTableValue; no other type does.
                        AssignParentTableValue(iPricingTableType, typWMSPricingDetail.ParentDebtorID)
                    Case enumPricingTableType.Principal
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.PrincipalID
                    Case enumPricingTableType.Warehouse
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.WarehouseID
                        AssignParentTableValue(iPricingTableType, typWMSPricingDetail.ParentWarehouseID)

                    Case enumPricingTableType.ChargeZone
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.ChargeZoneID
                    Case enumPricingTableType.ServiceCode
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.ServiceCodeID
                    Case enumPricingTableType.ProductGroup
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.ProductGroupID
                    Case enumPricingTableType.UnitOfMeasure
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.UnitOfMeasureID
                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.ChargeTypeID
                    Case enumPricingTableType.TotalCubicRange
                        ' Cubic and item totals are turned into range param IDs by
                        ' clsTransportPricingCommon, using the customer and, for items, the charge
                        ' type as well.
                        _dicAllTableValues(iPricingTableType) = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, typWMSPricingDetail.TotalCubic, typWMSPricingDetail.CustomerID)
                    Case enumPricingTableType.TotalItemRange
                        _dicAllTableValues(iPricingTableType) = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, typWMSPricingDetail.TotalItems, typWMSPricingDetail.CustomerID, typWMSPricingDetail.ChargeTypeID)
                    Case enumPricingTableType.BinClass
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.BinClassID
                    Case enumPricingTableType.PackageType
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.PackageTypeID
                    Case enumPricingTableType.PalletType
                        _dicAllTableValues(iPricingTableType) = typWMSPricingDetail.PalletTypeID

                End Select

                ' Feedback criteria are reset for every key, including types the Select does not
                ' handle.
                ResetFeedbackCriteria(iPricingTableType)

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Table values are written before the search is reset with the pricing date. A new
    ''' cls_PricingSearch is returned even when an error is caught, so callers get an object rather
    ''' than Nothing.
    ''' </summary>
    Public Function AssignValuesToPricingCode(ByRef typWMSPricingDetail As WMS_PricingDetail) As cls_PricingSearch Implements INewPricingCodeVariables.AssignValuesToPricingCode
        'PURPOSE: Set this user's values into the pricing code environment

        Dim typPricingSearch As New cls_PricingSearch

        Try

            'SET VALUES INTO PRICING CODE ENVIRONMENT 
            AssignPricingTableValues(typWMSPricingDetail)

            'SET THE LOCAL PRICINGSEARCH VALUES WHICH ARE SPECIFIC TO THE LOCAL ENVIRONMENT
            ResetPricingSearch(typPricingSearch, typWMSPricingDetail.PricingDate)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingSearch

    End Function

#End Region

    ''' <summary>
    ''' Private holder that pairs a pricing code ID with a flag marking a possible extra charge.
    ''' </summary>
    Private Class PricingCodeCharge
        Public PricingCodeID As Long
        Public PossibleExtraCharge As Boolean
    End Class

End Class
