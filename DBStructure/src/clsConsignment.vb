' Shared helpers that read consignment data from the database through the connection's
' `dbcConnector`. Each query is built by concatenating IDs or a caller-supplied clause into SQL
' and run with `GetDataSet`. The result is checked with `DatasetIsEmpty`, which has three
' outcomes: error, rows present, or empty. Errors and exceptions go to `chlHandler.Err_Handler`,
' and the function still returns its default value. The ID-based `GetConsignment` and the
' child-consignment loader both go through the search-clause `GetConsignment`, which fills the
' header and, unless told otherwise, the related addresses, debtor, zones and costs. The
' consignment and manifest defaults are loaded lazily and shared by every call.
Imports System.Text
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Microsoft.VisualBasic.MsgBoxStyle

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

#Region "Private - Module Level Variables"
    ''' <summary>
    ''' Cached once per process, not per connection, so whichever connection first reads the
    ''' property decides the values that every later caller sees.
    ''' </summary>
    Private Shared _typClientPref_Consignment As clsDefaultValueVar ' Client values for the Consignment values.
    ''' <summary>
    ''' Loads the consignment defaults on first access and returns the same instance afterwards;
    ''' later calls ignore the `typConnection` argument.
    ''' </summary>
    Public Shared ReadOnly Property _typConsignmentDefaults(typConnection As IConnectionVars) As clsDefaultValueVar
        Get
            'Only get the defaults if we need them.
            If _typClientPref_Consignment Is Nothing Then
                _typClientPref_Consignment = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If

            Return _typClientPref_Consignment
        End Get
    End Property

    ''' <summary>
    ''' Manifest counterpart of the consignment cache above, with the same first-connection-wins
    ''' behaviour.
    ''' </summary>
    Private Shared _typClientPref_Manifest As clsDefaultValueVar ' Client values for the Manifest values.
    Public Shared ReadOnly Property _typManifestDefaults(typConnection As IConnectionVars) As clsDefaultValueVar
        Get
            'Only get the defaults if we need them.
            If _typClientPref_Manifest Is Nothing Then
                _typClientPref_Manifest = New clsDefaultValueVar(typConnection, "MANIFEST")
            End If

            Return _typClientPref_Manifest
        End Get
    End Property

    Private Shared _typChargeZone As cls_ChargeZone                     ' Charge zone that link to the consignment

    Private Shared _iDefaultDeliveryDays As Integer = -1 'Default Delivery days for Today
    Private Shared _iDefaultNumWorkingDays As Integer = -1 'Default Number of Working days to Add from Today

#End Region

#Region "Public Functions - New"
    ''' <summary>
    ''' Finds child consignments whose `MultiLoadParentConsignmentID` is this ID, skipping cancelled
    ''' ones, then loads each child with its own `GetConsignment` query. Lines are fetched here, not
    ''' by `GetConsignment`, because only the first three arguments are passed on. An exception
    ''' stops the loop and returns the children loaded so far.
    ''' </summary>
    Public Shared Function GetAllChildConsignments(lConsignmentID As Long, typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False, Optional bIncludeConsignmentLines As Boolean = False) As List(Of cls_TMS_Consignment)
        Dim listtypChildRows As New List(Of cls_TMS_Consignment)
        Try
            Dim sSQL As String = "" : Dim dtsConsignments As DataSet

            sSQL = " SELECT ID FROM  TMS_Consignment" _
                 & " WHERE MultiLoadParentConsignmentID = " & lConsignmentID _
                 & " AND PhysicalStatusID <> " & clsConsignmentStatusVar.StatusID_Cancelled

            dtsConsignments = typConnection.dbcConnector.GetDataSet(sSQL)
            For Each drConsignment As DataRow In dtsConsignments.Tables(0).Rows
                'Obtain the Consignment.
                Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(" WHERE [ID] = " & drConsignment("ID"), typConnection, bHeaderOnly)

                ' On an empty result the search-clause overload returns a blank new instance
                ' rather than `Nothing`, so this test does not screen out unmatched rows.
                If typConsignment IsNot Nothing Then
                    'If we need the consignment lines then retrieve them as well.
                    If bIncludeConsignmentLines = True Then
                        Call clsConsignmentLine.GetConsignmentLines(typConsignment, typConnection, EnumConsignmentLineTable.TMS_CNItemLine, False)
                    End If
                    'Add the consignment into the parent consignments list.
                    listtypChildRows.Add(typConsignment)
                End If
            Next drConsignment
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Exc, Critical)
        End Try

        Return listtypChildRows
    End Function
    ''' <summary>
    ''' Same child query as `GetAllChildConsignments`, but returns only the IDs. The list is empty
    ''' when there are no children or when an error occurs.
    ''' </summary>
    Public Shared Function GetChildConsignmentIDs(lConsignmentID As Long, typConnection As IConnectionVars) As List(Of Long)
        Dim listlID As New List(Of Long)
        Try
            Dim sSQL As String = "" : Dim dtsConsignments As DataSet

            sSQL = " SELECT ID FROM  TMS_Consignment" _
                 & " WHERE MultiLoadParentConsignmentID = " & lConsignmentID _
                 & " AND PhysicalStatusID <> " & clsConsignmentStatusVar.StatusID_Cancelled

            dtsConsignments = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsConsignments)
                Case TrueFalseErrorType.Error_Detected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Critical)
                Case TrueFalseErrorType.False
                    For Each drConsignment As DataRow In dtsConsignments.Tables(0).Rows
                        listlID.Add(drConsignment("ID"))
                    Next drConsignment
                ' No child rows found, so the list stays empty.
                Case TrueFalseErrorType.True
            End Select
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Exc, Critical)
        End Try

        Return listlID
    End Function
    ''' <summary>
    ''' Wraps the ID in a `WHERE [ID] =` clause for the search-clause overload. If no consignment
    ''' has that ID, the caller gets an unpopulated instance, not `Nothing`.
    ''' </summary>
    Public Shared Function GetConsignment(lConsignmentID As Long, typConnection As IConnectionVars, Optional bHeaderOnly As Boolean = False, Optional bIncludeConsignmentLines As Boolean = False) As cls_TMS_Consignment
        Dim typConsignment As New cls_TMS_Consignment
        Try
            'Obtain the consignment
            typConsignment = GetConsignment(" WHERE [ID] = " & lConsignmentID, typConnection, bHeaderOnly, bIncludeConsignmentLines)
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Exc, Critical)
        End Try

        Return typConsignment
    End Function
    ''' <summary>
    ''' Returns the label print form ID set on the consignment's subcontractor, or 0 when no row
    ''' joins up. The `ByRef` outputs change only when a row is found. `bDoNotPrintLabels` can only
    ''' be set to `True` here, so the caller's starting value stands when the flag is not Yes.
    ''' </summary>
    Public Shared Function GetConsignmentSubcontractorConsignmentLabelPrintFormID _
        (lConsignmentID As Long, typConnection As IConnectionVars, ByRef lBarcodeFormat As Long,
         Optional ByRef sLabelPrinterName As String = "", Optional ByRef bDoNotPrintLabels As Boolean = False) As Long

        Dim lPrintFormID As Long = 0

        Try
            Dim sbSQL As New StringBuilder

            'Get the consignment label print format id defined on the subcontractor linked to this consignment.
            sbSQL.AppendLine("SELECT MELNEREX_Form.ID, P_BarcodeFormat.NumField1 AS BarcodeFormatEnum, Subcon.LabelPrinterName, Subcon.DoNotAutoPrintLabels")
            sbSQL.AppendLine(" FROM TMS_Consignment AS Consignment" + vbCrLf)
            sbSQL.AppendLine("JOIN TMS_Subcontractor Subcon ON Consignment.SubcontractorID = Subcon.ID " + vbCrLf)
            ' The subcontractor's label format PARAM row holds three links: NumField2 gives the
            ' report item, NumField3 gives the MELNEREX_Form ID, and NumField4 gives the barcode format
            ' PARAM row. That row's NumField1 is the barcode format enum.
            sbSQL.AppendLine("JOIN PARAM P_Format ON Subcon.ConsignmentLabelFormatID = P_Format.ID " + vbCrLf)
            ' All joins are inner joins, so a subcontractor missing any of the format, barcode
            ' format or form links yields no row and a result of 0.
            sbSQL.AppendLine("JOIN PARAM P_BarcodeFormat ON P_BarcodeFormat.ID = P_Format.NumField4 " + vbCrLf)
            sbSQL.AppendLine("join MELNEREX_Form ON MELNEREX_Form.ReportItemID = P_Format.NumField2 and P_Format.NumField3 = MELNEREX_Form.ID " + vbCrLf)

            ' `AppendFormat` adds no line break; the WHERE clause ends the statement.
            sbSQL.AppendFormat("WHERE Consignment.[ID] = {0}", lConsignmentID)

            'Obtain the label print format for the linked to consignment
            Dim dtsLabelPrintForm As DataSet = Nothing

            With typConnection.dbcConnector
                dtsLabelPrintForm = .GetDataSet(sbSQL.ToString)

                Select .DatasetIsEmpty(dtsLabelPrintForm)
                    Case TrueFalseErrorType.Error_Detected
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, Critical)
                    Case TrueFalseErrorType.False
                        ' Only the first row is read; with the single-ID filter there is normally
                        ' one.
                        With dtsLabelPrintForm.Tables(0).Rows(0)
                            ' Values go through their string form and are converted implicitly to
                            ' `Long`. A null column gives an empty string, whose conversion
                            ' throws, and the `Catch` below then reports it.
                            lPrintFormID = .Item("ID").ToString
                            lBarcodeFormat = .Item("BarcodeFormatEnum").ToString

                            sLabelPrinterName = .Item("LabelPrinterName").ToString
                            If .Item("DoNotAutoPrintLabels") = YesNoType.Yes Then bDoNotPrintLabels = True
                        End With
                End Select
            End With

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Exc, Critical)
        End Try

        Return lPrintFormID
    End Function
    ''' <summary>
    ''' `sSearchClause` must be a complete clause including the `WHERE` keyword, because it is
    ''' handed straight to `GetSQL_TMS_Consignment`. Only row 0 is used. With `bHeaderOnly` true,
    ''' just the header fields are filled; consignment lines depend only on
    ''' `bIncludeConsignmentLines`.
    ''' </summary>
    Public Shared Function GetConsignment(sSearchClause As String, typConnection As IConnectionVars, Optional bHeaderOnly As Boolean = False, Optional bIncludeConsignmentLines As Boolean = False) As cls_TMS_Consignment
        Dim typConsignment As New cls_TMS_Consignment
        Try
            Dim sSQL As String = ""
            Dim dtsConsignments As DataSet

            sSQL = GetSQL_TMS_Consignment(sSearchClause, typConnection)
            dtsConsignments = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsConsignments)
                Case TrueFalseErrorType.Error_Detected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Critical)

                Case TrueFalseErrorType.False
                    'If we have records that we can populate the entry fields from then set them up.
                    typConsignment = Populate_TMS_Consignment(dtsConsignments, typConnection, 0)

                    'Get the addresses for the sender and collection
                    If bHeaderOnly = False Then
                        'Set this from the control area and make it more easy to handel.
                        typConsignment._UseRevenueLines = (_typConsignmentDefaults(typConnection).GetValue_DefaultValue("USE_REVENUE_GRID") = clsYesNoVar.Yes(typConnection))

                        ' Sender and receiver addresses are loaded from the header's address IDs
                        ' before the sender and receiver areas are populated below.
                        Call clsAddress.GetAddress(typConnection, typConsignment.SenderAddressID, typConsignment.SenderAddress)
                        Call clsAddress.GetAddress(typConnection, typConsignment.ReceiverAddressID, typConsignment.ReceiverAddress)

                        Call clsConsignment.PopulateSenderArea(typConsignment, typConnection)
                        Call clsConsignment.PopulateReceiverArea(typConsignment, typConnection)

                        Call clsConsignment.PopulateDebtor(typConsignment, typConnection)

                        'Add in sorting of the transport mode into mode first then the priority.
                        Call clsConsignment.PopulateTransportMode(typConsignment, typConsignment.TransportModeID, typConnection)

                        ' The subcontractor zone is worked out from the header's subcontractor and
                        ' receiver address IDs, so it reflects the saved IDs, not any address
                        ' loaded above.
                        Call clsConsignment.PopulateSubcontractorZone(typConsignment, typConsignment.SubcontractorID, typConsignment.ReceiverAddressID, typConnection)
                        Call clsConsignment.PopulateSubcontractorCalcMethod(typConsignment, typConsignment.SubcontractorID, typConnection)
                        Call clsConsignment.PopulateChargeType(typConsignment, typConnection)

                        'Populate the Area (ZONE) Depot.
                        Call clsConsignment.PopulateAreaDepots(typConsignment, typConnection, True)

                        'Get the costs for the consignment. 
                        typConsignment.ConsignmentCosts = clsConsignmentCost.GetTMS_ConsignmentCost(typConsignment.ID, False, typConnection)

                        'Do we need to set up any more Direct Delivery Details?
                        If typConsignment.DirectDeliveryFlag = YesNoType.Yes Then
                            Call clsConsignment.PopulateDirectManifestDetails(typConsignment, typConnection)
                        End If

                    End If

                    'Get the check to see if we need the consignment lines 
                    If bIncludeConsignmentLines = True Then
                        Call clsConsignmentLine.GetConsignmentLines(typConsignment, typConnection, EnumConsignmentLineTable.TMS_CNItemLine, False)
                    End If
            End Select

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Exc, Critical)
        End Try

        Return typConsignment
    End Function

    ''' <summary>
    ''' Returns True unless the container is already linked to a different consignment. A container
    ''' `ConsignmentID` of 0 counts as free. For example, if the container holds consignment 57 and
    ''' the check is for 42, the message shows `lConsignmentNo`, consignment 57's number and the
    ''' container number, and the result is False. An exception leaves the result True.
    ''' `lConsignmentNo` is used only in that message.
    ''' </summary>
    Public Shared Function CanConfirmConsignmentLookingAtContainers(lContainerID As Long, lConsignmentID As Long, typConnection As IConnectionVars, Optional lConsignmentNo As String = "") As Boolean
        Dim bCanConfirm As Boolean = True
        Try
            ' Get the container
            Dim typContainerFromSQL As cls_TMS_Container = clsTMS_Container.GetTMS_Container(lContainerID, typConnection)
            If typContainerFromSQL.ConsignmentID <> 0 Then
                If lConsignmentID <> typContainerFromSQL.ConsignmentID Then
                    ' Loads only the header of the other consignment, just to show its number.
                    typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_74", Exclamation, {lConsignmentNo, GetConsignment(typContainerFromSQL.ConsignmentID, typConnection, True).Consignment_Number, typContainerFromSQL.ContainerNo})
                    bCanConfirm = False
                End If
            End If
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Exc, Critical)
        End Try
        Return bCanConfirm
    End Function

    ''' <summary>
    ''' A consignment counts as split when at least one of its consignment lines has an item line.
    ''' `TOP 1` turns the query into an existence check. Errors and exceptions both give False.
    ''' </summary>
    Public Shared Function IsConsignmentSplit(lConsignmentID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = "" : Dim dtsSplitConsignment As DataSet
            sSQL = "SELECT TOP 1 TMS_CNItemLine.ID" _
                 & " FROM TMS_ConsignmentLine" _
                 & " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID "
            sSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID
            dtsSplitConsignment = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSplitConsignment)
                Case TrueFalseErrorType.Error_Detected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the stored `ChargeZoneID`, or 0 when there is no matching row or an error occurs.
    ''' </summary>
    Public Shared Function GetChargeZoneID(lConsignmentID As Long, typConnection As IConnectionVars) As Long
        Dim lChargeZoneID As Long = 0
        Try
            ' Get the charge zone ID for the consignment ID
            Dim sSQL As String = ""

            sSQL = "SELECT [ChargeZoneID] FROM [TMS_Consignment] WHERE [ID] = " & lConsignmentID
            Dim dtsConsignmentDetails As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsConsignmentDetails)
                Case TrueFalseErrorType.Error_Detected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Critical)
                Case TrueFalseErrorType.False
                    ' `Val` turns a null value (empty string) into 0 rather than throwing, so a
                    ' consignment without a charge zone returns 0.
                    lChargeZoneID = Val(dtsConsignmentDetails.Tables(0).Rows(0)("ChargeZoneID").ToString)
            End Select
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Exc, Critical)
        End Try
        Return lChargeZoneID
    End Function
    ''' <summary>
    ''' Returns the consignment number as text, or an empty string when no row matches or an error
    ''' occurs.
    ''' </summary>
    Private Shared Function GetConsignmentNo(lConsignmentID As Long, typConnection As IConnectionVars) As String
        Dim sConsignmentNo As String = ""
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT [Consignment_Number] FROM TMS_Consignment WHERE [ID] = " & lConsignmentID
            Dim dtsConsignments As DataSet

            'Get the consignment details.
            With typConnection.dbcConnector
                dtsConsignments = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dtsConsignments)
                    Case TrueFalseErrorType.Error_Detected
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, Critical)
                    Case TrueFalseErrorType.False
                        sConsignmentNo = dtsConsignments.Tables(0).Rows(0).Item("Consignment_Number").ToString
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Critical)
        End Try
        Return sConsignmentNo
    End Function

#End Region

End Class
