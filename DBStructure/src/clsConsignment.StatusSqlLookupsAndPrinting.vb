' Builds SQL text for consignment status and date updates, looks consignments up by ID, number or
' reference, copies sender or receiver details onto a consignment, and prints consignments and
' their labels. The GetSQL_ functions only return SQL strings for the caller to run; when building
' fails, they report through chlHandler.Err_Handler and return an EXEC LogCriticalError statement
' naming the method instead. The lookup functions run their query and branch on the three-way
' result of DatasetIsEmpty, treating Error, True (no rows) and False (rows found) separately.
' SetSenderReceiverToConsignmentType relies on GetAreaID to choose an area before the matching
' Populate…Area call runs. Each print routine builds a clsLANTAVIAForms, applies copy settings,
' sets the ConsignmentID criteria, prints, and disposes the form unless it went to preview.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Management

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Returns an UPDATE that changes FinancialStatusID only while the row still holds
    ''' lExistStatusID, so it works as a compare-and-set: if something else changed the status
    ''' first, the statement matches zero rows and changes nothing. For example, ID 500, new status
    ''' 3 and existing status 2 give "UPDATE TMS_Consignment SET FinancialStatusID = 3 WHERE ID =
    ''' 500 AND FinancialStatusID = 2".
    ''' </summary>
    Public Shared Function GetSQL_Update_ConsignmentFinStatus(lConsignmentID As Long, lConsignmentFinancialStatusID As Long, lExistStatusID As Long, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE TMS_Consignment SET FinancialStatusID = " & lConsignmentFinancialStatusID
            sSQL &= " WHERE ID = " & lConsignmentID & " AND FinancialStatusID = " & lExistStatusID
        Catch ex As Exception
            ' On failure the caller still gets runnable SQL, a call that logs the method name,
            ' rather than an empty or half-built UPDATE. The same fallback is used by every
            ' GetSQL_ function below.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns SQL that sets PrintedFlag to the numeric value of ynPrinted. Only Yes increments
    ''' PrintCount and stamps PrintDate with the server's getdate(). Any other value resets
    ''' PrintCount to 0 and leaves PrintDate as it was.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePrintedFlag(lConsignmentID As Long,
                                                    ynPrinted As YesNoType,
                                                    typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE TMS_Consignment "
            sSQL &= " SET PrintedFlag = " & ynPrinted

            ' Marking a consignment printed twice yields PrintCount 2; setting it back to No wipes
            ' the count, so the next Yes starts again at 1.
            If ynPrinted = YesNoType.Yes Then
                sSQL &= " , PrintCount = PrintCount + 1 "
                sSQL &= " , PrintDate = getdate() "
            Else
                sSQL &= " , PrintCount = 0 "
            End If
            sSQL &= " WHERE ID = " & lConsignmentID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Each run of the returned statement adds exactly one to PickupAttempts. The increment happens
    ''' on the server, so running it twice records two attempts.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePickupAttempts(lConsignmentID As Long,
                                             typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " UPDATE TMS_Consignment "
            sSQL &= "   SET PickupAttempts = PickupAttempts + 1 "
            sSQL &= " WHERE ID = " & lConsignmentID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes all six pickup and delivery date and time columns from the consignment object in one
    ''' statement, so every one of them is overwritten, not just those that changed. Each value is
    ''' formatted by dbcConnector.Date2SQL, and the row is chosen by the object's own ID.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePickupDeliveryDate(typConsignment As cls_TMS_Consignment,
                                           typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typConsignment

                sSQL &= " UPDATE TMS_Consignment "
                sSQL &= " SET [PickupDate] = " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                sSQL &= "   , [PickupTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                sSQL &= "   , [PickupTimeTo] = " & typConnection.dbcConnector.Date2SQL(.PickupTimeTo)
                sSQL &= "   , [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sSQL &= "   , [DeliveryTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                sSQL &= "   , [DeliveryTimeTo] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                sSQL &= " WHERE ID = " & .ID


            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Stamps LastViewed with server time. LastViewedByID comes from the handler's current UserID,
    ''' not from the consignment, so the viewer recorded is whoever is signed in on typConnection.
    ''' </summary>
    Public Shared Function GetSQL_UpdateWebUserViewedConsignment(typConsignment As cls_TMS_Consignment,
                                           typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typConsignment

                sSQL &= " UPDATE TMS_Consignment "
                sSQL &= " SET [LastViewed] = GetDate() "
                sSQL &= "   , [LastViewedByID] = " & typConnection.chlHandler.UserID
                sSQL &= " WHERE ID = " & .ID


            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Lookup for AdvancedTextBox that resolves exactly one consignment by ID, Consignment_Number
    ''' or Consignment_Reference. On a unique match it writes back all three ByRef values (lID,
    ''' sCode, sDescription) and returns True. A blank search, no row, more than one row or an error
    ''' returns False and leaves the ByRef values as they were.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                                ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
                                ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""


            ' A Code search with no code is rejected before any query is built.
            If eSearch = AdvancedTextBox.eSearchField.Code And sCode = "" Then
                Return False
            End If

            ' TOP 2 is enough to tell a unique match from an ambiguous one without fetching every
            ' matching row.
            sSQL &= " SELECT TOP 2 "
            sSQL &= "  [TMS_Consignment].[ID] "
            sSQL &= ", [TMS_Consignment].[Consignment_Number] "
            sSQL &= ", [TMS_Consignment].[Consignment_Reference] "
            sSQL &= " FROM [TMS_Consignment] "

            ' An ID search uses only lID; the text inputs and the debtor filter in sSearch1 are
            ' ignored on this path.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [TMS_Consignment].[ID] = " & lID
            Else
                ' For text searches, all inputs empty means there is nothing to filter on, so the
                ' method stops before emitting a WHERE.
                If sCode = "" And sDescription = "" And sSearch1 = "" And sSearch2 = "" Then
                    Return False
                End If
                sSQL &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [TMS_Consignment].[Consignment_Number] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " [TMS_Consignment].[Consignment_Reference] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select


                ' sSearch1, when given, narrows the match to one debtor. CLng throws on
                ' non-numeric text, and the outer Catch then reports the error and returns False.
                ' For example, sCode "CN123" with sSearch1 "42" filters on that number and on
                ' DebtorID = 42.
                If sSearch1 <> "" Then
                    sSQL &= "AND TMS_Consignment.DebtorID" & " = " & CLng(sSearch1)
                End If

            End If

            Dim ds As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' DatasetIsEmpty gives three outcomes. Only False (rows present) goes on to read data;
            ' an error is reported before returning False.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows means the number or reference is not unique, so nothing is written
                    ' back.
                    If ds.Tables(0).Rows.Count > 1 Then Return False
                    ' Row values are assigned through implicit conversion into the ByRef String
                    ' and Long variables.
                    sCode = ds.Tables(0).Rows(0)("Consignment_Number")
                    sDescription = ds.Tables(0).Rows(0)("Consignment_Reference")
                    lID = ds.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the Consignment_Number stored on the TMS_CNQuote row with this ID. It returns an
    ''' empty string when the row is missing or any error occurs, so callers cannot tell "no quote"
    ''' from "failed". lQuoteID is ByRef but is never changed here.
    ''' </summary>
    Public Shared Function GetCNQuoteNo(ByRef lQuoteID As Long, typConnection As IConnectionVars) As String
        Try
            Dim ds As DataSet
            Dim sSQL As String = ""
            sSQL &= " SELECT TOP 1 "
            sSQL &= " Consignment_Number "
            sSQL &= " FROM TMS_CNQuote "
            sSQL &= " WHERE ID = " & lQuoteID
            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case TrueFalseErrorType.True
                    Return ""
                Case TrueFalseErrorType.False
                    Return ds.Tables(0).Rows(0)("Consignment_Number")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Builds the select with GetSQL_TMS_Consignment around the caller's search clause, runs it,
    ''' and hands the DataSet and bHeaderOnly to Populate_TMS_ConsignmentList. An exception at any
    ''' step is reported and the empty list created at the start is returned.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentList(sSearchClause As String, bHeaderOnly As Boolean, typConnection As IConnectionVars) As List(Of cls_TMS_Consignment)
        Dim lstValues As New List(Of cls_TMS_Consignment)
        Try
            Dim ds As DataSet
            Dim sSQL As String
            sSQL = GetSQL_TMS_Consignment(sSearchClause, typConnection)

            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            lstValues = Populate_TMS_ConsignmentList(ds, bHeaderOnly, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lstValues
    End Function

    ''' <summary>
    ''' Loads the sender/receiver record and copies its name, contact, address and area onto either
    ''' the sender side (bIsSender True) or the receiver side of the consignment. It returns True
    ''' only when every step completes; an exception partway can leave some fields already
    ''' overwritten. The consignment's Customer must already be set, because its ID and
    ''' CustomGroupID feed GetAreaID.
    ''' </summary>
    Public Shared Function SetSenderReceiverToConsignmentType(lSenderReceiverID As Long,
                                                          bIsSender As Boolean,
                                                          ByRef typConsignment As cls_TMS_Consignment,
                                                          typConnection As IConnectionVars) As Boolean
        Dim bStatus As Boolean = False
        Try
            Dim typSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(lSenderReceiverID, typConnection)
            If bIsSender Then
                With typConsignment
                    .SenderID = typSenderReceiver.ID
                    .SenderName = typSenderReceiver.Name
                    .SenderContactName = typSenderReceiver.ContactPerson
                    .SenderAddress = typSenderReceiver.Address
                    ' The address ID is read back from the address object just assigned, so the ID
                    ' and the object stay in step.
                    .SenderAddressID = .SenderAddress.ID
                    ' Clearing the manual-address flag marks the address as coming from the
                    ' sender/receiver record rather than typed in.
                    .SenderManAddress = False
                    ' The record's own PickupDeliveryAreaID is passed as the fallback default;
                    ' GetAreaID decides whether customer postcode mappings take precedence.
                    .SenderAreaID = GetAreaID(.SenderAddress, .Customer.ID, .Customer.CustomGroupID, typSenderReceiver.PickupDeliveryAreaID, typConnection)
                    ' A direct-delivery sender turns off automatic pickup and delivery and sets
                    ' the delivery depot to the pickup depot. This happens only on the sender
                    ' side; the receiver branch has no direct-delivery handling.
                    If typSenderReceiver.DirectDeliveryFlag = YesNoType.Yes Then
                        .DirectDeliveryFlag = YesNoType.Yes
                        .AutoPickup = YesNoType.No
                        .AutoDelivery = YesNoType.No
                        .DeliveryDepotID = .PickupDepotID
                    End If
                    ' Runs after SenderAreaID is set, so the area details are filled from the
                    ' newly chosen area.
                    PopulateSenderArea(typConsignment, typConnection)
                End With
            Else
                With typConsignment
                    .ReceiverID = typSenderReceiver.ID
                    .ReceiverName = typSenderReceiver.Name
                    .ReceiverContactName = typSenderReceiver.ContactPerson
                    .ReceiverAddress = typSenderReceiver.Address
                    .ReceiverAddressID = .ReceiverAddress.ID
                    .ReceiverManAddress = False
                    .ReceiverAreaID = GetAreaID(.ReceiverAddress, .Customer.ID, .Customer.CustomGroupID, typSenderReceiver.PickupDeliveryAreaID, typConnection)
                    ' As on the sender side, this runs after ReceiverAreaID is assigned.
                    PopulateReceiverArea(typConsignment, typConnection)
                End With
            End If
            bStatus = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bStatus
    End Function

    ''' <summary>
    ''' Chooses an area in three steps. First, when CUSTOMER_AREA_OVERRIDES_RECEIVER is Yes, a
    ''' customer-specific postcode mapping is tried. Next comes lDefaultAreaID. Last, when
    ''' DEFAULT_SENDER_RECEIVER_AREA is anything but No, a postcode mapping is used only if it is a
    ''' debtor override. It returns 0 when every step finds nothing or an error occurs.
    ''' </summary>
    Public Shared Function GetAreaID(typAddress As cls_Address,
                                 lDebtorID As Long,
                                 lCustomerGroupID As Long,
                                 lDefaultAreaID As Long,
                                 typConnection As IConnectionVars) As Long
        Dim lAreaID As Long = 0
        Try
            If clsClientPreferences.GetClientPrefDefaultID("CUSTOMER_AREA_OVERRIDES_RECEIVER", typConnection) = clsYesNoVar.Yes(typConnection) Then
                Dim typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typAddress.Suburb,
                                                                                                                                           typAddress.Postcode,
                                                                                                                                           lDebtorID,
                                                                                                                                           lCustomerGroupID,
                                                                                                                                           typConnection,
                                                                                                                                           True)
                ' Only a positive area ID counts as a match; 0 lets the later steps run.
                If typPostCodeToDeliveryArea.PickupDeliveryAreaID > 0 Then
                    lAreaID = typPostCodeToDeliveryArea.PickupDeliveryAreaID
                End If
            End If
            ' Example: the first preference is Yes but the postcode maps to 0, and the default is
            ' 15, so 15 is returned.
            If lAreaID = 0 Then
                lAreaID = lDefaultAreaID
            End If
            ' This step runs only while the area is still 0. Example: default 0 and the lookup
            ' returns area 7 without _IsDebtorOverride, so the result stays 0.
            If lAreaID = 0 And clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SENDER_RECEIVER_AREA", typConnection) <> clsYesNoVar.No(typConnection) Then
                Dim typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typAddress.Suburb,
                                                                                                                           typAddress.Postcode,
                                                                                                                           lDebtorID,
                                                                                                                           lCustomerGroupID,
                                                                                                                           typConnection,
                                                                                                                           False)
                If typPostCodeToDeliveryArea.PickupDeliveryAreaID > 0 And typPostCodeToDeliveryArea._IsDebtorOverride Then
                    lAreaID = typPostCodeToDeliveryArea.PickupDeliveryAreaID
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lAreaID
    End Function

    ''' <summary>
    ''' True when the consignment appears on at least one manifest whose route header is flagged
    ''' IsShipping. IDs below 1 return False without a query. A query error is reported and also
    ''' gives False.
    ''' </summary>
    Public Shared Function IsShippingConsignment(lConsignmentID As Long,
                                             typConnection As IConnectionVars) As Boolean
        Dim bIsShipping As Boolean = False

        Try
            If lConsignmentID < 1 Then Exit Try
            Dim sSQL As String = ""
            With typConnection.dbcConnector

                sSQL &= "DECLARE @ConsignmentID AS BIGINT" & vbCrLf
                sSQL &= "SET @ConsignmentID = " & lConsignmentID & vbCrLf
                sSQL &= "SELECT" & vbCrLf
                sSQL &= "	TOP 1 RouteHeader.ID" & vbCrLf
                sSQL &= "FROM" & vbCrLf
                sSQL &= "	TMS_ManifestLine ManifestLine" & vbCrLf
                sSQL &= "	INNER JOIN TMS_Manifest Manifest ON " & vbCrLf
                sSQL &= "	(" & vbCrLf
                sSQL &= "		ManifestLine.ConsignmentID = @ConsignmentID " & vbCrLf
                sSQL &= "		AND ManifestLine.ManifestID = Manifest.ID" & vbCrLf
                sSQL &= "	)" & vbCrLf
                ' YesNoType.Yes is concatenated as its numeric value, so the join keeps only
                ' routes whose IsShipping matches it.
                sSQL &= "	INNER JOIN RouteHeader ON (Manifest.RouteCodeID = RouteHeader.ID AND RouteHeader.IsShipping = " & YesNoType.Yes & ")" & vbCrLf

                Dim ds = .GetDataSet(sSQL)

                ' Any returned row is enough; TOP 1 stops after the first matching route.
                Select Case .DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.False
                        bIsShipping = True
                    Case TrueFalseErrorType.True
                        bIsShipping = False
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                End Select

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bIsShipping
    End Function

    ''' <summary>
    ''' True when the consignment is a consolidated child or has a positive ConsolidatedParentID. A
    ''' missing row, a query error or an exception all return False.
    ''' </summary>
    Public Shared Function GetConsignmentConsolidateFlag(lConsignmentID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT IsConsolidatedChild, ConsolidatedParentID FROM TMS_Consignment WHERE ID = " & lConsignmentID

            Dim ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim enumresults As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(ds)
            Select Case enumresults
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    With ds.Tables(0).Rows(0)
                        ' Or evaluates both columns; the comparisons rely on late-bound conversion
                        ' of the row values.
                        If .Item("IsConsolidatedChild") = YesNoType.Yes Or .Item("ConsolidatedParentID") > 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    End With
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prints with the destination that clsLANTAVIAForms chooses by default. The copy list replaces
    ''' the form's CopyControl only when GetConsignmentCopies returns entries. Both Criteria and
    ''' SetLegacyArguments carry the ID, so either report style gets it.
    ''' </summary>
    Public Shared Sub PrintConsignment(lConsignmentID As Long, typConnection As IConnectionVars)
        Try
            Dim frmLANTAVIAForms As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Consignment)
            Dim lstCopyDetails As List(Of clsLANTAVIAForms.CopyDetail) = clsConsignment.GetConsignmentCopies(typConnection)
            If lstCopyDetails.Count > 0 Then
                frmLANTAVIAForms.CopyControl = lstCopyDetails
            End If
            frmLANTAVIAForms.Criteria("ConsignmentID") = lConsignmentID
            frmLANTAVIAForms.SetLegacyArguments(lConsignmentID)
            frmLANTAVIAForms.Print()
            ' A preview window keeps using this form object and disposes it itself, so disposing
            ' it here would break actions such as refresh.
            If frmLANTAVIAForms.ReportDestination <> enumLANTAVIAFormsOutputDestination.Preview Then
                'Do not dispose if we are showing the preview form
                'The Preview form will dispose itself
                frmLANTAVIAForms.Dispose()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as the overload above, with the given icon passed to the form.
    ''' </summary>
    Public Shared Sub PrintConsignment(lConsignmentID As Long, icoFormIcon As Icon, typConnection As IConnectionVars)
        Try
            Dim frmLANTAVIAForms As New clsLANTAVIAForms(typConnection, icoFormIcon, enumLANTAVIAFormsReportItem.Consignment)
            Dim lstCopyDetails As List(Of clsLANTAVIAForms.CopyDetail) = clsConsignment.GetConsignmentCopies(typConnection)
            If lstCopyDetails.Count > 0 Then
                frmLANTAVIAForms.CopyControl = lstCopyDetails
            End If
            frmLANTAVIAForms.Criteria("ConsignmentID") = lConsignmentID
            frmLANTAVIAForms.SetLegacyArguments(lConsignmentID)
            frmLANTAVIAForms.Print()
            If frmLANTAVIAForms.ReportDestination <> enumLANTAVIAFormsOutputDestination.Preview Then
                'Do not dispose if we are showing the preview form
                'The Preview form will dispose itself
                'frmICSforms will not become disposed if it calls frmPreview which tries to use it for instsance, if you refresh
                frmLANTAVIAForms.Dispose()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Forces the Printer destination. The given PrinterSettings go both to the form and to the
    ''' legacy arguments, so either report style prints on the chosen printer.
    ''' </summary>
    Public Shared Sub PrintConsignment(lConsignmentID As Long, icoFormIcon As Icon, pstSettings As Drawing.Printing.PrinterSettings, typConnection As IConnectionVars)
        Try
            Dim frmLANTAVIAForms As New clsLANTAVIAForms(typConnection, icoFormIcon, enumLANTAVIAFormsReportItem.Consignment, enumLANTAVIAFormsOutputDestination.Printer)
            Dim lstCopyDetails As List(Of clsLANTAVIAForms.CopyDetail) = clsConsignment.GetConsignmentCopies(typConnection)

            If lstCopyDetails.Count > 0 Then
                frmLANTAVIAForms.CopyControl = lstCopyDetails
            End If
            frmLANTAVIAForms.PrinterSettings = pstSettings
            frmLANTAVIAForms.Criteria("ConsignmentID") = lConsignmentID
            frmLANTAVIAForms.SetLegacyArguments(lConsignmentID, pstSettings)
            frmLANTAVIAForms.Print()
            If frmLANTAVIAForms.ReportDestination <> enumLANTAVIAFormsOutputDestination.Preview Then
                'Do not dispose if we are showing the preview form
                'The Preview form will dispose itself
                'frmICSforms will not become disposed if it calls frmPreview which tries to use it for instsance, if you refresh
                frmLANTAVIAForms.Dispose()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' For the MultiPresentationClientReport format, the whole ID list goes in as one criteria
    ''' value and Print runs once, without legacy arguments. Any other format prints each ID in its
    ''' own pass, resetting criteria and legacy arguments every time on the same form object.
    ''' </summary>
    Public Shared Sub PrintConsignment(lstConsignmentID As List(Of Long), icoFormIcon As Icon, pstSettings As Drawing.Printing.PrinterSettings, typConnection As IConnectionVars)
        Try
            Dim frmLANTAVIAForms As New clsLANTAVIAForms(typConnection, icoFormIcon, enumLANTAVIAFormsReportItem.Consignment, enumLANTAVIAFormsOutputDestination.Printer)
            Dim lstCopyDetails As List(Of clsLANTAVIAForms.CopyDetail) = clsConsignment.GetConsignmentCopies(typConnection)

            If lstCopyDetails.Count > 0 Then
                frmLANTAVIAForms.CopyControl = lstCopyDetails
            End If
            frmLANTAVIAForms.PrinterSettings = pstSettings
            Select Case frmLANTAVIAForms.ReportFormat
                Case Is = enumLANTAVIAFormsReportFormat.MultiPresentationClientReport
                    frmLANTAVIAForms.Criteria("ConsignmentID") = lstConsignmentID
                    frmLANTAVIAForms.Print()
                Case Else
                    For i As Integer = 0 To lstConsignmentID.Count - 1
                        If lstConsignmentID(i).ToString <> "" Then
                            frmLANTAVIAForms.Criteria("ConsignmentID") = lstConsignmentID(i)
                            frmLANTAVIAForms.SetLegacyArguments(lstConsignmentID(i), pstSettings)
                            frmLANTAVIAForms.Print()
                        End If
                    Next
            End Select
            ' Disposal waits until every ID has printed, since all passes share one form object.
            If frmLANTAVIAForms.ReportDestination <> enumLANTAVIAFormsOutputDestination.Preview Then
                'Do not dispose if we are showing the preview form
                'The Preview form will dispose itself
                'frmICSforms will not become disposed if it calls frmPreview which tries to use it for instsance, if you refresh
                frmLANTAVIAForms.Dispose()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a label form ID through GetConsignmentSubcontractorConsignmentLabelPrintFormID,
    ''' which also fills the printer name and always-preview flag by reference. It prints straight
    ''' to a printer only when a form ID exists, bPrintToPrinter is True and always-preview is off.
    ''' Otherwise the label goes to the default destination; with no form ID it is passed as 0.
    ''' </summary>
    Public Shared Sub PrintConsignmentLabels(lConsignmentID As Long, typConnection As IConnectionVars, Optional bPrintToPrinter As Boolean = False)
        Try
            Dim lLabelFormID As Long
            Dim lSubcontractorID As Long = 0
            Dim sPrinterName As String = ""
            Dim bAlwaysPreview As Boolean
            lLabelFormID = GetConsignmentSubcontractorConsignmentLabelPrintFormID(lConsignmentID, typConnection, lSubcontractorID, sPrinterName, bAlwaysPreview)
            If lLabelFormID > 0 Then
                If bPrintToPrinter And Not bAlwaysPreview Then
                    Dim pstSettings As New Drawing.Printing.PrinterSettings
                    Dim bFound As Boolean = False
                    If sPrinterName <> "" Then
                        ' Asks WMI for the installed printers so that a configured name missing
                        ' from this machine is not applied.
                        Using searcher As New ManagementObjectSearcher("Select * from Win32_Printer")
                            Using printers As ManagementObjectCollection = searcher.Get()
                                For Each printer As ManagementObject In printers
                                    Using printer
                                        ' The match ignores case, so "Label1" and "LABEL1" count
                                        ' as the same printer. Each ManagementObject is disposed
                                        ' by its Using block, even when the loop exits early.
                                        If printer("name").ToString.ToLower = sPrinterName.ToLower Then
                                            bFound = True
                                            Exit For
                                        End If
                                    End Using
                                Next
                            End Using
                        End Using
                    End If
                    ' If the configured printer is not found, pstSettings keeps a new
                    ' PrinterSettings, which refers to the system default printer.
                    If bFound Then
                        pstSettings = New Drawing.Printing.PrinterSettings
                        pstSettings.PrinterName = sPrinterName
                    End If


                    clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection,
                                                   enumLANTAVIAFormsReportItem.ConsignmentLabel,
                                                   "ConsignmentID",
                                                   lConsignmentID,
                                                   pstSettings,
                                                   enumLANTAVIAFormsOutputDestination.Printer,
                                                   1,
                                                   lLabelFormID,
                                                   Nothing)
                Else
                    clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection,
                                                   enumLANTAVIAFormsReportItem.ConsignmentLabel,
                                                   "ConsignmentID",
                                                   lConsignmentID,
                                                   Nothing,
                                                   enumLANTAVIAFormsOutputDestination.Default,
                                                   1,
                                                   lLabelFormID,
                                                   Nothing)

                End If
            Else
                clsCommonFunctions.GenericPrintLANTAVIAForm(typConnection,
                                                   enumLANTAVIAFormsReportItem.ConsignmentLabel,
                                                   "ConsignmentID",
                                                   lConsignmentID,
                                                   Nothing,
                                                   enumLANTAVIAFormsOutputDestination.Default,
                                                   1,
                                                   0,
                                                   Nothing)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

End Class
