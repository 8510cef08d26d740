Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Warehouse service charges ([WMS_ServiceCharge], with their lines in [WMS_ServiceChargeLine],
''' clsServiceChargeLine): charges raised to a debtor outside the orders, invoiced through the
''' pre-invoice run (SERVICE_CHARGE_STATUS).
''' </summary>
Public Class clsServiceCharge

    Private Shared ReadOnly _sColumns As String() = {"ServiceChargeNo", "ChargeDate", "DebtorID", "PrincipalID", "WarehouseID", "CustomerReference", "Notes",
                                                     "SubTotal", "Tax", "ChargeTotal", "StatusID", "InvoiceID", "Generated"}

    ''' <summary>The charge of a [WMS_ServiceCharge] row, header only.</summary>
    Public Shared Function Populate_WMS_ServiceCharge(ByVal rowCharge As DataRow, ByVal typConnection As IConnectionVars) As cls_WMS_ServiceCharge
        Dim typCharge As New cls_WMS_ServiceCharge
        With rowCharge
            typCharge.ID = CLng(.Item("ID"))
            typCharge.ServiceChargeNo = .Item("ServiceChargeNo").ToString
            If Not IsDBNull(.Item("ChargeDate")) Then typCharge.ChargeDate = CDate(.Item("ChargeDate"))
            typCharge.DebtorID = CLng(.Item("DebtorID"))
            typCharge.PrincipalID = CLng(.Item("PrincipalID"))
            typCharge.WarehouseID = CLng(.Item("WarehouseID"))
            typCharge.CustomerReference = .Item("CustomerReference").ToString
            typCharge.Notes = .Item("Notes").ToString
            typCharge.SubTotal = CDec(.Item("SubTotal"))
            typCharge.Tax = CDbl(.Item("Tax"))
            typCharge.ChargeTotal = CDbl(.Item("ChargeTotal"))
            typCharge.StatusID = CLng(.Item("StatusID"))
            typCharge.InvoiceID = CLng(.Item("InvoiceID"))
            typCharge.Generated = CInt(.Item("Generated"))
        End With
        Return typCharge
    End Function

    ''' <summary>
    ''' The first charge sSearchClause (its own WHERE) selects, a blank one (ID 0) when none; unless
    ''' bHeaderOnly, its debtor (Customer) too. Its lines are loaded by clsServiceChargeLine.GetLines.
    ''' </summary>
    Public Shared Function GetWMS_ServiceCharge(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_WMS_ServiceCharge
        Dim typCharge As New cls_WMS_ServiceCharge
        Try
            Dim dtsCharge As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [" & String.Join("], [", _sColumns) & "] FROM [WMS_ServiceCharge] " & sSearchClause)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCharge)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typCharge = Populate_WMS_ServiceCharge(dtsCharge.Tables(0).Rows(0), typConnection)
                    If Not bHeaderOnly Then typCharge.Customer = clsDebtor.GetDebtor(typCharge.DebtorID, typConnection, False, False)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCharge
    End Function

    ''' <summary>
    ''' Inserts the charge with its lines, numbered from the SERVICE_CHARGE auto number (the
    ''' IMS_SERVICE_CHARGE one for another system than WMS), and returns its number ("" on a
    ''' failure). In the caller's open transaction when bWithinTxn.
    ''' </summary>
    Public Shared Function InsertWMS_ServiceCharge(ByVal typCharge As cls_WMS_ServiceCharge, ByVal eSystemType As e_SystemType, ByVal typConnection As IConnectionVars,
                                                   Optional ByVal bWithinTxn As Boolean = False) As String
        Dim bOK As Boolean = False
        Try
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            Dim sAutoNumber As String = If(eSystemType = e_SystemType.WMS, clsAutoNumber.ServiceCharge, clsAutoNumber.IMSServiceCharge)
            Dim sSQL As String = "DECLARE @ChargeNo AS nvarchar(20)" & vbNewLine &
                                 "SET @ChargeNo = (" & clsCommonFunctions.GenerateNumber(typConnection, sAutoNumber) & ")" & vbNewLine &
                                 " INSERT INTO [WMS_ServiceCharge] ([" & String.Join("], [", _sColumns) & "]) VALUES (@ChargeNo, @" & String.Join(", @", _sColumns.Skip(1)) & ") "
            With typCharge
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {
                    {"@ChargeDate", If(.ChargeDate = Date.MinValue, CObj(DBNull.Value), .ChargeDate)}, {"@DebtorID", .DebtorID}, {"@PrincipalID", .PrincipalID},
                    {"@WarehouseID", .WarehouseID}, {"@CustomerReference", If(.CustomerReference, "")}, {"@Notes", If(.Notes, "")}, {"@SubTotal", .SubTotal},
                    {"@Tax", .Tax}, {"@ChargeTotal", .ChargeTotal}, {"@StatusID", .StatusID}, {"@InvoiceID", .InvoiceID}, {"@Generated", .Generated}})
            End With
            If bOK Then
                typCharge.ID = typConnection.dbcConnector.Identity
                Dim dtsNumber As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ServiceChargeNo] FROM [WMS_ServiceCharge] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", typCharge.ID}})
                If typConnection.dbcConnector.DatasetIsEmpty(dtsNumber) = TrueFalseErrorType.False Then typCharge.ServiceChargeNo = dtsNumber.Tables(0).Rows(0).Item(0).ToString
                bOK = clsServiceChargeLine.SaveLines(typCharge, typConnection)
            End If
            If Not bWithinTxn Then
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If Not bOK Then typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return If(bOK, typCharge.ServiceChargeNo, "")
    End Function

    ''' <summary>
    ''' The UPDATE that moves the charge to lNewStatusID (SERVICE_CHARGE_STATUS) only while it stands
    ''' at lExistStatusID.
    ''' </summary>
    Public Shared Function GetSQL_Update_ServiceChargeFinStatus(ByVal lServiceChargeID As Long, ByVal lNewStatusID As Long, ByVal lExistStatusID As Long, ByVal typConnection As IConnectionVars) As String
        Return " UPDATE [WMS_ServiceCharge] SET [StatusID] = " & lNewStatusID & " WHERE [ID] = " & lServiceChargeID & " AND [StatusID] = " & lExistStatusID & vbNewLine
    End Function

End Class
