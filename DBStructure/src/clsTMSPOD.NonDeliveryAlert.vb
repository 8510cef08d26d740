' Builds and emails one HTML report per depot listing manifest lines that could not be delivered.
' The single shared method first reads the sender and default addresses from the EMAIL_SETUP
' parameter. It then queries the lines whose IDs are in _lManifestLineIDsNotDelivered and that
' carry one of three tracking statuses, with rows sorted by depot and manifest. Walking those
' rows, it builds one body per depot, adds a header block whenever the manifest changes and a
' table row per grouped consignment and reason, and sends the body when the depot changes and
' again after the last row. Query failures, send failures, missing addresses and exceptions are
' passed to typConnection.chlHandler instead of propagating.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Partial Public Class clsTMSPOD

    ''' <summary>
    ''' Expects _lManifestLineIDsNotDelivered to be filled by the class before the call, since its
    ''' values form the IN list that decides which lines are reported.
    ''' </summary>
    Public Shared Sub SendDepotNonDeliveryAlert(ByVal typConnection As IConnectionVars)
        Try
            Dim strMailBody As String = ""
            Dim strSQL As String = ""
            Dim dsData As DataSet
            Dim enmIsEmpty As TrueFalseErrorType
            Dim lEmailTypeID As Long
            Dim strDefaultEmailAddress As String
            Dim strFromEmailAddress As String
            Dim strDepotName As String
            ' Starts at 0 as a Long, so the first row's ManifestID differs and opens a manifest
            ' header block.
            Dim lManifestID As Long
            Dim strDefaultDepotEmailAddress As String

            strMailBody = ""
            strSQL = ""
            strFromEmailAddress = ""
            strDefaultDepotEmailAddress = ""
            strDefaultEmailAddress = ""
            ' An empty strDepotName makes the first row take the depot-change branch, but with
            ' strMailBody still empty nothing is sent there.
            strDepotName = ""

            ' Val turns the looked-up ID into a number; text that does not start with digits
            ' yields 0.
            lEmailTypeID = Val(typConnection.prmParameters.GetParamID("EMAILING_TYPE", SearchParam_Types.Parameter, 6, SearchParam_SortByTypes.ID))

            ' Description supplies the sender address. TextField1 is used only to construct the
            ' clsMail object, not as a recipient.
            With typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Code, lEmailTypeID)
                strFromEmailAddress = .Description
                strDefaultEmailAddress = .TextField1
            End With

            ' Produces one row per combination of manifest, consignment, receiver and
            ' not-delivered reason, with a count of the matching lines.
            strSQL = " SELECT DISTINCT" & vbCrLf
            strSQL = strSQL & " TMS_Manifest.ID AS ManifestID " & vbCrLf
            strSQL = strSQL & " , TMS_Manifest.ManifestNumber " & vbCrLf
            strSQL = strSQL & " , TMS_Depot.ID AS DepotID " & vbCrLf
            strSQL = strSQL & " , TMS_Depot.Code AS DepotName " & vbCrLf
            strSQL = strSQL & " , ISNULL(DeliveryRun.Code,'') AS DeliveryRun " & vbCrLf
            strSQL = strSQL & " , TMS_Driver.Name AS DriverName " & vbCrLf
            strSQL = strSQL & " , TMS_VehicleType.Code AS VehicleType " & vbCrLf
            strSQL = strSQL & " , ISNULL(Creditor.Code,'') as SubContractor " & vbCrLf
            strSQL = strSQL & " , TMS_Consignment.Consignment_Number AS ConsignmentNumber" & vbCrLf
            strSQL = strSQL & " , TMS_Consignment.Consignment_Reference AS ConsignmentReference" & vbCrLf
            strSQL = strSQL & " , Debtor.DebtorNo " & vbCrLf
            ' When ReceiverManAddress is 1, the name and suburb come from the consignment and its
            ' manually entered address. Otherwise they come from the linked SenderReceiver record
            ' and that record's address.
            strSQL = strSQL & " , CASE WHEN TMS_Consignment.ReceiverManAddress = 1 THEN TMS_Consignment.ReceiverName ELSE SenderReceiver.Name END AS ReceiverName " & vbCrLf
            strSQL = strSQL & " , CASE WHEN TMS_Consignment.ReceiverManAddress = 1 THEN ReceiverManualAddress.Suburb ELSE ReceiverAutoAddress.Suburb END AS ReceiverSuburb " & vbCrLf
            strSQL = strSQL & " , pNotDeliveredReason.Description AS NotDeliveredReason "
            strSQL = strSQL & " , TMS_Manifest.FromDepotID " & vbCrLf

            ' Picks one address for the depot from Email rows with reference type 3; ordering by
            ' IsDefault DESC puts a default entry first. The result is NULL when none exist, which
            ' reaches the loop as an empty string.
            strSQL = strSQL & " , (SELECT TOP (1) EmailAddress"
            strSQL = strSQL & "    FROM Email"
            strSQL = strSQL & "    WHERE (ReferenceType = 3) AND (ReferenceID = TMS_Depot.ID)"
            strSQL = strSQL & "    ORDER BY IsDefault DESC) AS EmailAddress"

            ' Counts the lines in each group. For example, three lines of one consignment sharing
            ' one reason give a single row with ItemsNotDelivered = 3, while two different reasons
            ' split them into two rows.
            strSQL = strSQL & " , COUNT(TMS_ManifestLine.ID) AS ItemsNotDelivered"

            strSQL = strSQL & " FROM tms_manifestline" & vbCrLf
            strSQL = strSQL & " LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN TMS_Depot ON TMS_Depot.ID = TMS_Manifest.FromDepotID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN DeliveryRun ON DeliveryRun.ID = TMS_Manifest.DeliveryRunID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN TMS_Driver ON TMS_Driver.ID = TMS_Manifest.DriverID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN TMS_VehicleType ON TMS_VehicleType.ID = TMS_Manifest.VehicleTypeID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN TMS_SubContractor ON TMS_SubContractor.ID = TMS_Manifest.SubContractorID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN Creditor ON Creditor.ID = TMS_SubContractor.CreditorID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN Debtor ON Debtor.ID = TMS_Consignment.DebtorID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN Address AS ReceiverManualAddress ON ReceiverManualAddress.ID = ReceiverAddressID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN SenderReceiver ON SenderReceiver.ID = TMS_Consignment.ReceiverID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN Address AS ReceiverAutoAddress ON ReceiverAutoAddress.ID = SenderReceiver.AddressID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN TMS_ManifestLineNotDeliveredReason on TMS_ManifestLineNotDeliveredReason.manifestlineid = tms_manifestline.id " & vbCrLf
            ' This inner join drops lines that have no not-delivered reason row, even though the
            ' reason table itself is left-joined above.
            strSQL = strSQL & " INNER JOIN Param AS pNotDeliveredReason on pNotDeliveredReason.id = TMS_ManifestLineNotDeliveredReason.reasonid " & vbCrLf
            strSQL = strSQL & " INNER JOIN [param] pLineStatus on TMS_ManifestLine.LineStatusID = pLineStatus.ID " & vbCrLf
            ' Keeps only lines whose status matches one of three TRACKING_STATUS parameters,
            ' looked up by codes 12, 13 and 10.
            strSQL = strSQL & " WHERE (tms_manifestline.LineStatusID = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 12, ReturnTypes.Code, False) & vbCrLf
            strSQL = strSQL & " OR tms_manifestline.LineStatusID = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 13, ReturnTypes.Code, False) & vbCrLf
            strSQL = strSQL & " OR tms_manifestline.LineStatusID = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", 10, ReturnTypes.Code, False) & ") " & vbCrLf
            strSQL = strSQL & " AND tms_manifestline.id In (" & String.Join(",", _lManifestLineIDsNotDelivered) & ")" & vbCrLf
            ' Every non-aggregated expression in the SELECT must appear here. Both receiver name
            ' sources and both suburb sources are listed because the CASE expressions choose
            ' between them per row.
            strSQL = strSQL & "    GROUP BY dbo.TMS_Manifest.ID" & vbCrLf
            strSQL = strSQL & "    , TMS_Manifest.ManifestNumber" & vbCrLf
            strSQL = strSQL & "    , TMS_Depot.ID" & vbCrLf
            strSQL = strSQL & "    , TMS_Depot.Code" & vbCrLf
            strSQL = strSQL & "    , ISNULL(DeliveryRun.Code, '')" & vbCrLf
            strSQL = strSQL & "    , TMS_Driver.Name" & vbCrLf
            strSQL = strSQL & "    , TMS_VehicleType.Code" & vbCrLf
            strSQL = strSQL & "    , ISNULL(Creditor.Code, '')" & vbCrLf
            strSQL = strSQL & "    , TMS_Consignment.Consignment_Number" & vbCrLf
            strSQL = strSQL & "    , TMS_Consignment.Consignment_Reference" & vbCrLf
            strSQL = strSQL & "    , Debtor.DebtorNo" & vbCrLf
            strSQL = strSQL & "    , SenderReceiver.Name" & vbCrLf
            strSQL = strSQL & "    , pNotDeliveredReason.Description" & vbCrLf
            strSQL = strSQL & "    , TMS_Manifest.FromDepotID" & vbCrLf
            strSQL = strSQL & "    , TMS_Consignment.ReceiverName" & vbCrLf
            strSQL = strSQL & "    , TMS_Consignment.ReceiverManAddress" & vbCrLf
            strSQL = strSQL & "    , ReceiverManualAddress.Suburb" & vbCrLf
            strSQL = strSQL & "    , ReceiverAutoAddress.Suburb" & vbCrLf
            ' The loop below depends on this order. It finds depot and manifest boundaries only by
            ' comparing each row with the previous one, so unsorted rows would split a depot
            ' across several emails.
            strSQL = strSQL & " order by tms_manifest.fromdepotid, tms_manifest.id"

            dsData = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty reports Error for a failed query, True for no rows and False when
            ' rows exist.
            enmIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dsData)

            Select Case enmIsEmpty
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' A single mail object is shared by every depot send and is disposed in the
                    ' Finally even if building or sending throws.
                    Dim objEmail As New clsMail(strDefaultEmailAddress, typConnection)
                    Try
                        For Each dr As DataRow In dsData.Tables(0).Rows
                            ' Detects a new depot by its Code. For rows (A,5), (A,5), (A,7), (B,9)
                            ' as depot and manifest, A's body gets headers for 5 and 7 and three
                            ' rows, and is closed and sent when the B row arrives.
                            If strDepotName <> dr("DepotName").ToString Then
                                If strMailBody <> "" Then
                                    strMailBody += "</table></body></html>"
                                    ' Skips the send and reports instead when either the sender or
                                    ' the depot address is blank; that depot's body is still
                                    ' discarded below.
                                    If strFromEmailAddress = "" Or strDefaultDepotEmailAddress = "" Then
                                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Could not find a valid default email address for Depot {strDepotName}.", MsgBoxStyle.Critical)
                                    Else
                                        ' In testing mode the report goes to the configured test
                                        ' receiver rather than the depot, with the same subject
                                        ' and body.
                                        If clsTestingMode.TestingMode Then
                                            If Not objEmail.SendMail($"Non-Deliveries for {strDepotName} Depot", strMailBody, strFromEmailAddress, clsTestingMode.Email.Receiver, "", "", True, Nothing) Then
                                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objEmail.ErrorException, MsgBoxStyle.Critical)
                                            End If
                                        Else
                                            If Not objEmail.SendMail($"Non-Deliveries for {strDepotName} Depot", strMailBody, strFromEmailAddress, strDefaultDepotEmailAddress, "", "", True, Nothing) Then
                                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objEmail.ErrorException, MsgBoxStyle.Critical)
                                            End If
                                        End If
                                    End If
                                End If
                                ' Resets the body and records the new depot so its rows accumulate
                                ' into a fresh email.
                                strMailBody = ""
                                strDepotName = dr("DepotName").ToString
                            End If
                            ' Compares the stored Long with the row value, so a manifest change
                            ' within a depot, as well as the first row, starts a new header block.
                            If lManifestID <> dr("ManifestID") Then
                                ' The address comes from the depot subquery, so every manifest of
                                ' one depot carries the same value. The value held when the depot
                                ' changes is that depot's last row, which is the one used for its
                                ' send.
                                strDefaultDepotEmailAddress = dr("EmailAddress").ToString
                                strMailBody += "<html><head></head><body><br><br>"
                                strMailBody += "<table style='min-width:400px'>"
                                strMailBody += "<tr><td style='font-weight:bold' colspan='2'>Manifest Details</td></tr>"
                                strMailBody &= "<tr><td style='padding: 0px 10px'>Manifest No: </td><td style='padding: 0px 10px'>" & dr("ManifestNumber") & "</td></tr>"
                                strMailBody &= "<tr><td style='padding: 0px 10px'>Delivery Run: </td><td style='padding: 0px 10px'>" & dr("DeliveryRun") & "</td></tr>"
                                strMailBody &= "<tr><td style='padding: 0px 10px'>Driver: </td><td style='padding: 0px 10px'>" & dr("DriverName") & "</td></tr>"
                                strMailBody &= "<tr><td style='padding: 0px 10px'>Vehicle: </td><td style='padding: 0px 10px'>" & dr("VehicleType") & "</td></tr>"
                                strMailBody &= "<tr><td style='padding: 0px 10px'>Subcontractor: </td><td style='padding: 0px 10px'>" & dr("SubContractor") & "</td></tr>"
                                strMailBody += "</table><br>"
                                strMailBody += "<table style='min-width:400px'>"
                                strMailBody += "<tr><td style='font-weight:bold' colspan='6'>Consignments Not Delivered</td></tr>"
                                strMailBody += "<tr><td style='padding: 0px 10px'>Consignment</td>"
                                strMailBody += "<td style='padding: 0px 10px'>Principal</td>"
                                strMailBody += "<td style='padding: 0px 10px'>Receiver Name</td>"
                                strMailBody += "<td style='padding: 0px 10px'>Receiver Suburb</td>"
                                strMailBody += "<td style='padding: 0px 10px'>Reason</td>"
                                strMailBody += "<td style='padding: 0px 10px'>Items Not Delivered</td></tr>"
                                lManifestID = dr("ManifestID")
                            End If
                            ' Adds one consignment row per data row under the current manifest's
                            ' table.
                            strMailBody += "<tr>"
                            strMailBody &= "<td style='padding: 0px 10px'>" & dr("ConsignmentNumber") & "</td>"
                            strMailBody &= "<td style='padding: 0px 10px'>" & dr("DebtorNo") & "</td>"
                            strMailBody &= "<td style='padding: 0px 10px'>" & dr("ReceiverName") & "</td>"
                            strMailBody &= "<td style='padding: 0px 10px'>" & dr("ReceiverSuburb") & "</td>"
                            strMailBody &= "<td style='padding: 0px 10px'>" & dr("NotDeliveredReason") & "</td>"
                            strMailBody &= "<td style='padding: 0px 10px'>" & dr("ItemsNotDelivered") & "</td>"
                            strMailBody += "</tr>"
                        Next
                        ' Sends the final depot's body, which the loop never flushes because no
                        ' later depot change occurs.
                        If strMailBody <> "" Then
                            strMailBody += "</table></body></html>"
                            ' Unlike the in-loop check, reports a missing sender and a missing
                            ' depot address with separate messages.
                            If strFromEmailAddress = "" Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Could not find a valid from email address on param EMAIL_SETUP for EMAILING_TYPE of Depot_Non_Delivery_Alert ", MsgBoxStyle.Critical)
                            ElseIf strDefaultDepotEmailAddress = "" Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Could not find a valid default to email address for depot {strDepotName}", MsgBoxStyle.Critical)
                            Else
                                If clsTestingMode.TestingMode Then
                                    If Not objEmail.SendMail($"Non-Deliveries for {strDepotName} Depot", strMailBody, strFromEmailAddress, clsTestingMode.Email.Receiver, "", "", True, Nothing) Then
                                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objEmail.ErrorException, MsgBoxStyle.Critical)
                                    End If
                                Else
                                    If Not objEmail.SendMail($"Non-Deliveries for {strDepotName} Depot", strMailBody, strFromEmailAddress, strDefaultDepotEmailAddress, "", "", True, Nothing) Then
                                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objEmail.ErrorException, MsgBoxStyle.Critical)
                                    End If
                                End If
                            End If
                        End If
                    Finally
                        objEmail.Dispose()
                    End Try
                ' With no matching rows, no email is sent and nothing is reported.
                Case TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            ' Any exception, including one from SendMail or from reading a row column, is reported
            ' here and ends the method without a rethrow.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
