' Keeps a consignment's stored flags, status, charges, depots and instructions in step with its
' manifest, planning, queue and print tables, writing SQL directly through the connection's
' dbcConnector. Most routines are independent static calls that resolve status and location IDs at
' run time through clsParamVar.GetID, so the SQL they build depends on that parameter table.
' Routines that take bWithinTxn, and DeliverAutoConsignment, use ExecTransaction and so expect the
' caller to have opened a transaction. Each method catches exceptions and passes them to
' chlHandler.Err_Handler instead of letting them escape.
Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Business.Consignments
Imports System.Text

Partial Public Class clsConsignment : Implements iGetDetails
#Region " Routines to Toggle Direct Delivery Flag "

  ''' <summary>
  ''' Routine to change value of Direct Delivery Flag on Consignment
  ''' </summary>
  ''' <param name="typConnection">Database Connection</param>
  Public Shared Function ToggleDirectDeliveryFlag(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, lConsignmentID as Long) As Boolean
    ' Only the SQL execution below sets this, so a call where the flag ends up unchanged returns
    ' False even though nothing failed.
    Dim bIsOK As Boolean = False

    Try
      ' A non-positive ID is treated as nothing to do and reported as success.
      If lConsignmentID <= 0 Then
        Return True
      End If

      ' This new instance is replaced by GetConsignment's result on the next line.
      Dim typConsignment As New cls_TMS_Consignment

      ' Reloads the row so that the dates compared below are the stored ones and not a caller's
      ' edited copy.
      typConsignment = GetConsignment(" WHERE [ID] = " & lConsignmentID, typConnection, False, False)

      'Toggle Consignment Flag
      Dim iPreviousFlagValue As YesNoType = typConsignment.DirectDeliveryFlag()

      ' The flag is not inverted but recomputed: Yes when DeliveryDate equals PickupDate,
      ' otherwise No. Date equality compares the time part too, so equal days at different times
      ' give No. When the stored flag already matches the result, all of the work below is
      ' skipped.
      typConsignment.DirectDeliveryFlag = clsCommonFunctions.BooleanToYesNo(typConsignment.DeliveryDate = typConsignment.PickupDate, typConnection)


      Dim sNewConsignmentLineSQL As String = ""

      ' Manifest and planning rows are rewritten, and the flag is stored, only when the recomputed
      ' value differs from the stored one.
      If iPreviousFlagValue <> typConsignment.DirectDeliveryFlag Then
        'Changed from Two Rows To One
        If typConsignment.DirectDeliveryFlag = YesNoType.Yes Then
          ' Becoming direct: when the SHOW_DIRECT_AS_TWO_RECORDS default is Yes, no SQL is built,
          ' so only the flag itself is saved.
          If _typConsignmentDefaults(typConnection).GetValue_DefaultValue("SHOW_DIRECT_AS_TWO_RECORDS") <> clsYesNoVar.Yes(typConnection) Then
            ' The batch turns an existing collection manifest line in the CollectedByAgent or
            ' DirectedToDepot status into a delivery line. When no such line exists, it removes
            ' the depot planning leg instead.
            sNewConsignmentLineSQL = "IF EXISTS(SELECT ID FROM TMS_ManifestLine WHERE ConsignmentID = " & typConsignment.ID & " AND ManifestType = " & e_ManifestType.Collection
            sNewConsignmentLineSQL &= " AND LineStatusID IN("
            sNewConsignmentLineSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.CollectedByAgent), ReturnTypes.NumField1, False)
            sNewConsignmentLineSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.DirectedToDepot), ReturnTypes.NumField1, False)
            sNewConsignmentLineSQL &= "))" & vbCrLf
            sNewConsignmentLineSQL &= " BEGIN " & vbCrLf
            sNewConsignmentLineSQL &= "    UPDATE TMS_ManifestLine SET ManifestType = " & e_ManifestType.Delivery
            ' The UPDATE's WHERE has only the consignment ID, so every manifest line of the
            ' consignment is changed, not just the line that satisfied IF EXISTS.
            sNewConsignmentLineSQL &= " , LineStatusID = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.DirectedToDepot), ReturnTypes.NumField1, False)
            sNewConsignmentLineSQL &= " WHERE ConsignmentID = " & typConsignment.ID
            sNewConsignmentLineSQL &= " END " & vbCrLf
            sNewConsignmentLineSQL &= " ELSE " & vbCrLf & " BEGIN "
            ' Only planning rows of the Depot location type at the consignment's DeliveryDepotID
            ' are deleted; other planning rows stay.
            sNewConsignmentLineSQL &= "    DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typConsignment.ID & " AND LocationReferenceTypeID =  " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", CInt(e_TrackingLocation.Depot), ReturnTypes.NumField1, False)
            sNewConsignmentLineSQL &= "    AND LocationReferenceID = " & typConsignment.DeliveryDepotID
            sNewConsignmentLineSQL &= " END " & vbCrLf
          End If
        Else
          'Changed from One Row To Two
          sNewConsignmentLineSQL = "IF EXISTS(SELECT ID FROM TMS_ManifestLine WHERE ConsignmentID = " & typConsignment.ID & " AND ManifestType = " & e_ManifestType.Delivery
          ' Becoming non-direct: a delivery line in the DirectedToDepot status goes back to being
          ' a collection line, and its status becomes the ID looked up for code 7.
          sNewConsignmentLineSQL &= " AND LineStatusID "
          sNewConsignmentLineSQL &= " IN("
          sNewConsignmentLineSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", CInt(e_TrackingStatus.DirectedToDepot), ReturnTypes.NumField1, False)
          sNewConsignmentLineSQL &= "))" & vbCrLf
          sNewConsignmentLineSQL &= " BEGIN " & vbCrLf
          sNewConsignmentLineSQL &= "    UPDATE TMS_ManifestLine SET ManifestType = " & e_ManifestType.Collection
          sNewConsignmentLineSQL &= " , LineStatusID = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 7, ReturnTypes.NumField1, False)
          sNewConsignmentLineSQL &= " WHERE ConsignmentID = " & typConsignment.ID
          sNewConsignmentLineSQL &= " END " & vbCrLf
          ' When there is no such delivery line, a depot record is created only if the
          ' CREATE_ALL_TRACKING_RECORDS default is Yes. Otherwise the batch has no ELSE, and
          ' nothing happens in that case.
          If _typConsignmentDefaults(typConnection).GetValue_DefaultValue("CREATE_ALL_TRACKING_RECORDS") = clsYesNoVar.Yes(typConnection) Then
            sNewConsignmentLineSQL &= " ELSE " & vbCrLf & " BEGIN "
            ' Builds the depot-record SQL from a blank consignment line and the consignment's
            ' _IsSplit. Its text must be valid inside the BEGIN/END block.
            sNewConsignmentLineSQL &= clsConsignmentLine.GetSQL_CreateDepotRecord(typConsignment, New cls_TMS_ConsignmentLine, typConnection, typConsignment._IsSplit, True)
            sNewConsignmentLineSQL &= " END " & vbCrLf
          End If
        End If
        ' Only the switch to direct can leave the SQL empty, and an empty batch counts as success.
        If sNewConsignmentLineSQL <> "" Then bIsOK = typConnection.dbcConnector.ExecSQL(sNewConsignmentLineSQL) Else bIsOK = True

        ' The flag is saved next whether or not the batch succeeded, and that save's result is not
        ' returned. bIsOK reflects only the manifest and planning batch.
        If bIsOK = False Then typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        'OK Carry On
        Call UpdateDirectDeliveryFlag(typConnection, lConsignmentID, typConsignment.DirectDeliveryFlag)
      End If

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError.ToString, MsgBoxStyle.Critical)
    End Try

    Return bIsOK
  End Function

  ''' <summary>
  ''' Writes the enum's numeric value straight into TMS_Consignment.DirectDeliveryFlag for the given
  ''' ID. It returns ExecSQL's result and also reports a failure to Err_Handler; when no row has
  ''' that ID, nothing is changed.
  ''' </summary>
  Public Shared Function UpdateDirectDeliveryFlag(typConnection As IConnectionVars, lConsignmentID As Long, iDirectDeliveryFlag As YesNoType) As Boolean
    Dim bIsOK As Boolean = False
    Try

      Dim strSQL As String
      strSQL = "UPDATE TMS_Consignment" & vbCrLf
      strSQL &= " SET" & vbCrLf
      strSQL &= " DirectDeliveryFlag = " & iDirectDeliveryFlag & vbCrLf
      strSQL &= " WHERE ID = " & lConsignmentID
      bIsOK = typConnection.dbcConnector.ExecSQL(strSQL)
      If bIsOK = False Then typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError.ToString, MsgBoxStyle.Critical)
    End Try
    Return bIsOK
  End Function
#End Region

#Region " Status and charge updates "

  ''' <summary>
  ''' Sets the consignment's operational and financial status. eConsignOperStatus.NoChange, and
  ''' eConsignFinStatus NoChange, None, NA and NotApplicable, leave that status as it is; so does a
  ''' status with no CONSIGN_OPER_STATUS / CONSIGN_FIN_STATUS entry. bSetActualDeliveryDate also
  ''' stamps ActualDeliveryDate with dtmStatusDate (now when it is not set), and lLastUserID above -1
  ''' stamps LastUserID. With bWithinTxn the statement runs in the caller's open transaction.
  ''' </summary>
  Public Shared Function UpdateConsigmmentStatus(ByVal lConsignmentID As Long, ByVal eOperStatus As eConsignOperStatus, ByVal typConnection As IConnectionVars,
                                                 ByVal eFinStatus As eConsignFinStatus, Optional ByVal bWithinTxn As Boolean = False,
                                                 Optional ByVal bSetActualDeliveryDate As Boolean = False, Optional ByVal dtmStatusDate As Date = Nothing,
                                                 Optional ByVal lLastUserID As Long = -1) As Boolean
    Try
      Dim lstSet As New List(Of String)
      ' @ID is always present, and each SET clause added below is paired with its own parameter,
      ' so the list and the table stay in step.
      Dim htParameters As New Hashtable From {{"@ID", lConsignmentID}}
      If eOperStatus <> eConsignOperStatus.NoChange Then
        Dim lOperStatusID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CInt(eOperStatus), ReturnTypes.NumField1, False)
        If lOperStatusID > 0 Then lstSet.Add("PhysicalStatusID = @PhysicalStatusID") : htParameters.Add("@PhysicalStatusID", lOperStatusID)
      End If
      Select Case eFinStatus
        Case eConsignFinStatus.NoChange, eConsignFinStatus.None, eConsignFinStatus.NA, eConsignFinStatus.NotApplicable
        Case Else
          Dim lFinStatusID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", CInt(eFinStatus), ReturnTypes.NumField1, False)
          If lFinStatusID > 0 Then lstSet.Add("FinancialStatusID = @FinancialStatusID") : htParameters.Add("@FinancialStatusID", lFinStatusID)
      End Select
      If bSetActualDeliveryDate Then
        lstSet.Add("ActualDeliveryDate = @ActualDeliveryDate")
        ' A Date parameter left as Nothing arrives as Date.MinValue, which is why that value is
        ' read as "not set".
        htParameters.Add("@ActualDeliveryDate", If(dtmStatusDate = Date.MinValue, Date.Now, dtmStatusDate))
      End If
      If lLastUserID > -1 Then lstSet.Add("LastUserID = @LastUserID") : htParameters.Add("@LastUserID", lLastUserID)
      ' With nothing to change, no UPDATE runs and LastUpdated is left as it is.
      If lstSet.Count = 0 Then Return True

      ' LastUpdated uses the server clock, while ActualDeliveryDate comes from the client or the
      ' caller. For example, Delivered with NoChange, the date flag set and lLastUserID -1 builds:
      ' SET PhysicalStatusID = @PhysicalStatusID, ActualDeliveryDate = @ActualDeliveryDate,
      ' LastUpdated = GetDate().
      Dim sSQL As String = "UPDATE TMS_Consignment SET " & String.Join(", ", lstSet) & ", LastUpdated = GetDate() WHERE ID = @ID"
      Dim bIsOK As Boolean
      If bWithinTxn Then
        ' ExecTransaction runs the statement on the caller's open transaction, so it commits or
        ' rolls back with the caller's other work.
        bIsOK = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
      Else
        bIsOK = typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
      End If
      If Not bIsOK Then typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      Return bIsOK
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Adds (ynIsAdd Yes) or removes the extra charge whose pricing code has the given internal code
  ''' on the consignment. A charge already there is not added twice; with no such charge defined
  ''' there is nothing to do. The consignment must be repriced afterwards to price the line.
  ''' </summary>
  Public Shared Function AddRemoveConsignmentExtraCharge(ByVal lConsignmentID As Long, ByVal eCharge As enumInternalPricingCode, ByVal ynIsAdd As YesNoType,
                                                         ByVal typConnection As IConnectionVars) As Boolean
    Try
      Dim lPricingCodeID As Long = clsPricingCode.GetPricingCodeID(eCharge, typConnection)
      If lPricingCodeID <= 0 Then Return True
      ' Only an active charge whose PricingCodePID matches is taken from the cache. The filter is
      ' a WHERE-style string built from the numeric ID.
      Dim typCharge As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("PricingCodePID = " & lPricingCodeID & " AND Active = 1", typConnection)
      ' An ID of zero or less is read as no charge found.
      If typCharge.ID <= 0 Then Return True

      Dim htParameters As New Hashtable From {{"@ConsignmentID", lConsignmentID}, {"@ChargeID", typCharge.ID}}
      ' Removal deletes every line of that charge on the consignment and returns ExecSQL's result
      ' without calling Err_Handler.
      If ynIsAdd <> YesNoType.Yes Then
        Return typConnection.dbcConnector.ExecSQL("DELETE FROM TMS_ConsignmentExtraCharges WHERE ConsignmentID = @ConsignmentID AND ChargeID = @ChargeID", htParameters)
      End If

      ' Looks for an existing line of this charge first, so that adding twice is a no-op.
      Dim dtsExisting As DataSet = typConnection.dbcConnector.GetDataSet("SELECT ID FROM TMS_ConsignmentExtraCharges WHERE ConsignmentID = @ConsignmentID AND ChargeID = @ChargeID", "Table", htParameters)
      ' False means rows were found, so the charge is already there. True means no rows and falls
      ' through to the insert. Error is logged and fails.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExisting)
        Case TrueFalseErrorType.False
          Return True
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Return False
      End Select
      ' Quantity is fixed at 1; the description and GL account are copied from the charge
      ' definition.
      Dim typLine As New cls_TMS_ConsignmentExtraCharges With {.ConsignmentID = lConsignmentID, .ChargeID = typCharge.ID, .Description = typCharge.Description,
                                                               .Quantity = 1, .GLAccountID = typCharge.GLAccountID}
      Return clsConsignmentExtraCharge.SaveNewConsignmentExtraChargeLine(typLine, typConnection)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function
#End Region

  ''' <summary>
  ''' Loads the consignment, then its lines and extra charges from the live tables, runs the pricing
  ''' calculation and saves the result with UpdateConsignment. Calculate receives only the
  ''' consignment object, so the lines and charges must be attached to it first. Failures are
  ''' reported but not returned to the caller.
  ''' </summary>
  Private Shared Sub RePriceConsignment(ByVal lConsignmentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

    Try
      Dim objPriceOrder As New clsConsignmentPricing(typConnection)
      Dim typConsignment As cls_TMS_Consignment = GetConsignment(lConsignmentID, typConnection, False, False)
      clsConsignmentLine.GetConsignmentLines(typConsignment, typConnection, EnumConsignmentLineTable.TMS_ConsignmentLine, False)
      clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment, typConnection, EnumConsignmentExtraChargesTable.TMS_ConsignmentExtraCharges, False, False)

      ' The calculation is reached through the IConsignmentPricingInterface cast, and it changes
      ' typConsignment in place before it is saved.
      DirectCast(objPriceOrder, IConsignmentPricingInterface).Calculate(typConsignment)

      UpdateConsignment(typConsignment, typConnection, False, 0, False)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Returns True when any barcode on the consignment's item details already appears on a
  ''' TMS_CNItemLine whose consignment has a PhysicalStatusID other than the one looked up for code
  ''' -1. The barcodes are sent as an inline VALUES table joined on Barcode. The query does not
  ''' filter out typConsignment's own ID.
  ''' </summary>
  Public Shared Function BarcodesUsed(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean
    Try
      Dim sqlQuery As New StringBuilder
      sqlQuery.AppendLine("SELECT TOP 1 TMS_CNItemLine.ID from TMS_CNItemLine")
      sqlQuery.AppendLine("INNER JOIN TMS_ConsignmentLine on tms_consignmentline.id = TMS_CNItemLine.ConsignmentLineID")
      sqlQuery.AppendLine("INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ConsignmentLine.ConsignmentID")
      sqlQuery.AppendLine("INNER JOIN (VALUES")

      ' Starts False and becomes True after the first barcode. It places the commas between VALUES
      ' rows and, later, tells whether any barcode was added at all.
      Dim firstStatement As Boolean
      For Each Line In typConsignment.ConsignmentLines
        For Each CNItemDetail As cls_TMS_CNItemDetail In Line.CNItemDetail
          ' A comma goes before every row except the first, so three barcodes give (a),(b),(c).
          If firstStatement Then sqlQuery.Append(",")

          ' Str2SQL turns each barcode into a SQL literal before it goes into the VALUES list.
          sqlQuery.AppendLine("(" & typConnection.dbcConnector.Str2SQL(CNItemDetail.BarCode) & ")")

          firstStatement = True
        Next
      Next

      sqlQuery.AppendLine(") AS Barcodes(Barcode) ON Barcodes.Barcode = TMS_CNItemLine.Barcode")
      sqlQuery.AppendLine("WHERE TMS_Consignment.PhysicalStatusID <> " & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -1, ReturnTypes.NumField1, False))

      ' With no barcodes the VALUES list would be empty and the SQL invalid, so the method returns
      ' False before running it.
      If firstStatement = False Then
        Return False
      End If

      Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sqlQuery.ToString)
      ' No rows means the barcodes are unused. Rows found fall out of the Select to the final
      ' Return True.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
        Case TrueFalseErrorType.True
          Return False

        ' A query error is logged and then read as "not used".
        Case TrueFalseErrorType.Err
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
          Return False
      End Select

      Return True
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Copies each line's measured items, pallets, weight, dimensions and cubic into its Declared
  ''' fields, in memory only; nothing is saved here. The connection is used only for error
  ''' reporting.
  ''' </summary>
  Public Shared Sub PopulateDeclaredFromActuals(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars)
    Try
      For Each typConsignmentLine In typConsignment.ConsignmentLines
        With typConsignmentLine
          .DeclaredItems = .Items
          .DeclaredPallets = .Pallets
          .DeclaredWeight = .Weight
          .DeclaredWidth = .Width
          .DeclaredLength = .Length
          .DeclaredHeight = .Height
          .DeclaredCubic = .Cubic
        End With
      Next
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
  End Sub

  Public Shared Function UpdatePickupDepotID(ByVal lConsignmentID As Long, ByVal lPickupDepotID As Long, ByVal typConnection As clsConnectionVars) As Boolean
    Dim bIsOk As Boolean
    Try
      Dim strSQL As String
      ' Planning rows are matched on the TRACKING_LOCATION ID looked up for code 1.
      Dim iLocationReferenceTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 1, ReturnTypes.NumField1, False)
      strSQL = String.Format("UPDATE TMS_Consignment SET PickupDepotID = {0} WHERE ID = {1}", lPickupDepotID, lConsignmentID) & vbCrLf
      ' Both UPDATEs run in one batch, so the consignment's PickupDepotID and the matching
      ' planning rows point at the same new depot.
      strSQL &= String.Format("UPDATE TMS_ConsignmentPlanning SET LocationReferenceID = {0} WHERE ConsignmentID = {1} AND LocationReferenceTypeID = {2}", lPickupDepotID, lConsignmentID, iLocationReferenceTypeID) & vbCrLf
      bIsOk = typConnection.dbcConnector.ExecSQL(strSQL)

      If bIsOk = False Then typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      Return bIsOk
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Only the consignment row changes; planning rows are left as they are. An ExecSQL failure is
  ''' returned without calling Err_Handler.
  ''' </summary>
  Public Shared Function UpdateDeliveryDepotID(ByVal lConsignmentID As Long, ByVal lDeliveryDepotID As Long, ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim strSQL As String
      strSQL = String.Format("UPDATE TMS_Consignment SET DeliveryDepotID = {0} WHERE ID = {1}", lDeliveryDepotID, lConsignmentID) & vbCrLf
      Return typConnection.dbcConnector.ExecSQL(strSQL)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Adds one ServerQueue row for the consignment, with ActionEnum 1, the current user and the
  ''' server time, unless a matching row is already queued. When the consignment ID does not exist,
  ''' the SELECT returns nothing and no row is inserted.
  ''' </summary>
  Public Shared Function QueueForReprice(lConsignmentID As Long, typConnection As clsConnectionVars) As Boolean

    Try

      Dim sSQL As New StringBuilder
      sSQL.AppendLine("INSERT INTO ServerQueue ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen], [ActionEnum])")
      ' Val turns the enum into its number for the formatted SQL.
      sSQL.AppendLine(String.Format(" SELECT DISTINCT {0} AS ReferenceTypeEnum ", Val(eServerQueueReferenceType.Consignment)))
      sSQL.AppendLine(", TMS_Consignment.ID ")
      sSQL.AppendLine(String.Format(", {0} AS UserID", typConnection.chlHandler.UserID))
      sSQL.AppendLine(", GETDATE() AS LogWhen ")
      sSQL.AppendLine(", 1 AS ActionEnum ")
      sSQL.AppendLine(" FROM TMS_Consignment ")
      ' The duplicate check matches ReferenceTypeEnum 6 literally, while the insert uses
      ' eServerQueueReferenceType.Consignment. The check finds rows queued here only while the two
      ' hold the same value.
      sSQL.AppendLine(" LEFT JOIN ServerQueue ON ServerQueue.ReferenceTypeEnum = 6 AND ServerQueue.ReferenceID = TMS_Consignment.ID AND ActionEnum = 1")
      sSQL.AppendLine(String.Format(" WHERE TMS_Consignment.ID = {0}", lConsignmentID))
      ' The LEFT JOIN plus ID IS NULL keeps the consignment only when no matching queue row
      ' exists, so repeated calls do not add duplicates.
      sSQL.AppendLine(" AND ServerQueue.ID IS NULL")

      Return typConnection.dbcConnector.ExecSQL(sSQL.ToString)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Puts sMessage and a CR LF in front of the Instructions of the consignment and, through joins,
  ''' of its linked customer order and stock order, in one batch. An order link that matches no row
  ''' updates nothing in that table. On an exception the function ends without a Return and so gives
  ''' False, the Boolean default.
  ''' </summary>
  Public Shared Function AddToConsignmentInstructions(lConsignmentID As Long, sMessage As String, typConnection As IConnectionVars) As Boolean
    Try

      Dim sSQL As String
      sSQL = String.Format("UPDATE TMS_Consignment SET Instructions = {0} + Char(13) + Char(10) + Instructions WHERE ID = {1}", typConnection.dbcConnector.Str2SQL(sMessage), lConsignmentID) & vbCrLf
      sSQL &= String.Format(" UPDATE CustomerOrder SET Instructions = {0} + Char(13) + Char(10) + CustomerOrder.Instructions  FROM TMS_Consignment ", typConnection.dbcConnector.Str2SQL(sMessage)) & vbCrLf
      sSQL &= String.Format(" INNER JOIN CustomerOrder ON CustomerOrder.ID = TMS_Consignment.CustomerOrderID WHERE TMS_Consignment.ID = {0}", lConsignmentID) & vbCrLf
      sSQL &= String.Format(" UPDATE StockOrder SET Instructions = {0} + Char(13) + Char(10) + StockOrder.Instructions FROM TMS_Consignment ", typConnection.dbcConnector.Str2SQL(sMessage)) & vbCrLf
      sSQL &= String.Format(" INNER JOIN StockOrder ON StockOrder.ID = TMS_Consignment.StockOrderID WHERE TMS_Consignment.ID = {0}", lConsignmentID)
      Return typConnection.dbcConnector.ExecSQL(sSQL)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
  End Function

#Region " Delivery and pricing details "

  ''' <summary>
  ''' Delivers an auto-delivery consignment at the depot it arrived at: a destination record for the
  ''' item lines given (for the whole consignment without item lines), then the Delivered status.
  ''' A consignment already delivered is left as it is. Runs in the caller's open transaction.
  ''' </summary>
  Public Shared Function DeliverAutoConsignment(ByVal lstCNItemLineIDs As List(Of Long), ByVal lConsignmentID As Long, ByVal bHasCNItem As Boolean, ByVal lDepotID As Long,
                                                ByVal lPhysicalStatusID As Long, ByVal typConnection As IConnectionVars) As Boolean
    Try
      ' lPhysicalStatusID comes from the caller, so it must be the consignment's current stored
      ' status for this early return to be right.
      If lPhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", CInt(eConsignOperStatus.Delivered), ReturnTypes.NumField1, False) Then Return True
      ' Non-positive item IDs are dropped, so {12, 0, -1, 15} gives {12, 15}. When bHasCNItem is
      ' set but every ID is filtered out, the list is empty, which gives the same result as having
      ' no item lines.
      Dim lstItems As List(Of Long) = If(bHasCNItem, lstCNItemLineIDs.Where(Function(x) x > 0).ToList, New List(Of Long))
      ' A throwaway consignment with only ID and DeliveryDepotID set is enough for the SQL
      ' builder. The destination record therefore goes to lDepotID rather than to the stored
      ' delivery depot.
      Dim sSQL As String = clsConsignmentLine.GetSQL_CreateDestinationRecord(New cls_TMS_Consignment With {.ID = lConsignmentID, .DeliveryDepotID = lDepotID}, lstItems, typConnection)
      ' A failed destination record stops here, before the status changes.
      If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
      ' Sets Delivered in the same transaction and stamps the delivery date now. The financial
      ' status is left alone, and LastUserID is not written.
      Return UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Delivered, typConnection, eConsignFinStatus.NoChange, True, True, Date.Now, -1)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The price calculation of the consignment as it stands now, one note per line of text: the
  ''' consignment is priced again on a copy (nothing is saved) and the notes of the consignment,
  ''' its lines and its extra charges are returned.
  ''' </summary>
  Public Shared Function GetConsignmentCharges(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As String
    Dim sbCharges As New StringBuilder
    Try
      ' The calculation runs on the clone, so the caller's consignment keeps its current prices
      ' and notes.
      Dim typCopy As cls_TMS_Consignment = DirectCast(typConsignment.Clone, cls_TMS_Consignment)
      DirectCast(New clsConsignmentPricing(typConnection), IConsignmentPricingInterface).Calculate(typCopy)
      ' The consignment-level and extra-charge notes may be Nothing and are skipped. Each line's
      ' CalcDescription is read without that check.
      If typCopy.ConsignmentCalcDescription IsNot Nothing Then sbCharges.AppendLine(typCopy.ConsignmentCalcDescription.ToString.TrimEnd)
      For Each typLine As cls_TMS_ConsignmentLine In typCopy.ConsignmentLines
        sbCharges.AppendLine(typLine.CalcDescription.ToString.TrimEnd)
      Next
      If typCopy.ExtraChargeCalcDescription IsNot Nothing Then sbCharges.AppendLine(typCopy.ExtraChargeCalcDescription.ToString.TrimEnd)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    ' On an exception, whatever was built before the failure is returned, which may be empty.
    Return sbCharges.ToString
  End Function

  ''' <summary>
  ''' Marks the consignment as requiring a pre-delivery when its receiver asks for pre-delivery
  ''' confirmation.
  ''' </summary>
  Public Shared Sub SetConsignmentPreDeliveryFlag(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars)
    Try
      ' Without a receiver there is nothing to look up, and the flag stays as it is.
      If typConsignment.ReceiverID <= 0 Then Return
      Dim dtsReceiver As DataSet = typConnection.dbcConnector.GetDataSet("SELECT PreDeliveryConfirmation FROM SenderReceiver WHERE ID = @ID", "Table", New Hashtable From {{"@ID", typConsignment.ReceiverID}})
      ' The flag is only ever set to Yes here, never cleared, and only in memory. Val reads an
      ' empty or NULL column as 0, which is not Yes.
      If typConnection.dbcConnector.DatasetIsEmpty(dtsReceiver) = TrueFalseErrorType.False AndAlso Val(dtsReceiver.Tables(0).Rows(0)(0).ToString) = YesNoType.Yes Then
        typConsignment.RequiresPreDelivery = YesNoType.Yes
      End If
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' The IDs of the consignment's planning records that are not yet in, not out and not proposed
  ''' out: the delivery legs still to be planned. No rows or a query error give an empty list.
  ''' </summary>
  Public Shared Function GetOutstandingConsignDeliveryRecords(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As List(Of Long)
    Dim lstIDs As New List(Of Long)
    Try
      Dim dtsRecords As DataSet = typConnection.dbcConnector.GetDataSet("SELECT ID FROM TMS_ConsignmentPlanning WHERE ConsignmentID = @ConsignmentID" &
                                                                       " AND InActualFlag = 0 AND OutActualFlag = 0 AND OutProposedFlag = 0", "Table", New Hashtable From {{"@ConsignmentID", lConsignmentID}})
      ' No rows returns an empty list quietly. A query error is logged and also returns an empty
      ' list.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRecords)
        Case TrueFalseErrorType.False
          For Each drwRecord As DataRow In dtsRecords.Tables(0).Rows
            lstIDs.Add(CLng(drwRecord("ID")))
          Next
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return lstIDs
  End Function
#End Region


  ''' <summary>
  ''' Queues the printing of the consignment note for a consignment that came in by import (an EDI
  ''' file picked up from the manifest inbox: ConsignImported set), for the current user. Other
  ''' consignments are left alone. With bWithinTxn the request is written in the caller's open
  ''' transaction.
  ''' </summary>
  Public Shared Function CreatePrintRequestForEDIConsignment(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
    Try
      Dim dtsConsignment As DataSet = typConnection.dbcConnector.GetDataSet("SELECT ConsignImported FROM TMS_Consignment WHERE ID = @ID", "Table", New Hashtable From {{"@ID", lConsignmentID}})
      ' No row, a query error, or a zero or empty ConsignImported all return True without creating
      ' a request.
      If typConnection.dbcConnector.DatasetIsEmpty(dtsConsignment) <> TrueFalseErrorType.False OrElse Val(dtsConsignment.Tables(0).Rows(0)(0).ToString) = 0 Then Return True
      Dim typPrintRequest As New cls_PrintRequest With {.DocumentType = EnumPrintRequestDocumentType.Consignment, .DocumentID = lConsignmentID, .UserID = typConnection.chlHandler.UserID}
      ' Inside a transaction the insert SQL is run through ExecTransaction. Otherwise
      ' InsertPrintRequest does its own write.
      If bWithinTxn Then Return typConnection.dbcConnector.ExecTransaction(clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typConnection))
      Return clsPrintRequest.InsertPrintRequest(typPrintRequest, typConnection)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function


End Class
