' Maps rows of the CustomerOrderBulkSlip table to cls_CustomerOrderBulkSlip objects and back by
' building SQL text and running it through the connection's dbcConnector. Reads go from
' GetSQL_CustomerOrderBulkSlip through GetDataSet into Populate_CustomerOrderBulkSlip, while
' writes pair a GetSQL_Insert, Update or Delete builder with ExecSQL. Cancelling, unassigning,
' lock checks on member orders, the stock shortfall lookup and label printing all fetch the slip
' or its orders first and check status, assignment or locks before acting. Failures go to
' typConnection.chlHandler.Err_Handler, and callers then get a default object, an empty list,
' Nothing or False rather than an exception.
Imports System.Text
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Everything here is Shared except GetDetails, which is the instance method required by
''' iGetDetails for generic code-or-ID lookups.
''' </summary>
Public Class clsCustomerOrderBulkSlip
    Implements iGetDetails

    Private _bAbort As Boolean

#Region "Events"
    Public Event ProcessedCustomerOrder(sender As Object, e As EventArgs)
#End Region


#Region "Constructors and Destructors"
#End Region

#Region "Populate"

    ''' <summary>
    ''' Copies one row of the dataset into a new slip object; lRow picks the row and defaults to the
    ''' first, so single-record callers need not pass it.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderBulkSlip(ByVal dtsDataset As DataSet,
            ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_CustomerOrderBulkSlip

        ' Created before the try so that an empty dataset, an error result or an exception all
        ' still return an object, with every field left at its default (ID 0).
        Dim typCustomerOrderBulkSlip As New cls_CustomerOrderBulkSlip

        Try
            ' DatasetIsEmpty returns a three-way result, so an empty result set (True) falls
            ' through silently and only a database error is reported.
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        typCustomerOrderBulkSlip.ID = CLng(.Item("ID"))
                        typCustomerOrderBulkSlip.SlipNumber = .Item("SlipNumber").ToString
                        ' The date columns may be NULL and are only copied when present; the ID,
                        ' user and flag columns are converted directly and would throw on NULL,
                        ' landing in the catch below.
                        If IsDBNull(.Item("OrderDate")) = False Then typCustomerOrderBulkSlip.OrderDate =
                            CDate(.Item("OrderDate"))
                        typCustomerOrderBulkSlip.StatusID = CLng(.Item("StatusID"))
                        If IsDBNull(.Item("DateRequired")) = False Then typCustomerOrderBulkSlip.DateRequired =
                            CDate(.Item("DateRequired"))
                        If IsDBNull(.Item("DateCreated")) = False Then typCustomerOrderBulkSlip.DateCreated =
                            CDate(.Item("DateCreated"))
                        If IsDBNull(.Item("LastUpdated")) = False Then typCustomerOrderBulkSlip.LastUpdated =
                            CDate(.Item("LastUpdated"))
                        typCustomerOrderBulkSlip.LastUserID = CLng(.Item("LastUserID"))
                        typCustomerOrderBulkSlip.AssignedToID = CLng(.Item("AssignedToID"))
                        typCustomerOrderBulkSlip.WarehouseID = CLng(.Item("WarehouseID"))
                        typCustomerOrderBulkSlip.PrincipalID = CLng(.Item("PrincipalID"))
                        typCustomerOrderBulkSlip.ReceiverID = CLng(.Item("ReceiverID"))
                        typCustomerOrderBulkSlip.ManifestID = CLng(.Item("ManifestID"))
                        typCustomerOrderBulkSlip.PrintNeededFlag = CType(.Item("PrintNeededFlag"), YesNoType)
                        typCustomerOrderBulkSlip.ManifestCounter = CInt(.Item("ManifestCounter"))
                        ' LabelsVerifiedFlag is read here, but the insert and update builders do
                        ' not write it; after an insert it is left to the table.
                        typCustomerOrderBulkSlip.LabelsVerifiedFlag = CType(.Item("LabelsVerifiedFlag"), YesNoType)
                        typCustomerOrderBulkSlip.PrintAscendingFlag = CType(.Item("PrintAscendingFlag"), YesNoType)
                        typCustomerOrderBulkSlip.ShortPickFlag = CType(.Item("ShortPickFlag"), YesNoType)
                        typCustomerOrderBulkSlip.ShortLabelVerifyFlag = CType(.Item("ShortLabelVerifyFlag"), YesNoType)
                        typCustomerOrderBulkSlip.ManualLabelVerifyFlag = CType(.Item("ManualLabelVerifyFlag"),
                            YesNoType)
                    End With

                Case TrueFalseErrorType.Error
                    ' Reports the connector's stored exception, since a database error here is not
                    ' raised as a .NET exception.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name,
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderBulkSlip
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Builds the full UPDATE for the slip's ID and runs it; returns True only when ExecSQL
    ''' succeeds, reporting the connector error otherwise.
    ''' </summary>
    Public Shared Function UpdateCustomerOrderBulkSlip(ByVal typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip,
            ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_Update_CustomerOrderBulkSlip(typCustomerOrderBulkSlip, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts a new slip with a generated slip number and writes the new identity back into
    ''' typCustomerOrderBulkSlip.ID on success.
    ''' </summary>
    Public Shared Function InsertCustomerOrderBulkSlip(ByVal typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip,
            ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False
        Dim sSQL As String = ""

        Try
            ' A slip without a status is refused before any SQL runs, with the
            ' "clsCustomerOrderBulkSlip" message shown.
            If typCustomerOrderBulkSlip.StatusID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip", MsgBoxStyle.Exclamation)
                Return False
            End If

            sSQL = ""
            ' The batch first declares @OrderNo and fills it from the SQL expression returned by
            ' GenerateNumber, so the INSERT that follows can use @OrderNo as the SlipNumber value;
            ' any SlipNumber already on the object is ignored.
            sSQL += "DECLARE @OrderNo as nvarchar(20)" & vbCrLf
            sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "CUSTOMER_ORDER_BULK_SLIP") & ")" & vbCrLf

            ' Appended to the same batch so @OrderNo is still in scope when the INSERT runs.
            sSQL &= GetSQL_Insert_CustomerOrderBulkSlip(typCustomerOrderBulkSlip, typConnection)

            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Identity is read straight after the insert batch so it belongs to the row just
            ' added.
            If bSuccess = True Then typCustomerOrderBulkSlip.ID = typConnection.dbcConnector.Identity
            ' When the new slip belongs to a manifest, that manifest's LabelsVerifiedFlag is reset
            ' to 0; the result of this second statement does not affect bSuccess, which reflects
            ' only the insert.
            If bSuccess = True And typCustomerOrderBulkSlip.ManifestID > 0 Then
                sSQL = "UPDATE TMS_Manifest SET LabelsVerifiedFlag = 0 WHERE ID = " & typCustomerOrderBulkSlip.ManifestID
                typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes the slip row by ID. A failed ExecSQL only yields False here without calling
    ''' Err_Handler, and an exception leaves bSuccess at its default False.
    ''' </summary>
    Public Shared Function DeleteCustomerOrderBulkSlip(ByVal lCustomerOrderBulkSlipID As Long,
            ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = GetSQL_Delete_CustomerOrderBulkSlip(lCustomerOrderBulkSlipID, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

#End Region

    ''' <summary>
    ''' Returns a picked bulk slip to the ConsignmentPrepared status and detaches every customer
    ''' order from it; returns False with a message when the slip is still assigned or not in the
    ''' Picked status.
    ''' </summary>
    Public Shared Function CancelCustomerOrderBulkPickSlip(ByVal lBulkPickSlipID As Long,
            ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' Loads the slip fresh so the checks below use the stored assignment and status; an
            ' unknown ID gives a default object whose StatusID does not match Picked.
            Dim typBulkSlip As cls_CustomerOrderBulkSlip = GetCustomerOrderBulkSlip(lBulkPickSlipID, typConnection)

            ' A slip assigned to a user cannot be cancelled; the message names the slip number and
            ' that user's Username.
            If typBulkSlip.AssignedToID > 0 Then
                Dim typAssigned As cls_User = clsUser.GetUser(typBulkSlip.AssignedToID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip_1", MsgBoxStyle.Exclamation,
                    typBulkSlip.SlipNumber, typAssigned.Username)
                Return False
            End If
            ' The Picked status ID is resolved through clsParamVar from the
            ' CUSTOMER_ORDER_PHYSICAL_STATUS group, so the comparison uses the database ID, not
            ' the enum value itself.
            If typBulkSlip.StatusID <> clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS",
                    cls_CustomerOrder.OrderStatusEnum.Picked) Then
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip_2", MsgBoxStyle.Exclamation,
                    typBulkSlip.SlipNumber)
                Return False
            End If

            ' Two statements go into one batch: the slip's status change and the clearing of
            ' BulkPickSlipID on all orders that point at it.
            sSQL = "UPDATE CustomerOrderBulkSlip SET StatusID = " & clsParamVar.GetID(typConnection,
                "CUSTOMER_ORDER_PHYSICAL_STATUS", cls_CustomerOrder.OrderStatusEnum.ConsignmentPrepared)
            sSQL &= ", LastUpdated = GetDate() "
            sSQL &= " WHERE ID = " & lBulkPickSlipID & vbCrLf

            sSQL &= " UPDATE CustomerOrder SET BulkPickSlipID = 0, LastUpdated = GetDate() "
            sSQL &= " FROM CustomerOrder "
            sSQL &= " WHERE BulkPickSlipID = " & lBulkPickSlipID

            ' CompleteTransaction runs the batch, so the slip status change and the order release
            ' happen together.
            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the slip's assignment, but only when lAssignedUserID matches the user currently
    ''' assigned.
    ''' </summary>
    Public Shared Function UnAssignBulkPick(
            ByVal lBulkPickSlipID As Long,
            ByVal lAssignedUserID As Long,
            ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim typBulkSlip As cls_CustomerOrderBulkSlip = GetCustomerOrderBulkSlip(lBulkPickSlipID, typConnection)

            ' For example, with the slip assigned to user 7 and lAssignedUserID 9, user 7's name
            ' is shown in the "clsCustomerOrderBulkSlip_3" message and False is returned; passing
            ' 0 for an unassigned slip passes this check.
            If typBulkSlip.AssignedToID <> lAssignedUserID Then
                Dim typAssigned As cls_User = clsUser.GetUser(typBulkSlip.AssignedToID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip_3", MsgBoxStyle.Exclamation,
                    typBulkSlip.SlipNumber, typAssigned.Username)
                Return False
            End If

            ' update bulk slip unassign
            sSQL = "UPDATE CustomerOrderBulkSlip SET AssignedToID = 0, LastUpdated = GetDate()" &
                   " WHERE ID = " & lBulkPickSlipID & vbCrLf

            ' Only AssignedToID and LastUpdated change; status and order links are left as they
            ' are.
            Return typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, since both the guard and the update return earlier.
        Return False
    End Function

    Public Shared Function GetSQL_Insert_CustomerOrderBulkSlip(
            ByVal typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip,
            ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typCustomerOrderBulkSlip
                ' The column list and the VALUES list below must stay in the same order;
                ' LabelsVerifiedFlag is in neither.
                sSQL = " INSERT INTO [CustomerOrderBulkSlip] "
                sSQL &= " ( "
                sSQL &= "  [SlipNumber] "
                sSQL &= ", [OrderDate] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [DateRequired] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [AssignedToID] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [PrincipalID] "
                sSQL &= ", [ReceiverID] "
                sSQL &= ", [ManifestID] "
                sSQL &= ", [PrintNeededFlag] "
                sSQL &= ", [ManifestCounter] "
                sSQL &= ", [PrintAscendingFlag] "
                sSQL &= ", [ShortPickFlag] "
                sSQL &= ", [ShortLabelVerifyFlag] "
                sSQL &= ", [ManualLabelVerifyFlag] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  @OrderNo "
                ' Dates go through Date2SQL to become SQL literals, while IDs, counters and the
                ' flag enums are appended as numbers.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                sSQL &= ", " & .StatusID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateRequired)
                ' DateCreated and LastUpdated both take the server time, so values on the object
                ' for these fields are not used.
                sSQL &= ", getdate() "
                sSQL &= ", getdate() "
                sSQL &= ", " & .LastUserID
                sSQL &= ", " & .AssignedToID
                sSQL &= ", " & .WarehouseID
                sSQL &= ", " & .PrincipalID
                sSQL &= ", " & .ReceiverID
                sSQL &= ", " & .ManifestID
                sSQL &= ", " & .PrintNeededFlag
                sSQL &= ", " & .ManifestCounter
                sSQL &= ", " & .PrintAscendingFlag
                sSQL &= ", " & .ShortPickFlag
                sSQL &= ", " & .ShortLabelVerifyFlag
                sSQL &= ", " & .ManualLabelVerifyFlag
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every editable column for the row matching .ID; SlipNumber
    ''' and DateCreated are not touched, so they keep their values from the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderBulkSlip(ByVal typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip,
            ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typCustomerOrderBulkSlip
                sSQL = " UPDATE [CustomerOrderBulkSlip] "
                sSQL &= " SET "
                sSQL &= "  [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [DateRequired] = " & typConnection.dbcConnector.Date2SQL(.DateRequired)
                ' LastUpdated is stamped with the server time on every update.
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [AssignedToID] = " & .AssignedToID
                sSQL &= ", [WarehouseID] = " & .WarehouseID
                sSQL &= ", [PrincipalID] = " & .PrincipalID
                sSQL &= ", [ReceiverID] = " & .ReceiverID
                sSQL &= ", [ManifestID] = " & .ManifestID
                sSQL &= ", [PrintNeededFlag] = " & .PrintNeededFlag
                sSQL &= ", [ManifestCounter] = " & .ManifestCounter
                sSQL &= ", [PrintAscendingFlag] = " & .PrintAscendingFlag
                sSQL &= ", [ShortPickFlag] = " & .ShortPickFlag
                sSQL &= ", [ShortLabelVerifyFlag] = " & .ShortLabelVerifyFlag
                sSQL &= ", [ManualLabelVerifyFlag] = " & .ManualLabelVerifyFlag
                sSQL &= " WHERE "
                ' With .ID at its default 0, the WHERE matches no row and the statement changes
                ' nothing.
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID


            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a single-row DELETE keyed on the slip ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CustomerOrderBulkSlip(
            ByVal lCustomerOrderBulkSlipID As Long,
            ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [CustomerOrderBulkSlip] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lCustomerOrderBulkSlipID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT of every column that Populate_CustomerOrderBulkSlip reads; removing one
    ''' here makes Populate throw when it reads that column.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderBulkSlip(ByVal typConnection As IConnectionVars,
            Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [SlipNumber] "
            sSQL &= ", [OrderDate] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [DateRequired] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [AssignedToID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [PrincipalID] "
            sSQL &= ", [ReceiverID] "
            sSQL &= ", [ManifestID] "
            sSQL &= ", [PrintNeededFlag] "
            sSQL &= ", [ManifestCounter] "
            sSQL &= ", [LabelsVerifiedFlag] "
            sSQL &= ", [PrintAscendingFlag] "
            sSQL &= ", [ShortPickFlag] "
            sSQL &= ", [ShortLabelVerifyFlag] "
            sSQL &= ", [ManualLabelVerifyFlag] "
            sSQL &= " FROM [CustomerOrderBulkSlip] "
            ' sCondition is appended as-is, so callers pass a full clause with its own keyword and
            ' leading space, such as " WHERE [ID] = 5"; an empty string selects all slips.
            sSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Wraps the clause-based overload with a WHERE on ID.
    ''' </summary>
    Public Shared Function GetCustomerOrderBulkSlip(ByVal lCustomerOrderBulkSlipID As Long,
            ByVal typConnection As IConnectionVars) As cls_CustomerOrderBulkSlip

        Dim typCustomerOrderBulkSlip As New cls_CustomerOrderBulkSlip

        Try
            typCustomerOrderBulkSlip = GetCustomerOrderBulkSlip(" WHERE [ID] = " & lCustomerOrderBulkSlipID,
                typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderBulkSlip
    End Function

    ''' <summary>
    ''' Only the first row of the result is turned into an object, so a clause matching several
    ''' slips silently returns the first one.
    ''' </summary>
    Public Shared Function GetCustomerOrderBulkSlip(ByVal sSearchClause As String,
            ByVal typConnection As IConnectionVars) As cls_CustomerOrderBulkSlip

        Dim typCustomerOrderBulkSlip As New cls_CustomerOrderBulkSlip

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CustomerOrderBulkSlip(typConnection, sSearchClause)
            typCustomerOrderBulkSlip = Populate_CustomerOrderBulkSlip(typConnection.dbcConnector.GetDataSet(sSQL),
                typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderBulkSlip
    End Function



    ''' <summary>
    ''' Returns one object per matching row in result order; an empty result gives an empty list,
    ''' and a database error is reported and also gives an empty list.
    ''' </summary>
    Public Shared Function GetBulkSlipList(ByVal sSearchClause As String, ByVal bHeaderOnly As Boolean,
            ByVal typConnection As IConnectionVars) As List(Of cls_CustomerOrderBulkSlip)

        Dim lstSlips As New List(Of cls_CustomerOrderBulkSlip)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CustomerOrderBulkSlip(typConnection, sSearchClause)
            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name,
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Each pass hands Populate the same dataset with a different row index, so the
                    ' dataset is fetched only once.
                    For lRowCount As Integer = 0 To dsDataset.Tables(0).Rows.Count - 1
                        Dim tyBulkSlip As cls_CustomerOrderBulkSlip = Populate_CustomerOrderBulkSlip(dsDataset,
                            typConnection, lRowCount)
                        lstSlips.Add(tyBulkSlip)
                    Next

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstSlips
    End Function

    ''' <summary>
    ''' Non-silent form: the user is asked about any locked orders, and the locked-order text is
    ''' kept in a local that is thrown away.
    ''' </summary>
    Public Shared Function CheckBulkSlipOrders(ByVal lstOrders As List(Of Long), ByVal typConnection As IConnectionVars) _
        As Boolean

        Try
            Dim bSilent As Boolean = False
            Dim sLockedOrders As String = ""
            Return CheckBulkSlipOrders_Process(lstOrders, typConnection, bSilent, sLockedOrders)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Lets the caller choose silent mode and receive the locked-order text through sLockedOrders.
    ''' </summary>
    Public Shared Function CheckBulkSlipOrders(ByVal lstOrders As List(Of Long), ByVal typConnection As IConnectionVars,
            ByVal bSilent As Boolean, ByRef sLockedOrders As String) As Boolean
        Try
            Return CheckBulkSlipOrders_Process(lstOrders, typConnection, bSilent, sLockedOrders)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Checks each order ID for a customer order header lock. With none locked it returns True. In
    ''' silent mode it returns False with the alert text in sLockedOrders. Otherwise it asks the
    ''' user and, on Yes, removes the locked IDs from lstOrders and returns True; on No it returns
    ''' False with the list unchanged.
    ''' </summary>
    Public Shared Function CheckBulkSlipOrders_Process(ByVal lstOrders As List(Of Long),
            ByVal typConnection As IConnectionVars, ByVal bSilent As Boolean, ByRef sLockedOrders As String) As Boolean

        Try
            '   make sure none of the orders in the bulk slip are locked
            Dim lLockTypeID As Long
            Dim sLockedByUser As String = ""
            Dim typOrder As New clsCustomerOrder
            Dim sOrderNo As String = ""
            Dim sbAlert As New System.Text.StringBuilder
            Dim lstRemove As New List(Of Long)

            ' The lock type ID is looked up from the RECORD_LOCK_TYPE parameter group using the
            ' CustomerOrderHeader enum value as its group number.
            lLockTypeID = CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                    SearchParam_Types.GroupNumber, CStr(clsRecordLock.RecordLockTypeEnum.CustomerOrderHeader),
                    SearchParam_SortByTypes.SortByDescription))
            ' Lock group header

            For Each lProcessID As Long In lstOrders
                ' Any result other than False, including an error result, counts as locked.
                If clsRecordLock.CheckLock(lLockTypeID, lProcessID, False, typConnection, sLockedByUser, "",
                        0) <> TrueFalseErrorType.False Then
                    ' Gets the order number for the alert line through the customer order's own
                    ' GetDetails lookup by ID.
                    typOrder.GetDetails(lProcessID, sOrderNo, "", "", "", eSearchField.ID,
                        CType(typConnection.chlHandler, Handler))
                    sbAlert.AppendLine(typConnection.chlHandler.GetMLMessage("stdLockedBy", sOrderNo, sLockedByUser))
                    ' The IDs are gathered separately because lstOrders cannot be changed while
                    ' the For Each is walking it.
                    lstRemove.Add(lProcessID)
                End If
            Next
            If sbAlert.Length > 0 Then
                If bSilent Then
                    sLockedOrders = sbAlert.ToString
                    Return False
                End If
                ' The result is assigned to the function name, so a Yes answer makes the function
                ' return True and a No answer makes it return False.
                CheckBulkSlipOrders_Process =
                    typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip_4", MsgBoxStyle.Question Or MsgBoxStyle.YesNo,
                        sbAlert.ToString) = MsgBoxResult.Yes

                If CheckBulkSlipOrders_Process Then
                    For Each lProcessID As Long In lstRemove
                        ' lstOrders is the caller's list object, so the removal is seen by the
                        ' caller.
                        lstOrders.Remove(lProcessID)
                    Next
                End If

            Else
                Return True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns the rows of the stored grid query 'grdCustmerOrderPickPrompt' for the given orders;
    ''' an empty list or an empty stored query gives Nothing.
    ''' </summary>
    Public Shared Function FindInsufficientStock(ByVal lstOrders As List(Of Long), ByVal typConnection As IConnectionVars) _
        As DataView


        Dim dvStock As DataView = Nothing
        Try
            Dim sSQL As New System.Text.StringBuilder
            Dim sbOrders As New System.Text.StringBuilder
            Dim typSQL As cls_SQLStatements
            If lstOrders.Count = 0 Then
                Return dvStock
            End If
            ' Builds a comma-separated ID list; for example, {12, 15, 40} becomes "12, 15, 40" for
            ' the IN-style placeholder.
            For Each lID As Long In lstOrders
                If sbOrders.Length > 0 Then
                    sbOrders.Append(", ")
                End If
                sbOrders.Append(lID)
            Next
            typSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdCustmerOrderPickPrompt'", typConnection)
            If typSQL.SQL_Statement = "" Then
                Return Nothing
            End If
            sSQL.Append(typSQL.SQL_Statement)
            ' The stored SQL carries %LangID% and %CustomerOrderIDs% placeholders, which are
            ' replaced with the current language ID and the joined order IDs.
            sSQL.Replace("%LangID%", CStr(typConnection.chlHandler.Language.CurrentLanguageID))
            sSQL.Replace("%CustomerOrderIDs%", sbOrders.ToString)
            dvStock = typConnection.dbcConnector.GetDataView(sSQL.ToString)
            ' A missing view or table is reported, but whatever GetDataView returned is still
            ' passed back, so callers must check for Nothing.
            If dvStock Is Nothing OrElse dvStock.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvStock
    End Function
#Region "Generic Search Function"

    ''' <summary>
    ''' Resolves a slip by ID or by SlipNumber and, on a unique match, fills lID and sCode and
    ''' clears sDescription. Non-ID searches wrap the query in TOP 2 so that an ambiguous code can
    ''' be detected without reading every match.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
            sSearch1 As String, sSearch2 As String, eSearch As eSearchField,
            chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet

            ' The outer SELECT TOP 2 is opened only for non-ID searches; the inner query is closed
            ' and aliased further down.
            If eSearch <> eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [SlipNumber] "
            sSQL &= ", [PrincipalID] "
            sSQL &= " FROM "
            sSQL &= "   [CustomerOrderBulkSlip] "

            If eSearch = eSearchField.ID Then
                sSQL &= "WHERE [ID] = " & lID
            Else
                sSQL &= " ) As [CustomerOrderBulkSlip] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " [SlipNumber] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    ' Only eSearchField.Code is supported besides ID; any other field returns
                    ' False without querying.
                    Case Else
                        Return False
                End Select

                'Search filter
                If Val(sSearch2) > 0 Then
                    sSQL &= " AND PrincipalID = " & CLng(Val(sSearch2))
                End If
            End If

            ' This method uses chlHandler.DatabaseObject rather than an IConnectionVars
            ' connection.
            dsData = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name,
                        chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the code matched more than one slip, which counts as no unique
                    ' match.
                    If dsData.Tables(0).Rows.Count > 1 Then Return False
                    sCode = CStr(dsData.Tables(0).Rows(0).Item("SlipNumber"))
                    sDescription = ""
                    lID = CLng(dsData.Tables(0).Rows(0).Item("ID"))
                    Return True

            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Prints customer order labels for the consignments of every order on the bulk slip that is
    ''' not yet ConsignmentPrepared, in the slip manifest's order; nothing is printed when no such
    ''' order has a consignment.
    ''' </summary>
    Public Shared Sub PrintConsignmentLabels(ByVal lBulkPickingSlipID As Long, ByVal typConnection As IConnectionVars,
            ByVal pstSettings As Printing.PrinterSettings)
        Try
            Dim sSQL As String = ""
            Dim dsOrders As DataSet
            Dim lstConsignments As New List(Of Long)
            Dim lstOrders As New List(Of Long)
            Dim rptConsLabels As clsLANTAVIAForms

            ' The slip is loaded only for its ManifestID, which the OrderPosition subquery uses.
            Dim typBulkPick As cls_CustomerOrderBulkSlip = GetCustomerOrderBulkSlip(lBulkPickingSlipID, typConnection)

            '   get consignments related to bulk pick
            sSQL &= " SELECT * FROM ( "
            sSQL &= "SELECT CustomerOrder.ID, CustomerOrder.OrderNo + CustomerOrder.BackOrderNo AS OrderNo" & vbCrLf
            ' For each order, ConsignmentID is the consignment of the first consignment line
            ' linked through TMS_CNItemLine to any of the order's lines, or the order's own
            ' ConsignmentID when no such link exists.
            sSQL &= ", ISNULL((SELECT TOP 1 TMS_ConsignmentLine.ConsignmentID FROM TMS_CNItemLine " & vbCrLf
            sSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbCrLf
            sSQL &= " WHERE TMS_CNItemLine.CustomerOrderLineID IN" &
                    "(SELECT ID FROM CustomerOrderLine WHERE CustomerOrderID = CustomerOrder.ID)) " & vbCrLf
            sSQL &= " , CustomerOrder.ConsignmentID  ) AS ConsignmentID " & vbCrLf
            ' OrderPosition is the lowest manifest position of the order's header consignment on
            ' this slip's manifest, and it drives the print order.
            sSQL &= " ,(SELECT min(orderposition) from TMS_ManifestLine WHERE ManifestID = " & typBulkPick.ManifestID &
                    " AND ConsignmentID=TMS_Consignment.ID group by ConsignmentID) as OrderPosition"

            sSQL &= " FROM CustomerOrder "
            sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = CustomerOrder.ConsignmentID "
            sSQL &= " WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickingSlipID
            sSQL &= " AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection,
                "CUSTOMER_ORDER_PHYSICAL_STATUS", cls_CustomerOrder.OrderStatusEnum.ConsignmentPrepared)
            ' If both sources are NULL the comparison with 0 is unknown and the row is dropped,
            ' just like a ConsignmentID of 0; in SQL Server, orders without a position sort first.
            sSQL &= " ) AS Lines where ConsignmentID <> 0 "
            sSQL &= " Order By OrderPosition "

            dsOrders = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsOrders)
                Case TrueFalseErrorType.True
                    Return
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name,
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return
                Case TrueFalseErrorType.False
                    ' lstConsignments and lstOrders are filled in step, so index i in one belongs
                    ' to index i in the other, and a consignment shared by several orders appears
                    ' more than once.
                    For Each drRow As DataRow In dsOrders.Tables(0).Rows
                        lstConsignments.Add(CLng(drRow.Item("ConsignmentID")))
                        lstOrders.Add(CLng(drRow.Item("ID")))
                    Next
            End Select
            ' The label report is created only after the list is built; the empty and error cases
            ' have already returned.
            rptConsLabels =
                New clsLANTAVIAForms(typConnection,
                                enumLANTAVIAFormsReportItem.CustomerOrderLabel,
                                enumLANTAVIAFormsOutputDestination.Printer)
            ' The Finally makes sure the report is disposed even if setting criteria or printing
            ' throws; the outer catch then reports the exception.
            Try
                ' Both the Criteria entries and SetLegacyArguments receive the consignment list,
                ' along with the printer settings.
                rptConsLabels.Criteria("ConsignmentID") = lstConsignments
                rptConsLabels.Criteria("IsPickedStock") = 1
                rptConsLabels.Criteria("CustomerOrderID") = lstOrders
                rptConsLabels.SetLegacyArguments(lstConsignments, pstSettings)
                rptConsLabels.PrinterSettings = pstSettings
                rptConsLabels.Print()
            Finally
                rptConsLabels.Dispose()
            End Try
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
