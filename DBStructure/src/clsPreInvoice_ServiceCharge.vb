' Builds pre-invoice data for warehouse service charges in two shapes: consolidated, where a whole
' charge becomes one pre-invoice line with one subline per charge line, and detail, where each
' charge line becomes its own pre-invoice line under a header built from that charge.
' AddToConsolidatedPreInvoice writes the consolidated shape straight to the database as one SQL
' batch. The two private builders behind it share the T-SQL variable @PreInvoiceLineID, so the
' line SQL must come before the subline SQL. SetPreInvoice_Consolidated and SetPreInvoice_Detail
' build the same shapes in memory on a header passed by reference.
' UpdateServiceChargeFinancialStatus then changes the status of the charges that header records.
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports DBConnector

Public Class clsPreInvoice_ServiceCharge
    ''' <summary>
    ''' Returns what ExecTransaction returns for the whole batch. It returns False when an exception
    ''' is caught, after the error handler has reported it.
    ''' </summary>
    Public Shared Function AddToConsolidatedPreInvoice(lServiceChargeID As Int64, lPreInvoiceID As Int64, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSql As String = ""
            sSql += " DECLARE @ChargeNo AS NVarchar(200) "
            sSql += " DECLARE @ErrMessage AS NVarchar(200)"
            ' The charge number only feeds the error text below. A missing charge leaves @ChargeNo
            ' null, and the text built from it is then null as well.
            sSql += " SET @ChargeNo = (SELECT ServiceChargeNo FROM WMS_ServiceCharge WHERE ID = " & lServiceChargeID & ")" & vbCrLf

            ' Str2SQL turns the translated message into a SQL literal, and REPLACE puts the charge
            ' number where %V1% appears, so the database raises the same message ValidateTotals
            ' shows in memory.
            sSql += " SET @ErrMessage = (SELECT REPLACE(" & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler.GetMLMessage("clsPreInvoice_ServiceCharge_1")) & ", '%V1%', @ChargeNo)) " & vbCrLf
            ' Sums the line totals per charge and raises if the sum differs from the header
            ' SubTotal. For example, lines of 40 and 60 against a SubTotal of 100 pass, and
            ' against 90 they raise. A charge with no lines gives no grouped row, so it passes
            ' this check.
            sSql += " IF EXISTS(SELECT * FROM (SELECT SUM(LineTotal) AS LinesTotal, WMS_ServiceCharge.SubTotal FROM WMS_ServiceChargeLine " & vbCrLf
            sSql += " INNER JOIN WMS_ServiceCharge ON WMS_ServiceCharge.ID = WMS_ServiceChargeLine.ServiceChargeID " & vbCrLf
            sSql += " WHERE WMS_ServiceCharge.ID = " & lServiceChargeID & vbCrLf
            sSql += " GROUP BY WMS_ServiceCharge.ID, WMS_ServiceCharge.SubTotal " & vbCrLf
            sSql += ") AS Lines WHERE LinesTotal <> SubTotal) " & vbCrLf
            sSql += "    RAISERROR (@ErrMessage, 16, 1, N'')" & vbCrLf

            ' The insert and the status change run only while the charge is ready for invoice.
            ' Because the update below moves it to pre-invoice status, running this method twice
            ' for the same charge adds no second line.
            sSql += "IF EXISTS(SELECT ID FROM WMS_ServiceCharge WHERE ID = " & lServiceChargeID & " AND StatusID = " & clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice & ") " & vbCrLf
            sSql += "BEGIN " & vbCrLf
            ' The inserted text declares and sets @PreInvoiceLineID and then inserts the sublines.
            ' The status update follows it in the same batch.
            sSql += GetSQL_CreateInvoiceLine_Consolidated(lServiceChargeID, lPreInvoiceID, typConnection) & vbCrLf
            sSql += "   UPDATE WMS_ServiceCharge SET StatusID = " & clsWMS_Variables._lServChargeFinStatusID_PreInvoice & " WHERE ID = " & lServiceChargeID & vbCrLf
            sSql += "END" & vbCrLf
            Return typConnection.dbcConnector.ExecTransaction(sSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns an INSERT ... SELECT that copies the charge's header fields into one pre-invoice
    ''' line with Qty 1 and Amount equal to ChargeTotal, followed by the subline SQL. On an
    ''' exception it returns an EXEC LogCriticalError statement instead, so the caller's batch still
    ''' has valid text.
    ''' </summary>
    Private Shared Function GetSQL_CreateInvoiceLine_Consolidated(lServiceChargeID As Int64, lPreInvoiceID As Int64, typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try

            sSql += "DECLARE @PreInvoiceLineID AS Bigint "
            sSql += "INSERT INTO FMS_PreInvoiceLines("
            sSql += "  PreInvoiceHeaderID "
            sSql += ", Qty "
            sSql += ", Amount"
            sSql += ", Notes "
            sSql += ", TextField1 "
            sSql += ", TextField5 "
            sSql += ", NumField1 "
            sSql += ", NumField2 "
            sSql += ", NumField3 "
            sSql += ", NumField4 "
            sSql += ", NumField7 "
            sSql += ", NumField8 "
            sSql += ", NumField9 "
            sSql += ", DateField1 "
            sSql += ", DateField2 "
            sSql += ") " & vbCrLf

            sSql += "SELECT "
            sSql += " " & lPreInvoiceID & " AS PreInvoiceHeaderID "
            sSql += ", 1 AS Qty "
            sSql += ", WMS_ServiceCharge.ChargeTotal AS Amount "
            sSql += ", WMS_ServiceCharge.Notes AS Notes "
            sSql += ", WMS_ServiceCharge.ServiceChargeNo AS TextField1 "
            sSql += ", WMS_ServiceCharge.CustomerReference AS TextField5 "
            ' NumField1 holds the service charge ID. UpdateServiceChargeFinancialStatus reads this
            ' field back to find the charge for a consolidated row.
            sSql += ", WMS_ServiceCharge.ID AS NumField1 "
            sSql += ", 0 AS NumField2 " 'Para nao pre-inv junto com as siteLevel
            sSql += ", WMS_ServiceCharge.Tax AS NumField3 "
            sSql += ", WMS_ServiceCharge.SubTotal AS NumField4 "
            ' Tags the line with the service-charge invoice line type, the same value
            ' GetInvoiceLines_Consolidated puts in NumField7.
            sSql += ", " & clsEnums.enumInvLineTypes.WMS_ServiceChargeInvoice & " AS NumField7 "
            sSql += ", WMS_ServiceCharge.WarehouseID AS NumField8 "
            sSql += ", WMS_ServiceCharge.Generated AS NumField9 "
            sSql += ", WMS_ServiceCharge.ChargeDate AS DateField1 "
            sSql += ", WMS_ServiceCharge.ChargeDate AS DateField2 " & vbCrLf

            sSql += " FROM WMS_ServiceCharge " & vbCrLf
            ' No line break follows the WHERE value. The leading space in the next fragment keeps
            ' the SET statement separate.
            sSql += " WHERE WMS_ServiceCharge.ID = " & lServiceChargeID
            ' Captures the identity produced by the line insert, so every subline inserted next
            ' points to that line.
            sSql += " SET @PreInvoiceLineID = @@IDENTITY" & vbCrLf
            sSql += GetSQL_PreInvoiceSubLines_Consolidated(lServiceChargeID, typConnection)
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    Private Shared Function GetSQL_PreInvoiceSubLines_Consolidated(lServiceChargeID As Int64, typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            Dim sSubLineText As String = ""
            ' A positive preference ID selects a TRANSLATIONS parameter whose Description becomes
            ' the subline label. Otherwise sSubLineText stays empty, and _sExtraCharge is used
            ' below.
            Dim lINV_SUBLINE_ALT_TEXT As Long = clsClientPreferences.GetClientPrefDefaultID("INV_SUBLINE_ALT_TEXT", typConnection)
            If lINV_SUBLINE_ALT_TEXT > 0 Then
                sSubLineText = clsParamVar.GetClass(typConnection, "TRANSLATIONS", lINV_SUBLINE_ALT_TEXT, False).Description
            End If
            sSql = " INSERT INTO FMS_PreInvoiceSublines("
            sSql += "  PreInvoiceLineID "
            sSql += ", TextField1"
            sSql += ", TextField2"
            sSql += ", TextField3"
            sSql += ", TextField4"
            sSql += ", TextField5"
            sSql += ", NumField1 "
            sSql += ", NumField2 "
            sSql += ", NumField4 "
            sSql += ", NumField6 "
            sSql += ", NumField7 "
            sSql += ", DocumentLineID "
            sSql += ", LineID "
            sSql += ", NumField8 "
            sSql += ") " & vbCrLf

            sSql += " SELECT "
            sSql += "  @PreInvoiceLineID as PreInvoiceLineID "

            If sSubLineText = "" Then
                sSql += ", " & typConnection.dbcConnector.Str2SQL(clsWMS_Variables._sExtraCharge) & " AS TextField1 "
            Else
                sSql += ", " & typConnection.dbcConnector.Str2SQL(sSubLineText) & " AS TextField1 "
            End If
            sSql += ", WMS_ServiceChargeLine.Notes AS TextField2 "
            sSql += ", P_UOM.Code AS TextField3 "
            sSql += ", P_ChargeType.Description AS TextField4 "
            sSql += ", WMS_ServiceChargeLine.ProductGroupID AS TextField5 "
            sSql += ", WMS_ServiceChargeLine.LineTotal as NumField1 "
            sSql += ", WMS_ServiceChargeLine.Tax AS NumField2 "
            sSql += ", WMS_ServiceChargeLine.UOMID AS NumField4 "
            sSql += ", WMS_ServiceChargeLine.ChargeQuantity AS NumField6 "
            sSql += ", WMS_ServiceChargeLine.ChargeRate AS NumField7 " & vbCrLf
            sSql += ", WMS_ServiceChargeLine.ID AS DocumentLineID " & vbCrLf
            ' Numbers the sublines from 1 in ascending charge line ID order. For example, line IDs
            ' 17, 22 and 35 get LineID 1, 2 and 3.
            sSql += ", ROW_NUMBER() OVER (ORDER BY WMS_ServiceChargeLine.ID) AS LineID"
            ' The LEFT JOINs keep lines that have no matching UOM or charge type. Such lines get
            ' null text in TextField3 or TextField4, and 0 here.
            sSql += ", ISNULL(P_ChargeType.ID, 0) AS NumField8 "
            sSql += " FROM WMS_ServiceChargeLine " & vbCrLf
            sSql += " LEFT JOIN Param AS P_UOM ON P_UOM.ID = WMS_ServiceChargeLine.UOMID " & vbCrLf
            sSql += " LEFT JOIN Param AS P_ChargeType ON P_ChargeType.ID = WMS_ServiceChargeLine.ChargeTypeID " & vbCrLf
            sSql += " WHERE WMS_ServiceChargeLine.ServiceChargeID = " & lServiceChargeID & vbCrLf
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'" & vbCrLf
            sSql += " RAISERROR ('" & MethodBase.GetCurrentMethod().Name & "', 16, 1)" & vbCrLf
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Builds a new header from the charge and its customer. InvoiceLines and _DocumentID start as
    ''' empty arrays, so callers can grow them with ReDim Preserve. If a step throws, the partly
    ''' filled header is still returned.
    ''' </summary>
    Public Shared Function GetInvoiceHeader_Detail(lInvoiceRunTypeID As Int64, lInvoiceRecordTypeID As Int64, typServiceCharge As cls_WMS_ServiceCharge, typConnection As IConnectionVars) As cls_FMS_PreInvoiceHeader
        Dim typInvoice As New cls_FMS_PreInvoiceHeader
        Try

            typInvoice.Type_InvCred = lInvoiceRecordTypeID
            typInvoice.CustID = typServiceCharge.Customer.ID
            typInvoice.CustCode = typServiceCharge.Customer.DebtorNo
            typInvoice.CustName = typServiceCharge.Customer.DebtorName
            typInvoice.CustContact = typServiceCharge.Customer.OperationalContactPerson
            typInvoice.CustAddrID = typServiceCharge.Customer.PostalAddressID
            typInvoice.TotalAmount = typServiceCharge.ChargeTotal
            typInvoice.TotalTax = typServiceCharge.Tax
            typInvoice.SubTotal = typServiceCharge.SubTotal
            typInvoice.TotalExtras = typServiceCharge.ChargeTotal
            ' Marking the header as not consolidated makes UpdateServiceChargeFinancialStatus walk
            ' _DocumentID instead of a single line.
            typInvoice.ConsolidateInv = YesNoType.No
            typInvoice.Notes = typServiceCharge.Notes
            typInvoice.LanguageID = typConnection.chlHandler.Language.CurrentLanguageID
            typInvoice.TextField1 = typServiceCharge.ServiceChargeNo
            typInvoice.TextField5 = typServiceCharge.CustomerReference
            typInvoice.NumField1 = typServiceCharge.ID
            typInvoice.NumField3 = typServiceCharge.WarehouseID
            typInvoice.NumField4 = clsEnums.enumInvLineTypes.WMS_ServiceChargeInvoice
            typInvoice.NumField10 = lInvoiceRunTypeID
            typInvoice.DateField1 = typServiceCharge.ChargeDate
            typInvoice.DateField2 = typServiceCharge.ChargeDate
            typInvoice.InvoiceLines = {}
            typInvoice._DocumentID = {}
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typInvoice
    End Function

    ''' <summary>
    ''' Builds in memory the same line the consolidated SQL inserts, with one subline per charge
    ''' line. Unlike the SQL, TextField1 is always _sExtraCharge here, and LineID and NumField8 stay
    ''' unset. On an exception the line is returned with whatever was filled so far.
    ''' </summary>
    Public Shared Function GetInvoiceLines_Consolidated(typServiceCharge As cls_WMS_ServiceCharge, typConnection As IConnectionVars) As cls_FMS_PreInvoiceLines
        Dim typLine As New cls_FMS_PreInvoiceLines
        Try
            typLine.Qty = 1

            typLine.Amount = typServiceCharge.ChargeTotal
            typLine.Notes = typServiceCharge.Notes
            typLine.TextField1 = typServiceCharge.ServiceChargeNo
            typLine.TextField5 = typServiceCharge.CustomerReference
            typLine.NumField1 = typServiceCharge.ID 'DocumentLineID 
            typLine.NumField2 = 0 'Para nao pre-inv junto com as siteLevel
            typLine.NumField3 = typServiceCharge.Tax
            typLine.NumField4 = typServiceCharge.SubTotal
            typLine.NumField7 = clsEnums.enumInvLineTypes.WMS_ServiceChargeInvoice
            typLine.NumField8 = typServiceCharge.WarehouseID
            typLine.NumField9 = typServiceCharge.Generated
            typLine.DateField1 = typServiceCharge.ChargeDate
            typLine.DateField2 = typServiceCharge.ChargeDate

            ' A charge with three lines gives sublines 0 to 2, and a charge with zero lines gives
            ' (0 To -1), an empty array. If ServiceChargeLines is Nothing, this throws, and the
            ' line comes back without sublines.
            ReDim typLine.InvoiceSublines(0 To typServiceCharge.ServiceChargeLines.Length - 1)
            For i = 0 To typServiceCharge.ServiceChargeLines.Length - 1
                Dim typChargeLine As cls_WMS_ServiceChargeLine
                typChargeLine = typServiceCharge.ServiceChargeLines(i)

                'Faco com enter para nao dar bug no print layout 
                typLine.InvoiceSublines(i) = New cls_FMS_PreInvoiceSublines
                typLine.InvoiceSublines(i).TextField1 = clsWMS_Variables._sExtraCharge
                typLine.InvoiceSublines(i).TextField2 = typChargeLine.Notes
                typLine.InvoiceSublines(i).TextField3 = typChargeLine._UOMCode
                typLine.InvoiceSublines(i).TextField4 = typChargeLine._ChargeTypeDesc
                typLine.InvoiceSublines(i).TextField5 = typChargeLine.ProductGroupID
                typLine.InvoiceSublines(i).NumField1 = typChargeLine.LineTotal
                typLine.InvoiceSublines(i).NumField2 = typChargeLine.Tax
                typLine.InvoiceSublines(i).NumField4 = typChargeLine.UOMID
                typLine.InvoiceSublines(i).NumField6 = typChargeLine.ChargeQuantity
                typLine.InvoiceSublines(i).NumField7 = typChargeLine.ChargeRate
                typLine.InvoiceSublines(i).DocumentLineID = typChargeLine.ID
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>
    ''' Gives one pre-invoice line per charge line, each with Qty 0 and Amount equal to LineTotal,
    ''' and no sublines. The numeric fields are mapped differently from the consolidated line: Tax
    ''' goes in NumField2, UOMID in NumField3, quantity in NumField4 and rate in NumField5.
    ''' </summary>
    Public Shared Function GetInvoiceLines_Detail(typServiceCharge As cls_WMS_ServiceCharge, typConnection As IConnectionVars) As cls_FMS_PreInvoiceLines()
        Dim typLineArray() As cls_FMS_PreInvoiceLines = {}
        Try

            ' Makes the result an empty array rather than Nothing when the charge has no lines
            ' loaded.
            ReDim typLineArray(-1)
            If typServiceCharge.ServiceChargeLines IsNot Nothing Then
                ReDim typLineArray(0 To typServiceCharge.ServiceChargeLines.Length - 1)
                For i = 0 To typServiceCharge.ServiceChargeLines.Length - 1
                    typLineArray(i) = New cls_FMS_PreInvoiceLines
                    Dim typChargeLine As cls_WMS_ServiceChargeLine
                    typChargeLine = typServiceCharge.ServiceChargeLines(i)

                    'Se é parte de um Service Charge separado por linha
                    typLineArray(i).Qty = 0
                    typLineArray(i).Amount = typChargeLine.LineTotal
                    typLineArray(i).TextField1 = clsWMS_Variables._sExtraCharge 'Faco com enter para nao dar bug no print layout
                    typLineArray(i).TextField4 = typChargeLine._ChargeTypeDesc
                    typLineArray(i).NumField1 = typServiceCharge.ID
                    typLineArray(i).NumField2 = typChargeLine.Tax
                    typLineArray(i).NumField3 = typChargeLine.UOMID
                    typLineArray(i).NumField4 = typChargeLine.ChargeQuantity
                    typLineArray(i).NumField5 = typChargeLine.ChargeRate
                    typLineArray(i).InvoiceSublines = {}
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLineArray
    End Function

    ''' <summary>
    ''' Reads the charge ID from the current row of the view, then loads the charge and its lines.
    ''' It returns True without changes when the charge is not ready for invoice, so such rows count
    ''' as skipped. It returns False when the totals do not match. Otherwise it appends one line and
    ''' the document ID to typInvoice and adds to the header totals.
    ''' </summary>
    Public Shared Function SetPreInvoice_Consolidated(ByRef typDebtor As cls_Debtor,
                                      ByRef typInvoice As cls_FMS_PreInvoiceHeader,
                                      ByRef dtvDataview As DataView,
                                      ByRef iRowPosition As Integer,
                                      typConnection As IConnectionVars) As Boolean
        Try

            Dim lServiceChargeID As Int64 = dtvDataview(iRowPosition)("ID")

            Dim typServiceCharge As cls_WMS_ServiceCharge
            typServiceCharge = clsServiceCharge.GetWMS_ServiceCharge(" WHERE [ID] = " & lServiceChargeID, typConnection, False)
            clsServiceChargeLine.GetLines(typServiceCharge, True, typConnection)

            If (typServiceCharge.StatusID <> clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice) Then
                Return True
            End If

            If Not ValidateTotals(typServiceCharge, typConnection) Then
                Return False
            End If

            With typInvoice
                'cria todas as linhas do preinvoice
                ReDim Preserve .InvoiceLines(0 To .InvoiceLines.Length)
                .InvoiceLines(.InvoiceLines.Length - 1) = GetInvoiceLines_Consolidated(typServiceCharge, typConnection)

                ReDim Preserve ._DocumentID(0 To ._DocumentID.Length)
                ._DocumentID(._DocumentID.Length - 1) = lServiceChargeID

                ' The totals keep running across calls. For example, a header at TotalAmount 110
                ' that gets a charge whose ChargeTotal is 55 ends at 165. SubTotal and TotalExtras
                ' both grow by the line's subtotal in NumField4.
                .TotalAmount += .InvoiceLines(.InvoiceLines.Length - 1).Amount
                .SubTotal += .InvoiceLines(.InvoiceLines.Length - 1).NumField4
                .TotalTax += .InvoiceLines(.InvoiceLines.Length - 1).NumField3
                .TotalExtras += .InvoiceLines(.InvoiceLines.Length - 1).NumField4

            End With

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sums LineTotal in Decimal and compares it exactly with SubTotal, showing the same message
    ''' the SQL batch raises. With no lines the sum is 0, so only a SubTotal of 0 passes. If the
    ''' lines are Nothing, the loop throws and the method returns False.
    ''' </summary>
    Private Shared Function ValidateTotals(typServiceCharge As cls_WMS_ServiceCharge, typConnection As IConnectionVars) As Boolean
        Try
            Dim dblSubTotal As Decimal
            For Each typChargeLine In typServiceCharge.ServiceChargeLines
                dblSubTotal += typChargeLine.LineTotal
            Next
            If dblSubTotal <> typServiceCharge.SubTotal Then
                typConnection.chlHandler.MLMsg_Handler("clsPreInvoice_ServiceCharge_1", MsgBoxStyle.Exclamation, typServiceCharge.ServiceChargeNo)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces typInvoice with a new header for each ready charge, so the caller receives one
    ''' header per charge. Unlike the consolidated path, no totals check is done here. A charge that
    ''' is not ready leaves typInvoice unchanged.
    ''' </summary>
    Public Shared Sub SetPreInvoice_Detail(lInvoiceRunTypeID As Int64, lInvoiceRecordTypeID As Int64,
                                           ByRef typDebtor As cls_Debtor,
                                           ByRef typInvoice As cls_FMS_PreInvoiceHeader,
                                           ByRef dtvDataview As DataView,
                                           ByRef iRowPosition As Integer,
                                           typConnection As IConnectionVars)
        Try

            Dim lServiceChargeID As Int64 = dtvDataview(iRowPosition)("ID")

            Dim typServiceCharge As cls_WMS_ServiceCharge
            typServiceCharge = clsServiceCharge.GetWMS_ServiceCharge(" WHERE [ID] = " & lServiceChargeID, typConnection, False)
            clsServiceChargeLine.GetLines(typServiceCharge, True, typConnection)

            If (typServiceCharge.StatusID <> clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice) Then
                Return
            End If

            typInvoice = GetInvoiceHeader_Detail(lInvoiceRunTypeID, lInvoiceRecordTypeID, typServiceCharge, typConnection)

            With typInvoice
                'cria todas as linhas do preinvoice
                .InvoiceLines = GetInvoiceLines_Detail(typServiceCharge, typConnection)

                ' _DocumentID starts empty from GetInvoiceHeader_Detail, so after this step it
                ' holds only this charge's ID.
                ReDim Preserve ._DocumentID(0 To ._DocumentID.Length)
                ._DocumentID(._DocumentID.Length - 1) = lServiceChargeID

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stored header, then its lines. The initial empty header is returned only when the
    ''' header load throws. If only the line load fails, the loaded header is returned with whatever
    ''' InvoiceLines it already had.
    ''' </summary>
    Public Shared Function GetPreInvoiceDetail(lPreInvoiceID As Int64, typConnection As IConnectionVars) As cls_FMS_PreInvoiceHeader
        Dim typPreInvoiceHeader As New cls_FMS_PreInvoiceHeader
        typPreInvoiceHeader.InvoiceLines = {}
        Try

            typPreInvoiceHeader = clsPreInvoiceHeader.GetFMS_PreInvoiceHeader(lPreInvoiceID, typConnection)
            typPreInvoiceHeader.InvoiceLines = clsPreInvoiceLines.GetPreInvoiceLines(lPreInvoiceID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typPreInvoiceHeader
    End Function

    ''' <summary>
    ''' Returns False when nothing runs. For a header that is not consolidated, each document ID
    ''' gets its own status-update transaction, and the loop stops at the first failure while
    ''' earlier updates stay executed. For a consolidated header, only the charge whose ID is in
    ''' NumField1 of line iRow is updated. The default iRow of -1 updates nothing.
    ''' </summary>
    Public Shared Function UpdateServiceChargeFinancialStatus(typInvoice As LANTAVIA.Entities.cls_FMS_PreInvoiceHeader,
                                                           typConnection As IConnectionVars, Optional iRow As Integer = -1) As Boolean
        Dim bResult As Boolean = False
        Try

            Dim sSql As String = ""

            If typInvoice.ConsolidateInv = YesNoType.No Then
                ' An empty _DocumentID skips the loop, so bResult stays False.
                For i = 0 To typInvoice._DocumentID.Length - 1
                    sSql = clsServiceCharge.GetSQL_Update_ServiceChargeFinStatus(typInvoice._DocumentID(i), clsWMS_Variables._lServChargeFinStatusID_PreInvoice, clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice, typConnection)

                    bResult = typConnection.dbcConnector.ExecTransaction(sSql)
                    If bResult = False Then
                        Exit For
                    End If
                Next

            ElseIf iRow > -1 Then
                sSql = clsServiceCharge.GetSQL_Update_ServiceChargeFinStatus(CLng(typInvoice.InvoiceLines(iRow).NumField1), clsWMS_Variables._lServChargeFinStatusID_PreInvoice, clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bResult
    End Function
End Class
