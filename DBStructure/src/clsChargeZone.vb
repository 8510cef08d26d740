''' <summary>
''' Reads the charge zones (ChargeZone): the zone a consignment is priced under, found by its ID,
''' by its pickup and delivery depots, or by its sender and receiver areas.
''' </summary>
Public Class clsChargeZone
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' The zone's ID, code and description, found by ID, code or description as eSearch says.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "ChargeZone", "Code", "Description", False, "", chlHandler)
    End Function

    ''' <summary>
    ''' The zone with this ID; a new zone (ID 0) when none.
    ''' </summary>
    Public Shared Function GetChargeZone(ByVal lChargeZoneID As Long, ByVal typConnection As IConnectionVars) As cls_ChargeZone
        Return GetFirstChargeZone(" WHERE CZ.[ID] = @ChargeZoneID", typConnection, New Hashtable From {{"@ChargeZoneID", lChargeZoneID}})
    End Function

    ''' <summary>
    ''' The active zone from one depot to the other. A zone for no particular debtor wins over a
    ''' debtor's own.
    ''' </summary>
    Public Shared Function GetChargeZoneByDepot(ByVal lFromDepotID As Long, ByVal lToDepotID As Long, ByVal typConnection As IConnectionVars) As cls_ChargeZone
        Return GetFirstChargeZone(" WHERE CZ.[Active] = 1 AND CZ.[FromDepotID] = @FromDepotID AND CZ.[ToDepotID] = @ToDepotID" &
                                  " ORDER BY CZ.[DebtorID], CZ.[ID] ", typConnection, New Hashtable From {{"@FromDepotID", lFromDepotID}, {"@ToDepotID", lToDepotID}})
    End Function

    ''' <summary>
    ''' The active zone from the sender area to the receiver area: named by the two areas, or by the
    ''' delivery zones the two areas belong to. With a debtor, that debtor's zone wins over one for
    ''' no particular debtor; an exact area match wins over a delivery zone match.
    ''' </summary>
    Public Shared Function GetChargeZoneByArea(ByVal lFromAreaID As Long, ByVal lToAreaID As Long, ByVal typConnection As IConnectionVars,
                                               Optional ByVal lDebtorID As Long = 0) As cls_ChargeZone
        Dim sWhere As String = " LEFT JOIN [PickupDeliveryArea] AS FromArea ON FromArea.[ID] = @FromAreaID" &
                               " LEFT JOIN [PickupDeliveryArea] AS ToArea ON ToArea.[ID] = @ToAreaID" &
                               " WHERE CZ.[Active] = 1 AND CZ.[DebtorID] IN (0, @DebtorID) " &
                               " AND ((CZ.[FromAreaID] = @FromAreaID AND CZ.[ToAreaID] = @ToAreaID) " &
                               "   OR (CZ.[FromAreaID] = 0 AND CZ.[ToAreaID] = 0 AND CZ.[FromDeliveryZoneID] <> 0 " &
                               "       AND CZ.[FromDeliveryZoneID] = FromArea.[DeliveryZoneID] AND CZ.[ToDeliveryZoneID] = ToArea.[DeliveryZoneID])) " &
                               " ORDER BY CZ.[DebtorID] DESC, CZ.[FromAreaID] DESC, CZ.[ID] "
        Return GetFirstChargeZone(sWhere, typConnection, New Hashtable From {{"@FromAreaID", lFromAreaID}, {"@ToAreaID", lToAreaID}, {"@DebtorID", lDebtorID}})
    End Function

    Private Shared Function GetFirstChargeZone(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_ChargeZone
        Dim typChargeZone As New cls_ChargeZone
        Try
            Dim dtsZones As DataSet = typConnection.dbcConnector.GetDataSet("SELECT CZ.* FROM [ChargeZone] AS CZ " & sCondition, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsZones)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typChargeZone = Populate_ChargeZone(dtsZones.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function

    Public Shared Function Populate_ChargeZone(ByVal drwZone As DataRow) As cls_ChargeZone
        Dim typChargeZone As New cls_ChargeZone
        With typChargeZone
            .ID = Val(clsCommonFunctions.ColumnValue(drwZone, "ID"))
            .Code = clsCommonFunctions.ColumnValue(drwZone, "Code")
            .Description = clsCommonFunctions.ColumnValue(drwZone, "Description")
            .FromDepotID = Val(clsCommonFunctions.ColumnValue(drwZone, "FromDepotID"))
            .ToDepotID = Val(clsCommonFunctions.ColumnValue(drwZone, "ToDepotID"))
            .FromDeliveryZoneID = Val(clsCommonFunctions.ColumnValue(drwZone, "FromDeliveryZoneID"))
            .ToDeliveryZoneID = Val(clsCommonFunctions.ColumnValue(drwZone, "ToDeliveryZoneID"))
            .FromAreaID = Val(clsCommonFunctions.ColumnValue(drwZone, "FromAreaID"))
            .ToAreaID = Val(clsCommonFunctions.ColumnValue(drwZone, "ToAreaID"))
            .TransportModeID = Val(clsCommonFunctions.ColumnValue(drwZone, "TransportModeID"))
            .FreightTypeID = Val(clsCommonFunctions.ColumnValue(drwZone, "FreightTypeID"))
            .DebtorID = Val(clsCommonFunctions.ColumnValue(drwZone, "DebtorID"))
            .TransitDays = Val(clsCommonFunctions.ColumnValue(drwZone, "TransitDays"))
            .Active = Val(clsCommonFunctions.ColumnValue(drwZone, "Active"))
            If clsCommonFunctions.ColumnValue(drwZone, "LastUpdated") <> "" Then .LastUpdated = CDate(drwZone("LastUpdated"))
        End With
        Return typChargeZone
    End Function


    ''' <summary>
    ''' The first zone matching sCondition (a complete clause with its own WHERE over the ChargeZone
    ''' columns); a new zone (ID 0) when none.
    ''' </summary>
    Public Shared Function GetChargeZone(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_ChargeZone
        Return GetFirstChargeZone(" WHERE CZ.[ID] IN (SELECT [ID] FROM [ChargeZone] " & sCondition & ") ORDER BY CZ.[ID] ", typConnection)
    End Function

    ''' <summary>
    ''' Adds the zone; it takes its new ID. False when the insert fails.
    ''' </summary>
    Public Shared Function InsertChargeZone(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As IConnectionVars) As Boolean
        Try
            With typChargeZone
                Dim htParameters As New Hashtable From {{"@Code", If(.Code, "")}, {"@Description", If(.Description, "")}, {"@FromDepotID", .FromDepotID}, {"@ToDepotID", .ToDepotID},
                                                       {"@FromDeliveryZoneID", .FromDeliveryZoneID}, {"@ToDeliveryZoneID", .ToDeliveryZoneID}, {"@FromAreaID", .FromAreaID},
                                                       {"@ToAreaID", .ToAreaID}, {"@TransportModeID", .TransportModeID}, {"@FreightTypeID", .FreightTypeID}, {"@DebtorID", .DebtorID},
                                                       {"@TransitDays", .TransitDays}, {"@Active", CInt(.Active)}}
                Dim sSQL As String = "INSERT INTO [ChargeZone] ([Code], [Description], [FromDepotID], [ToDepotID], [FromDeliveryZoneID], [ToDeliveryZoneID], [FromAreaID], [ToAreaID]" &
                                     ", [TransportModeID], [FreightTypeID], [DebtorID], [TransitDays], [Active], [LastUpdated]) VALUES (@Code, @Description, @FromDepotID, @ToDepotID" &
                                     ", @FromDeliveryZoneID, @ToDeliveryZoneID, @FromAreaID, @ToAreaID, @TransportModeID, @FreightTypeID, @DebtorID, @TransitDays, @Active, GetDate())"
                Dim bOK As Boolean = If(typConnection.dbcConnector.IsInTransaction, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
                If Not bOK Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
                .ID = typConnection.dbcConnector.Identity()
            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function


End Class
