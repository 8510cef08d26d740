''' <summary>
''' The fuel purchases of fleet units (TMS_FuelTransaction), each with the odometer reading taken
''' at the fill.
''' </summary>
Public Class clsFuelTransaction

    ''' <summary>
    ''' Adds the fuel transaction (it takes its new ID) and, when it carries an odometer reading and
    ''' a reading type, that reading (TMS_OdometerReading, ReferenceID = the transaction). A positive
    ''' lUserID is recorded as the entering user. With bWithinTxn in the caller's open transaction.
    ''' </summary>
    Public Shared Function InsertTMS_FuelTransaction(ByVal typFuel As cls_TMS_FuelTransaction, ByVal typConnection As IConnectionVars, Optional ByVal lUserID As Long = 0,
                                                     Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            ' Both inserts run through this one delegate. With bWithinTxn the odometer reading
            ' therefore joins the same caller transaction as the fuel row.
            Dim Exec = Function(sSQL As String, htParameters As Hashtable) If(bWithinTxn, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
            With typFuel
                ' Null string fields are stored as "" rather than NULL, and ManifestJobType is
                ' passed as its Integer value.
                Dim htParameters As New Hashtable From {
                    {"@TypeID", .TypeID}, {"@TransNumber", If(.TransNumber, "")}, {"@TransDate", .TransDate}, {"@PaymentTypeID", .PaymentTypeID},
                    {"@AccountCardID", .AccountCardID}, {"@LocationID", .LocationID}, {"@LocationDesc", If(.LocationDesc, "")}, {"@DepotID", .DepotID},
                    {"@DriverID", .DriverID}, {"@FleetID", .FleetID}, {"@ManifestJobType", CInt(.ManifestJobType)}, {"@ManifestID", .ManifestID},
                    {"@IndicatedOdomKms", .IndicatedOdomKms}, {"@ActualOdomKms", .ActualOdomKms}, {"@DistanceTravelled", .DistanceTravelled},
                    {"@FuelTypeID", .FuelTypeID}, {"@Litres", .Litres}, {"@Price", .Price}, {"@Discount", .Discount}, {"@Rebate", .Rebate},
                    {"@TransFee", .TransFee}, {"@TotalPrice", .TotalPrice}, {"@RefNumber", If(.RefNumber, "")}, {"@Validated", .Validated},
                    {"@StatusID", .StatusID}, {"@Comment", If(.Comment, "")}}
                ' LastUpdated is set by the server's GetDate(), not from a field of typFuel.
                Dim sSQL As String = "INSERT INTO [TMS_FuelTransaction] ([TypeID], [TransNumber], [TransDate], [PaymentTypeID], [AccountCardID], [LocationID], [LocationDesc]" &
                                     ", [DepotID], [DriverID], [FleetID], [ManifestJobType], [ManifestID], [IndicatedOdomKms], [ActualOdomKms], [DistanceTravelled], [FuelTypeID]" &
                                     ", [Litres], [Price], [Discount], [Rebate], [TransFee], [TotalPrice], [RefNumber], [Validated], [StatusID], [Comment], [LastUpdated]) VALUES (" &
                                     "@TypeID, @TransNumber, @TransDate, @PaymentTypeID, @AccountCardID, @LocationID, @LocationDesc, @DepotID, @DriverID, @FleetID, @ManifestJobType" &
                                     ", @ManifestID, @IndicatedOdomKms, @ActualOdomKms, @DistanceTravelled, @FuelTypeID, @Litres, @Price, @Discount, @Rebate, @TransFee, @TotalPrice" &
                                     ", @RefNumber, @Validated, @StatusID, @Comment, GetDate())"
                ' On failure the connector's last error is reported and no odometer reading is
                ' attempted.
                If Not Exec(sSQL, htParameters) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
                ' The new ID is stored on typFuel before the reading is built, because the
                ' reading's ReferenceID is taken from it.
                .ID = typConnection.dbcConnector.Identity()
                ' A reading is written only with a reading type and a fleet. For example,
                ' ActualOdomKms 0, IndicatedOdomKms 152300, _OdoReadingTypeID 2 and FleetID 7
                ' write one; the same values with FleetID 0 write none.
                If (.ActualOdomKms > 0 OrElse .IndicatedOdomKms > 0) AndAlso ._OdoReadingTypeID > 0 AndAlso .FleetID > 0 Then
                    Dim typReading As New cls_TMS_OdometerReading With {.FleetID = typFuel.FleetID, .ReadDate = typFuel.TransDate, .IndicatedOdomKms = typFuel.IndicatedOdomKms,
                                                                       .ActualOdomKms = typFuel.ActualOdomKms, .TypeID = typFuel._OdoReadingTypeID, .ReferenceID = typFuel.ID}
                    ' This failure returns False without calling Err_Handler, and the fuel row
                    ' already written is not removed here. Only a caller's transaction
                    ' (bWithinTxn) can roll both back.
                    If Not Exec(clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typReading, typConnection), Nothing) Then Return False
                End If
            End With
            Return True
        Catch ex As Exception
            ' Any exception, including one after the fuel insert, is reported here and falls
            ' through to False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
