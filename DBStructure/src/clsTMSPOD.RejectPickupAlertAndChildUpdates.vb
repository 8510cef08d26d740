' Turns rejected pickup (POP) records into per-depot HTML alert emails, and builds SQL that stamps
' a proof-of-delivery ID onto consignments, item lines, pallets and their consolidated or child
' records while logging a barcode scan. SendDepotRejectPickupAlert reads the sender and alert type
' from parameters and runs one grouped query over the given POP IDs, sorted by depot then
' manifest. It walks the rows, sending the finished message whenever the depot code changes and
' once more after the last row. InsertBarcodeScanLogAndUpdateCNItemLine joins the SQL text
' returned by the two GetSQLUpdateChild helpers with its own updates and an insert, and runs the
' whole batch in one ExecTransaction call. GetManifestLineIDsForAWholeConsignment creates the
' shared consignment defaults on first use and returns matching manifest line IDs, or an empty
' list when there are no rows or an error occurs.
Imports System.Text
Imports CentralHandlerLibrary.IHandler
Imports CentralHandlerLibrary.IErrorHandler
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces.Basic
Imports DBConnector

Partial Public Class clsTMSPOD

    ''' <summary>
    ''' Sends at most one email per block of consecutive depot rows, listing each manifest's details
    ''' followed by its rejected consignments. Errors are reported through chlHandler rather than
    ''' thrown, so callers get no result to check. The POP IDs are joined into the IN clause exactly
    ''' as given.
    ''' </summary>
    Public Shared Sub SendDepotRejectPickupAlert(lstPOPIDs As List(Of Long), typConnection As IConnectionVars)
        Dim sbSQL As StringBuilder
        Dim strMessage As String
        Dim dstDataSet As DataSet
        Dim strTypeofAlerts As String
        Dim typEmailSetup As cls_Param
        Dim lngManifestID As Long
        Dim lngEmailType As Long
        Dim strSenderFromEmailAddress As String
        Dim strReceiverToEmailAddress As String
        Dim strDepotName As String
        Dim strCurrentDepot As String
        Dim enumTrueFalseError As TrueFalseErrorType
        Dim strConsigmentList As String

        Try
            strConsigmentList = ""

            sbSQL = New StringBuilder
            strMessage = ""
            strSenderFromEmailAddress = ""
            strReceiverToEmailAddress = ""
            strTypeofAlerts = ""
            strDepotName = ""
            strCurrentDepot = ""
            ' The EMAILING_TYPE parameter ID is converted with Val and then used as the key for
            ' the EMAIL_SETUP lookup below.
            lngEmailType = Val(typConnection.prmParameters.GetParamID("EMAILING_TYPE", SearchParam_Types.Exclusively, SearchParam_SortByTypes.Sort_ByID))

            ' The EMAIL_SETUP entry for that type supplies the sender address in Description and
            ' the alert type in TextField1, which is handed to clsMail.
            typEmailSetup = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.Sort_ByTextField1, lngEmailType)
            strSenderFromEmailAddress = typEmailSetup.Description
            strTypeofAlerts = typEmailSetup.TextField1

            ' Builds a comma list for the IN clause. For example, IDs 12, 15 and 20 become
            ' "12,15,20"; the IIf leaves out the comma before the first ID.
            For Each lng As Long In lstPOPIDs
                strConsigmentList &= IIf(strConsigmentList = "", "", ",") & lng
            Next

            ' Returns one row per manifest, consignment and reason combination. Depot and manifest
            ' columns drive the message grouping, and the consignment columns fill the table rows.
            sbSQL.AppendLine("   Select DISTINCT                                                                                                                        ")
            sbSQL.AppendLine("    TMS_Manifest.ID AS ManifestID                                                                                                                 ")
            sbSQL.AppendLine("    , TMS_Manifest.ManifestNumber                                                                                                                 ")
            sbSQL.AppendLine("    , TMS_Depot.ID AS DepotID                                                                                                                     ")
            sbSQL.AppendLine("    , TMS_Depot.Code AS DepotName                                                                                                                 ")
            sbSQL.AppendLine(", ISNULL(DeliveryRun.Code,'') AS DeliveryRun                                                                                                      ")
            sbSQL.AppendLine("    , TMS_Driver.Name AS DriverName                                                                                                               ")
            sbSQL.AppendLine("    , TMS_VehicleType.Code AS VehicleType                                                                                                         ")
            sbSQL.AppendLine("    , ISNULL(Creditor.Code,'') as SubContractor                                                                                                   ")
            sbSQL.AppendLine("    , TMS_Consignment.Consignment_Number AS ConsignmentNumber                                                                                     ")
            sbSQL.AppendLine("    , TMS_Consignment.Consignment_Reference AS ConsignmentReference                                                                               ")
            sbSQL.AppendLine("    , Debtor.DebtorNo                                                                                                                             ")
            sbSQL.AppendLine("    , SenderReceiver.Name AS ReceiverName                                                                                                         ")
            ' The receiver suburb comes from the manually entered address when ReceiverManAddress
            ' = 1, otherwise from the receiver's own stored address.
            sbSQL.AppendLine("    , CASE WHEN TMS_Consignment.ReceiverManAddress = 1 THEN ReceiverManualAddress.Suburb ELSE ReceiverAutoAddress.Suburb END AS ReceiverSuburb    ")
            sbSQL.AppendLine("    , pRejectReason.Description AS RejectReason    ")
            sbSQL.AppendLine("    , TMS_POP.ReasonNote AS ReasonNote      ")
            sbSQL.AppendLine("    , TMS_Manifest.FromDepotID                                                                                                                    ")
            ' DISTINCT stops the joins from counting an item line twice. A POP with three rejected
            ' item lines shows Lines = 3, and a POP with no item lines shows 0 through the left
            ' join.
            sbSQL.AppendLine("    , Count(DISTINCT TMS_POP_CNItemLine.CNItemLineID) AS Lines        ")
            ' Takes one warehouse email for the depot, preferring the default address because of
            ' the ordering on IsDefault DESC. It yields NULL when the depot has none, and ToString
            ' turns that into "" in the loop.
            sbSQL.AppendLine("    , (SELECT TOP (1) EmailAddress                                                                                                                ")
            sbSQL.AppendLine("       From Email                                                                                                                                 ")
            sbSQL.AppendLine("       Where (ReferenceType = " & ReferenceType.WAREHOUSE & ") And (ReferenceID = TMS_Depot.ID)                                                                                 ")
            sbSQL.AppendLine("       Order By IsDefault DESC) As EmailAddress                                                                                                   ")
            sbSQL.AppendLine("    From tms_pop                                                                                                                                  ")
            sbSQL.AppendLine("    Left Join TMS_POP_CNItemLine On TMS_POP.ID = TMS_POP_CNItemLine.POPID          ")
            sbSQL.AppendLine("    Left Join TMS_Manifest On TMS_Manifest.ID = tms_pop.ManifestID                                                                                ")
            sbSQL.AppendLine("    Left Join TMS_Depot On TMS_Depot.ID = TMS_Manifest.FromDepotID                                                                                ")
            sbSQL.AppendLine("    Left Join TMS_Consignment On TMS_Consignment.ID = tms_pop.ConsignmentID                                                                       ")
            sbSQL.AppendLine("    Left Join DeliveryRun On DeliveryRun.ID = TMS_Manifest.DeliveryRunID                                                                          ")
            sbSQL.AppendLine("    Left Join TMS_Driver On TMS_Driver.ID = TMS_Manifest.DriverID                                                                                 ")
            sbSQL.AppendLine("    Left Join TMS_VehicleType On TMS_VehicleType.ID = TMS_Manifest.VehicleTypeID                                                                  ")
            sbSQL.AppendLine("    Left Join TMS_SubContractor On TMS_SubContractor.ID = TMS_Manifest.SubContractorID                                                            ")
            sbSQL.AppendLine("    Left Join Creditor On Creditor.ID = TMS_SubContractor.CreditorID                                                                              ")
            sbSQL.AppendLine("    Left Join Debtor On Debtor.ID = TMS_Consignment.DebtorID                                                                                      ")
            sbSQL.AppendLine("    Left Join Address As ReceiverManualAddress On ReceiverManualAddress.ID = ReceiverAddressID                                                    ")
            sbSQL.AppendLine("    Left Join SenderReceiver On SenderReceiver.ID = TMS_Consignment.ReceiverID                                                                    ")
            sbSQL.AppendLine("    Left Join Address As ReceiverAutoAddress On ReceiverAutoAddress.ID = SenderReceiver.AddressID                                                 ")
            sbSQL.AppendLine("                                                                                                                                                  ")
            ' The inner join keeps only POPs whose ReasonID is a PDA_REJECT_PICKUP_REASON
            ' parameter, so POP IDs with other reasons produce no rows.
            sbSQL.AppendLine("    INNER Join param pRejectReason On pRejectReason.ID = TMS_POP.ReasonID And pRejectReason.Param = 'PDA_REJECT_PICKUP_REASON'                    ")
            sbSQL.AppendLine("       WHERE TMS_POP.id In ( " & strConsigmentList & " )                                                                                          ")
            ' Every non-aggregated select expression must appear here. That includes
            ' ReceiverManAddress and both suburb columns, because the CASE uses them.
            sbSQL.AppendLine("       GROUP BY dbo.TMS_Manifest.ID                                                                                                               ")
            sbSQL.AppendLine("       , TMS_Manifest.ManifestNumber                                                                                                              ")
            sbSQL.AppendLine("       , TMS_Depot.ID                                                                                                                             ")
            sbSQL.AppendLine("       , TMS_Depot.Code                                                                                                                           ")
            sbSQL.AppendLine("       , ISNULL(DeliveryRun.Code, '')                                                                                                                    ")
            sbSQL.AppendLine("       , TMS_Driver.Name                                                                                                                          ")
            sbSQL.AppendLine("       , TMS_VehicleType.Code                                                                                                                     ")
            sbSQL.AppendLine("       , ISNULL(Creditor.Code, '')                                                                                                                ")
            sbSQL.AppendLine("       , TMS_Consignment.Consignment_Number                                                                                                       ")
            sbSQL.AppendLine("       , TMS_Consignment.Consignment_Reference                                                                                                    ")
            sbSQL.AppendLine("       , Debtor.DebtorNo                                                                                                                          ")
            sbSQL.AppendLine("       , SenderReceiver.Name                                                                                                                      ")
            sbSQL.AppendLine("       , pRejectReason.Description ")
            sbSQL.AppendLine("       , TMS_POP.ReasonNote ")
            sbSQL.AppendLine("       , TMS_Manifest.FromDepotID                                                                                                                 ")
            sbSQL.AppendLine("       , TMS_Consignment.ReceiverManAddress                                                                                                       ")
            sbSQL.AppendLine("       , ReceiverManualAddress.Suburb                                                                                                             ")
            sbSQL.AppendLine("       , ReceiverAutoAddress.Suburb                                                                                                               ")
            ' The loop below depends on this ordering: rows for one depot and one manifest must be
            ' consecutive, or a depot or manifest would be split into several emails or headers.
            sbSQL.AppendLine("    order by tms_manifest.fromdepotid, tms_manifest.id                                                                                            ")

            dstDataSet = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)
            ' DatasetIsEmpty gives three outcomes: Error_ is reported, False_ means rows exist and
            ' mail is built, and Empty does nothing.
            enumTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)

            Select Case enumTrueFalseError
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False_
                    Dim clsMailObject As clsMail
                    ' One mail object is reused for every depot message in this call, and the
                    ' Finally block disposes it even if a send throws.
                    clsMailObject = New clsMail(strTypeofAlerts, typConnection)
                    Try

                        For Each row As DataRow In dstDataSet.Tables(0).Rows
                            ' A depot break. When the depot code differs from the previous row,
                            ' the message built for the previous depot is closed and sent, then
                            ' cleared. On the first row strMessage is still "", so nothing is
                            ' sent.
                            If strCurrentDepot <> row.Item("DepotName").ToString Then
                                If strMessage <> "" Then
                                    strMessage += "</table></body></html>"
                                    ' If the sender or the depot address is empty, the problem is
                                    ' reported and that depot's message is not sent. It is still
                                    ' cleared at the reset below.
                                    If strSenderFromEmailAddress = "" Or strReceiverToEmailAddress = "" Then
                                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "Could not find a valid email address", MsgBoxStyle.Critical)
                                    Else
                                        ' In testing mode the same subject and body go to
                                        ' clsTestingMode.Email.Receiver instead of the depot
                                        ' address.
                                        If clsTestingMode.TestingMode Then
                                            clsMailObject.SendMail("Reject pickups for " & strCurrentDepot & " Depot", strMessage, strSenderFromEmailAddress, clsTestingMode.Email.Receiver, "", "", True)
                                        Else
                                            clsMailObject.SendMail("Reject pickups for " & strCurrentDepot & " Depot", strMessage, strSenderFromEmailAddress, strReceiverToEmailAddress, "", "", True)
                                        End If
                                    End If
                                End If

                                strMessage = ""
                                strCurrentDepot = row.Item("DepotName").ToString
                            End If

                            ' A manifest break. lngManifestID starts at the Long default of 0, so
                            ' the first row always opens a header. The receiver address is
                            ' refreshed from each new manifest's row, and the last one read is
                            ' used when the depot block is sent.
                            If lngManifestID <> row.Item("ManifestID") Then
                                strReceiverToEmailAddress = row.Item("EmailAddress").ToString

                                ' Each manifest adds its own header table and its own column
                                ' header row for the consignment table to the current depot
                                ' message.
                                strMessage += "<html><head></head><body><br><br>"

                                strMessage += "<table style='min-width:500px'>"
                                strMessage += "<tr><td style='font-weight:bold' colspan='2'>Manifest Details</td></tr>"
                                strMessage += "<tr><td style='padding: 0px 10px'>Manifest No: </td><td style='padding: 0px 10px'>" & row.Item("ManifestNumber") & "</td></tr>"
                                strMessage += "<tr><td style='padding: 0px 10px'>Delivery Run: </td><td style='padding: 0px 10px'>" & row.Item("DeliveryRun") & "</td></tr>"
                                strMessage += "<tr><td style='padding: 0px 10px'>Driver: </td><td style='padding: 0px 10px'>" & row.Item("DriverName") & "</td></tr>"
                                strMessage += "<tr><td style='padding: 0px 10px'>Vehicle: </td><td style='padding: 0px 10px'>" & row.Item("VehicleType") & "</td></tr>"
                                strMessage += "<tr><td style='padding: 0px 10px'>Subcontractor: </td><td style='padding: 0px 10px'>" & row.Item("SubContractor") & "</td></tr>"
                                strMessage += "</table><br>"

                                strMessage += "<table style='min-width:500px'>"
                                strMessage += "<tr><td style='font-weight:bold' colspan='7'>Consignment Pickups Rejected</td></tr>"
                                strMessage += "<tr><td style='padding: 0px 10px'>Consignment</td>"
                                strMessage += "<td style='padding: 0px 10px'>Principal</td>"
                                strMessage += "<td style='padding: 0px 10px'>Receiver Name</td>"
                                strMessage += "<td style='padding: 0px 10px'>Receiver Suburb</td>"
                                strMessage += "<td style='padding: 0px 10px'>Reason</td>"
                                strMessage += "<td style='padding: 0px 10px'>Notes</td>"
                                strMessage += "<td style='padding: 0px 10px'>Lines Rejected</td></tr>"

                                ' Storing the ID makes later rows of the same manifest add only
                                ' consignment rows.
                                lngManifestID = CLng(row.Item("ManifestID"))
                            End If

                            ' One table row per query row; the column values are inserted into the
                            ' HTML as they are.
                            strMessage += "<tr>"
                            strMessage += "<td style='padding: 0px 10px'>" & row.Item("ConsignmentNumber") & "</td>"
                            strMessage += "<td style='padding: 0px 10px'>" & row.Item("DebtorNo") & "</td>"
                            strMessage += "<td style='padding: 0px 10px'>" & row.Item("ReceiverName") & "</td>"
                            strMessage += "<td style='padding: 0px 10px'>" & row.Item("ReceiverSuburb") & "</td>"
                            strMessage += "<td style='padding: 0px 10px'>" & row.Item("RejectReason") & "</td>"
                            strMessage += "<td style='padding: 0px 10px'>" & row.Item("ReasonNote") & "</td>"
                            strMessage += "<td style='padding: 0px 10px'>" & row.Item("Lines") & "</td>"
                            strMessage += "</tr>"

                        Next

                        ' The depot-break logic only sends a message when a new depot starts, so
                        ' the last depot is sent here. For depots A, A, B, the A message goes out
                        ' when B's first row arrives, and the B message goes out here.
                        If strMessage <> "" Then
                            strMessage += "</table></body></html>"
                            If strSenderFromEmailAddress = "" Or strReceiverToEmailAddress = "" Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "Could not find a valid email address", MsgBoxStyle.Critical)
                            Else
                                If clsTestingMode.TestingMode Then
                                    clsMailObject.SendMail("Reject pickup for " & strCurrentDepot & " Depot", strMessage, strSenderFromEmailAddress, clsTestingMode.Email.Receiver, "", "", True)
                                Else
                                    clsMailObject.SendMail("Reject picked for " & strCurrentDepot & " Depot", strMessage, strSenderFromEmailAddress, strReceiverToEmailAddress, "", "", True)
                                End If
                            End If

                        End If

                    Finally
                        ' Disposed in Finally so the mail object is released even when building or
                        ' sending a message fails.
                        clsMailObject.Dispose()
                    End Try

                ' No matching rows means no email and no error report.
                Case TrueFalseErrorType.Empty
            End Select

        Catch ex As Exception
            ' Any exception is reported and the method returns normally, so a failure part-way may
            ' leave some depot emails already sent.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one SQL batch that stamps lPODID onto the scanned item or consignment, its child
    ''' records and eligible pallets, and adds a BarcodeScanlog row. The batch runs in a single
    ''' ExecTransaction call. Returns that call's result, or False on an exception.
    ''' </summary>
    Private Shared Function InsertBarcodeScanLogAndUpdateCNItemLine(lPODID As Long, rowCNItem As DataRow, typConnection As IConnectionVars) As Boolean
        Dim bRetVal As Boolean
        Try
            Dim SBSql As String = ""

            ' Finds the POD header row in Tables(0) of the same DataSet by matching PDAUID. If no
            ' row matches, Select returns an empty array, indexing it throws, and the Catch
            ' returns False.
            Dim rowTMSPOD As DataRow = rowCNItem.Table.DataSet.Tables(0).Select("PDAUID='" & rowCNItem("PDAUID") & "'")(0)

            'start by updating CNItemLine
            If CBool(rowCNItem("CNItemLineID") = 0 _
                     And rowCNItem("ConsignmentID") > 0) Then
                'User has scanned a consignment not assigned to a manifest
                'update Consignment
                SBSql = "UPDATE TMS_Consignment SET PODID=" & CStr(lPODID) & " WHERE ID=" & rowCNItem("ConsignmentID") & vbNewLine
                ' This branch covers a consignment scanned without an item line (item line ID 0,
                ' consignment ID positive). The consignment and its consolidated children are
                ' stamped with the POD.
                SBSql &= GetSQLUpdateChildConsignmentPOD(lPODID, CLng(rowCNItem("ConsignmentID")), typConnection)
            Else
                ' The else branch runs whenever the item line ID is non-zero or the consignment ID
                ' is not positive. It stamps the item line and its matching child-consignment item
                ' lines.
                SBSql = "UPDATE TMS_CNItemLine SET PODID=" & CStr(lPODID) & " WHERE ID=" & rowCNItem("CNItemLineID") & vbNewLine
                ' The helper returns SQL text only, so the child update runs as part of this same
                ' batch.
                SBSql &= GetSQLUpdateChildCNItemLine(lPODID, CLng(rowCNItem("CNItemLineID")), typConnection)
            End If

            If rowCNItem("ConsignmentID") > 0 Then
                ' Runs after either branch when a consignment ID is present. It stamps only
                ' pallets marked IsOnPOD that have no POD yet (PODID = 0), so pallets already on
                ' another POD keep it.
                SBSql += "UPDATE TMS_ConsignmentPallet SET PODID =" & CStr(lPODID) & " WHERE ConsignmentID=" & rowCNItem("ConsignmentID") & vbNewLine
                SBSql += " AND PODID = 0 " & " AND IsOnPOD = 1 " & vbNewLine
            End If

            'now insert into BarcodeScanLog
            SBSql &= "INSERT INTO BarcodeScanlog (" & vbNewLine
            ' Logs one scan. The barcode and manifest come from the item row; the scan date,
            ' warehouse, user and depot come from the POD header row.
            SBSql &= " Barcode, " & vbNewLine
            SBSql &= " ScanDate, " & vbNewLine
            SBSql &= " WarehouseID, " & vbNewLine
            SBSql &= " UserID, " & vbNewLine
            SBSql &= " DepotID, " & vbNewLine
            SBSql &= " ManifestID, " & vbNewLine
            SBSql &= " ScanActionID, " & vbNewLine
            SBSql &= " DateCreated " & vbNewLine
            SBSql &= " ) VALUES ( "
            ' Text and dates are formatted through Str2SQL and Date2SQL, while the numeric IDs are
            ' concatenated directly.
            SBSql &= typConnection.dbcConnector.Str2SQL(rowCNItem("Barcode")) & ", " & vbNewLine
            SBSql &= typConnection.dbcConnector.Date2SQL(rowTMSPOD("DateSigned")) & ", " & vbNewLine
            SBSql &= rowTMSPOD("WarehouseID") & " , " & vbNewLine
            SBSql &= rowTMSPOD("UserID") & " , " & vbNewLine
            SBSql &= rowTMSPOD("DepotID") & " , " & vbNewLine
            SBSql &= rowCNItem("ManifestID") & " , " & vbNewLine
            ' The scan action is the parameter ID of DELIVERED under BARCODE_SCAN_ACTION.
            SBSql &= typConnection.prmParameters.GetParamID("BARCODE_SCAN_ACTION", SearchParam_Types.Exclusively, "DELIVERED", SearchParam_SortByTypes.Sort_ByID) & ", " & vbNewLine
            ' DateCreated uses the database server clock, while ScanDate keeps the signing time
            ' recorded on the POD.
            SBSql &= " GETDATE() "
            SBSql &= " ) "

            ' All the updates and the insert are submitted together here, and the return value is
            ' passed back to the caller.
            bRetVal = typConnection.dbcConnector.ExecTransaction(SBSql)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception while building or running the batch gives False after it is reported.
            bRetVal = False
        End Try

        Return bRetVal
    End Function

    Private Shared Function GetSQLUpdateChildCNItemLine(lPODID As Long, lCNItemLineID As Long, typConnection As IConnectionVars) As String
        Dim SBSql As String = ""

        Try

            SBSql &= " UPDATE TMS_CNItemLine " & vbNewLine
            SBSql &= "      SET PODID = " & CStr(lPODID) & vbNewLine
            SBSql &= " WHERE ID IN ( " & vbNewLine
            SBSql &= "   SELECT C_CNIL.ID " & vbNewLine
            SBSql &= " 	FROM TMS_CNItemLine P_CNIL " & vbNewLine
            SBSql &= " 	INNER JOIN TMS_ConsignmentLine P_CNL ON P_CNL.ID = P_CNIL.ConsignmentLineID " & vbNewLine
            SBSql &= " 	INNER JOIN TMS_ConsignmentLine C_CNL ON C_CNL.ConsignmentID = P_CNL.ConsignmentChildID " & vbNewLine
            ' Matching on barcode limits the update to the same physical item inside the child
            ' consignment, not every line of the child.
            SBSql &= " 	INNER JOIN TMS_CNItemLine C_CNIL ON C_CNIL.ConsignmentLineID = C_CNL.ID AND P_CNIL.Barcode = C_CNIL.Barcode " & vbNewLine
            SBSql &= "   WHERE P_CNIL.ID = " & CStr(lCNItemLineID) & vbNewLine
            SBSql &= " )  "
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SBSql
    End Function

    ''' <summary>
    ''' Returns UPDATE text that stamps the POD on consignments whose ConsolidatedParentID is the
    ''' given consignment. It covers direct children only; a child's own consolidated children are
    ''' not reached. On an exception it returns the text built so far.
    ''' </summary>
    Private Shared Function GetSQLUpdateChildConsignmentPOD(lPODID As Long, lConsignmentID As Long, typConnection As IConnectionVars) As String
        Dim SBSql As String = ""

        Try
            SBSql &= " UPDATE TMS_Consignment " & vbNewLine
            SBSql &= "      SET PODID = " & CStr(lPODID) & vbNewLine
            SBSql &= " WHERE ID IN ( " & vbNewLine
            SBSql &= "   SELECT ChildConsignment.ID " & vbNewLine
            SBSql &= " 	FROM TMS_Consignment AS ParentConsignment " & vbNewLine
            SBSql &= " 	INNER JOIN TMS_Consignment AS ChildConsignment ON ChildConsignment.ConsolidatedParentID = ParentConsignment.ID " & vbNewLine
            SBSql &= "   WHERE ParentConsignment.ID = " & CStr(lConsignmentID) & vbNewLine
            SBSql &= " )  "
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return SBSql
    End Function

    ''' <summary>
    ''' Get all manifest lines for a consignment in this manifest.
    ''' </summary>
    ''' <param name="lManifestID">Manifest ID</param>
    ''' <param name="lConsignmentID">Consignment ID</param>
    ''' <param name="typConnection">Connection variables.</param>
    ''' <returns>List of manifest lines</returns>
    ''' <remarks>
    ''' This function is assuming that there are no nested consignments in a manifest. 
    ''' So the Consignment ID of the manifest line doesn't need to be converted to the Ultimate Parent Consignment.
    ''' </remarks>
    Private Shared Function GetManifestLineIDsForAWholeConsignment(lManifestID As Long, lConsignmentID As Long, typConnection As IConnectionVars) As List(Of Long)
        Try
            Dim sbSql As String = ""
            Dim dst As DataSet
            Dim lstManifestLineIDs As List(Of Long) = New List(Of Long)
            ' The consignment defaults object is shared and created on the first call only; later
            ' calls reuse it with whatever connection created it.
            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If

            sbSql = "SELECT ID FROM TMS_ManifestLine " &
                "WHERE ConsignmentID = " & lConsignmentID & " " &
                "AND ManifestID = " & lManifestID

            ' When SHOW_DIRECT_AS_TWO_RECORDS is Yes, only DeliveryTail, DeliverDirect and Pickup
            ' lines are returned. Otherwise every manifest type for the consignment is included.
            If _typConsignmentDefaults.GetValue_DefaultValue("SHOW_DIRECT_AS_TWO_RECORDS") = clsYesNoVar.Yes(typConnection) Then
                sbSql &= " AND ManifestType IN (" & e_ManifestType.DeliveryTail & "," & e_ManifestType.DeliverDirect & "," & e_ManifestType.Pickup & ")"
            End If

            dst = typConnection.dbcConnector.GetDataSet(sbSql)
            ' Empty and Error_ both return an empty list. Callers cannot tell them apart, except
            ' that an error has already been reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Empty
                    Return New List(Of Long)
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return New List(Of Long)
                Case Else
                    Dim lngID As Long
                    For Each row As DataRow In dst.Tables(0).Rows
                        ' Each ID is converted with CLng in query order; the query sets no
                        ' ordering.
                        lngID = CLng(row.Item("ID"))
                        lstManifestLineIDs.Add(lngID)
                    Next
            End Select
            Return lstManifestLineIDs

        Catch ex As Exception
            ' Exceptions are reported and turned into an empty list, so callers always receive a
            ' list, never Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New List(Of Long)
        End Try
    End Function


End Class
