' Reads purchase requests from the [PurchaseRequest] table into cls_PurchaseRequest objects and
' sets their printed flag. GetPurchaseRequest runs a parameterised query by ID and hands the first
' row to Populate_PurchaseRequest, which maps it column by column. GetPurchaseRequestDetails
' builds on that result and adds the receiver's address through clsAddress when an address ID is
' set. UpdatePrintedFlag writes the printed flag back. Errors are reported through the
' connection's handler rather than rethrown here, so the getters fall back to the object they
' already hold.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Purchase requests ([PurchaseRequest]): what a warehouse asks to be bought, read for the request
''' document, which sets its printed flag.
''' </summary>
Public Class clsPurchaseRequest

    ' A date column's value, or Date's default when it is empty.

    ''' <summary>The request of the row, column by column.</summary>
    Public Shared Function Populate_PurchaseRequest(ByVal drRow As DataRow) As cls_PurchaseRequest
        Dim typPurchaseRequest As New cls_PurchaseRequest
        With typPurchaseRequest
            ' ID is converted directly, so an empty ID column raises an error. The other numeric
            ' columns go through Val of the text, so DBNull gives "" and then 0, and "12abc" gives
            ' 12.
            .ID = CLng(drRow("ID"))
            .RequestNo = drRow("RequestNo").ToString
            .RequestTypeID = CLng(Val(drRow("RequestTypeID").ToString))
            .PrincipalID = CLng(Val(drRow("PrincipalID").ToString))
            .WarehouseID = CLng(Val(drRow("WarehouseID").ToString))
            .Reference = drRow("Reference").ToString
            .ReceiverManFlag = CInt(Val(drRow("ReceiverManFlag").ToString))
            .ReceiverAddressID = CLng(Val(drRow("ReceiverAddressID").ToString))
            .ReceiverName = drRow("ReceiverName").ToString
            .ReceiverContact = drRow("ReceiverContact").ToString
            .ReceiverTelephone = drRow("ReceiverTelephone").ToString
            .RequiredDate = clsCommonFunctions.ColumnDate(drRow("RequiredDate"))
            .PrintedFlag = CInt(Val(drRow("PrintedFlag").ToString))
            .StatusID = CLng(Val(drRow("StatusID").ToString))
            .RequestDate = clsCommonFunctions.ColumnDate(drRow("RequestDate"))
            .RequestNotes = drRow("RequestNotes").ToString
            ' Casting the integer to YesNoType does not check that the number is one of the enum's
            ' members.
            .EmergencyFlag = CType(CInt(Val(drRow("EmergencyFlag").ToString)), YesNoType)
            .EmergencyReasonID = CLng(Val(drRow("EmergencyReasonID").ToString))
            .EnteredByID = CLng(Val(drRow("EnteredByID").ToString))
            .EnteredDate = clsCommonFunctions.ColumnDate(drRow("EnteredDate"))
            .ApprovedByID = CLng(Val(drRow("ApprovedByID").ToString))
            .ApprovedDate = clsCommonFunctions.ColumnDate(drRow("ApprovedDate"))
            .LastUpdatedByID = CLng(Val(drRow("LastUpdatedByID").ToString))
            .LastUpdated = clsCommonFunctions.ColumnDate(drRow("LastUpdated"))
        End With
        Return typPurchaseRequest
    End Function

    ''' <summary>The request with this ID (a blank one when there is none or on an error).</summary>
    Public Shared Function GetPurchaseRequest(ByVal lPurchaseRequestID As Long, ByVal typConnection As IConnectionVars) As cls_PurchaseRequest
        ' A blank request is created up front and is what the caller gets back when no row matches
        ' or the query fails.
        Dim typPurchaseRequest As New cls_PurchaseRequest
        Try
            ' The ID is passed as a parameter rather than concatenated into the SQL text.
            Dim dtsRequest As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [PurchaseRequest] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lPurchaseRequestID}})
            ' DatasetIsEmpty has three outcomes. _Error is reported, _False means a row exists and
            ' is mapped, and _True (no rows) falls through, leaving the blank request.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRequest)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    typPurchaseRequest = Populate_PurchaseRequest(dtsRequest.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseRequest
    End Function

    ''' <summary>The request with this ID and its receiver's address.</summary>
    Public Shared Function GetPurchaseRequestDetails(ByVal lPurchaseRequestID As Long, ByVal typConnection As IConnectionVars) As cls_PurchaseRequest
        ' A missing request comes back blank. Its ReceiverAddressID is then 0 whenever the class
        ' defaults it that way, and the address lookup is skipped.
        Dim typPurchaseRequest As cls_PurchaseRequest = GetPurchaseRequest(lPurchaseRequestID, typConnection)
        Try
            ' The request's ReceiverAddress is passed to clsAddress.GetAddress together with the
            ' ID. An ID of 0, which is what an empty column maps to, or a negative ID skips the
            ' lookup.
            If typPurchaseRequest.ReceiverAddressID > 0 Then clsAddress.GetAddress(typConnection, typPurchaseRequest.ReceiverAddressID, typPurchaseRequest.ReceiverAddress)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseRequest
    End Function

    ''' <summary>Marks the request as printed. Errors are reported through the handler.</summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lPurchaseRequestID As Long, ByVal typConnection As IConnectionVars)
        Try
            ' ExecSQL signals failure with a False return rather than an exception. Both that path
            ' and the Catch report through the handler. Yes is stored as its integer value.
            If Not typConnection.dbcConnector.ExecSQL(" UPDATE [PurchaseRequest] SET [PrintedFlag] = @Printed WHERE [ID] = @ID ",
                                                      New Hashtable From {{"@Printed", CInt(YesNoType.Yes)}, {"@ID", lPurchaseRequestID}}) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
