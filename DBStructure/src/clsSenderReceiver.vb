' Builds and runs the SQL that reads and stores SenderReceiver rows, which are looked up per
' debtor or per creditor through DebtorID and CreditorID. The GetSQL_ functions only return text.
' Populate_SenderReceiver and the GetSenderReceiver overloads turn a query result into an entity
' and attach its address, telephones and emails. InsertSenderReceiver and UpdateSenderReceiver
' save the address first, then send SQL batches for the row, emails, telephones and delivery
' charge accounts, and then save depots, multilingual text and notification events, all in one
' transaction that they open and commit themselves unless the caller already holds one.
' Throughout, the Boolean named bError holds success, so True means the last step worked.
Imports System.Data.OleDb
Imports System.Text
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Every member is Shared except GetDetails, which is the instance method that AdvancedTextBox
''' calls through iGetDetails; it gets only a Handler, so it reaches the database through
''' chlHandler.DatabaseObject rather than an IConnectionVars.
''' </summary>
Public Class clsSenderReceiver
    Implements AdvancedTextBox.iGetDetails

#Region "--- SQL ---"
    ''' <summary>
    ''' Used by UpdateSenderReceiver when the current language is not the default and display-only
    ''' multilingual mode is off. It leaves out Code, Name, ContactPerson, Notes and UserDef1 to
    ''' UserDef4, the same columns GetSQL_SenderReceiver reads through GenerateMLFieldStatement, so
    ''' the base row keeps its stored text while clsSenderReceiver_ML writes the translated values.
    ''' </summary>
    Public Shared Function GetSQL_Update_SenderReceiver_NonML(typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSenderReceiver
                sSQL = " UPDATE [SenderReceiver] "
                sSQL += " SET "
                sSQL += "  [AddressID] = " & .AddressID
                sSQL += ", [PickupDeliveryAreaID] = " & .PickupDeliveryAreaID
                sSQL += ", [Active] = " & .Active
                sSQL += ", [DebtorID] = " & .DebtorID
                sSQL += ", [CreditorID] = " & .CreditorID
                sSQL += ", [DebtorDefault] = " & .DebtorDefault
                sSQL += ", [CreditorDefault] = " & .CreditorDefault
                ' DateCreated is written back from the entity on every update, so an entity that
                ' was not loaded through Populate_SenderReceiver can overwrite the stored creation
                ' date.
                sSQL += ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL += ", [CreatedByID] = " & .CreatedByID
                ' The audit fields come from the server clock and from the handler's logged-in
                ' user, not from the entity's LastUpdated and UpdatedByID.
                sSQL += ", [LastUpdated] = GETDATE() "
                sSQL += ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL += ", [SalesmanID] = " & .SalesmanID
                sSQL += ", [SalesAreaID] = " & .SalesAreaID
                sSQL += ", [DealerID] = " & .DealerID
                sSQL += ", [DeliveryRunID] = " & .DeliveryRunID
                sSQL += ", [DropSequence] = " & .DropSequence
                sSQL += ", [ChargeZoneID] = " & .ChargeZoneID
                sSQL += ", [FreightTypeID] = " & .FreightTypeID
                sSQL += ", [PreDeliveryConfirmation] = " & .PreDeliveryConfirmation
                sSQL += ", [SalesWarehouseID] = " & .SalesWarehouseID
                sSQL += ", [MergeBackOrdersFlag] = " & .MergeBackOrdersFlag
                sSQL += ", [SubContractorChargeAccountID] = " & .SubcontractorChargeAccountID
                sSQL += ", [SubContractorCalculationAccountID] = " & .SubContractorCalculationAccountID
                sSQL += ", [SenderReceiverGroupID] = " & .SenderReceiverGroupID
                sSQL += ", [DirectDeliveryFlag] = " & .DirectDeliveryFlag
                sSQL += ", [ConsignmentPickupOptionID] = " & .ConsignmentPickupOptionID
                sSQL += ", [VendorNumber] = " & typConnection.dbcConnector.Str2SQL(.VendorNumber)
                sSQL += ", [ExciseDoesNotApply] = " & .ExciseDoesNotApply
                sSQL += ", [SpecialInstructions] = " & typConnection.dbcConnector.Str2SQL(.SpecialInstructions)
                sSQL += ", [HandUnloadFlag] = " & .HandUnloadFlag
                sSQL += ", [TailLiftFlag] = " & .TailLiftFlag
                sSQL += ", [DangerousGoodsFlag] = " & .DangerousGoodsFlag
                sSQL += ", [DefaultFileLocation] = " & typConnection.dbcConnector.Str2SQL(.DefaultFileLocation)


                ' Only the row with the entity's ID is matched; an entity with ID 0 produces an
                ' UPDATE that can only match a row whose ID is 0.
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' On any exception the partly built text is discarded and replaced by a call to the
            ' LogCriticalError procedure named after this method, so the returned string is still
            ' executable SQL when the caller runs it in a batch.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Full update used when MultiLingualDisplayOnly is set or the current language is the default
    ''' one; it writes the multilingual text columns straight into the base row alongside every
    ''' other column.
    ''' </summary>
    Public Shared Function GetSQL_Update_SenderReceiver(typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSenderReceiver
                sSQL = " UPDATE [SenderReceiver] "
                sSQL += " SET "
                ' Text columns go through Str2SQL, while numeric IDs and flags are concatenated as
                ' they stand, which is why they must already hold numbers.
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", [Active] = " & .Active
                sSQL += ", [AddressID] = " & .AddressID
                sSQL += ", [DebtorID] = " & .DebtorID
                sSQL += ", [CreditorID] = " & .CreditorID
                sSQL += ", [PickupDeliveryAreaID] = " & .PickupDeliveryAreaID
                sSQL += ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL += ", [CreatedByID] = " & .CreatedByID
                sSQL += ", [LastUpdated] = GETDATE() "
                sSQL += ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL += ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", [DebtorDefault] = " & .DebtorDefault
                sSQL += ", [CreditorDefault] = " & .CreditorDefault
                sSQL += ", [SalesmanID] = " & .SalesmanID
                sSQL += ", [SalesAreaID] = " & .SalesAreaID
                sSQL += ", [DealerID] = " & .DealerID
                sSQL += ", [DeliveryRunID] = " & .DeliveryRunID
                sSQL += ", [DropSequence] = " & .DropSequence
                sSQL += ", [ChargeZoneID] = " & .ChargeZoneID
                sSQL += ", [FreightTypeID] = " & .FreightTypeID
                sSQL += ", [PreDeliveryConfirmation] = " & .PreDeliveryConfirmation
                sSQL += ", [SalesWarehouseID] = " & .SalesWarehouseID
                sSQL += ", [MergeBackOrdersFlag] = " & .MergeBackOrdersFlag
                sSQL += ", [SubContractorChargeAccountID] = " & .SubcontractorChargeAccountID
                sSQL += ", [SubContractorCalculationAccountID] = " & .SubContractorCalculationAccountID
                sSQL += ", [SenderReceiverGroupID] = " & .SenderReceiverGroupID
                sSQL += ", [DirectDeliveryFlag] = " & .DirectDeliveryFlag
                sSQL += ", [ConsignmentPickupOptionID] = " & .ConsignmentPickupOptionID
                sSQL += ", [VendorNumber] = " & typConnection.dbcConnector.Str2SQL(.VendorNumber)
                sSQL += ", [ExciseDoesNotApply] = " & .ExciseDoesNotApply
                sSQL += ", [SpecialInstructions] = " & typConnection.dbcConnector.Str2SQL(.SpecialInstructions)
                sSQL += ", [HandUnloadFlag] = " & .HandUnloadFlag
                sSQL += ", [TailLiftFlag] = " & .TailLiftFlag
                sSQL += ", [DangerousGoodsFlag] = " & .DangerousGoodsFlag
                sSQL += ", [DefaultFileLocation] = " & typConnection.dbcConnector.Str2SQL(.DefaultFileLocation)

                ' Unlike the other fragments, nothing follows this WHERE clause, so
                ' UpdateSenderReceiver appends the next batch part directly after the ID digits.
                sSQL += " WHERE [ID] = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order, with 39 entries each;
    ''' adding a field means adding it at the matching position in both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SenderReceiver(typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSenderReceiver
                sSQL = " INSERT INTO [SenderReceiver] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Name] "
                sSQL += ", [ContactPerson] "
                sSQL += ", [Notes] "
                sSQL += ", [Active] "
                sSQL += ", [AddressID] "
                sSQL += ", [DebtorID] "
                sSQL += ", [CreditorID] "
                sSQL += ", [PickupDeliveryAreaID] "
                sSQL += ", [DateCreated] "
                sSQL += ", [CreatedByID] "
                sSQL += ", [UserDef1] "
                sSQL += ", [UserDef2] "
                sSQL += ", [UserDef3] "
                sSQL += ", [UserDef4] "
                sSQL += ", [DebtorDefault] "
                sSQL += ", [CreditorDefault] "
                sSQL += ", [SalesmanID] "
                sSQL += ", [SalesAreaID] "
                sSQL += ", [DealerID] "
                sSQL += ", [DeliveryRunID] "
                sSQL += ", [DropSequence] "
                sSQL += ", [ChargeZoneID] "
                sSQL += ", [FreightTypeID] "
                sSQL += ", [PreDeliveryConfirmation] "
                sSQL += ", [SalesWarehouseID] "
                sSQL += ", [MergeBackOrdersFlag] "
                sSQL += ", [SubcontractorChargeAccountID] "
                sSQL += ", [SubcontractorCalculationAccountID] "
                sSQL += ", [SenderReceiverGroupID] "
                sSQL += ", [DirectDeliveryFlag] "
                sSQL += ", [ConsignmentPickupOptionID] "
                sSQL += ", [VendorNumber] "
                sSQL += ", [ExciseDoesNotApply] "
                sSQL += ", [SpecialInstructions] "
                sSQL += ", [HandUnloadFlag] "
                sSQL += ", [TailLiftFlag] "
                sSQL += ", [DangerousGoodsFlag] "
                sSQL += ", [DefaultFileLocation] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' The position of each value must match the column list above: Code is first,
                ' DateCreated is tenth and CreatedByID is eleventh.
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & .Active
                sSQL += ", " & .AddressID
                sSQL += ", " & .DebtorID
                sSQL += ", " & .CreditorID
                sSQL += ", " & .PickupDeliveryAreaID
                ' The creation date and creator are taken from the server clock and the logged-in
                ' user, ignoring DateCreated and CreatedByID on the entity; LastUpdated and
                ' UpdatedByID are not set by the insert.
                sSQL += ", GETDATE() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", " & .DebtorDefault
                sSQL += ", " & .CreditorDefault
                sSQL += ", " & .SalesmanID
                sSQL += ", " & .SalesAreaID
                sSQL += ", " & .DealerID
                sSQL += ", " & .DeliveryRunID
                sSQL += ", " & .DropSequence
                sSQL += ", " & .ChargeZoneID
                sSQL += ", " & .FreightTypeID
                sSQL += ", " & .PreDeliveryConfirmation
                sSQL += ", " & .SalesWarehouseID
                sSQL += ", " & .MergeBackOrdersFlag
                sSQL += ", " & .SubcontractorChargeAccountID
                sSQL += ", " & .SubContractorCalculationAccountID
                sSQL += ", " & .SenderReceiverGroupID
                sSQL += ", " & .DirectDeliveryFlag
                sSQL += ", " & .ConsignmentPickupOptionID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.VendorNumber)
                sSQL += ", " & .ExciseDoesNotApply
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SpecialInstructions)
                sSQL += ", " & .HandUnloadFlag
                sSQL += ", " & .TailLiftFlag
                sSQL += ", " & .DangerousGoodsFlag
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DefaultFileLocation)

                ' The statement is not terminated here; InsertSenderReceiver follows it with a
                ' line that captures @@IDENTITY into @SenderReceiverID.
                sSQL += " ) "

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Deletes by ID only and touches no other table; with an entity whose ID is 0 the statement
    ''' matches only a row whose ID is 0.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SenderReceiver(typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [SenderReceiver] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typSenderReceiver.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended raw after the derived table, so it must start with WHERE (or be empty
    ''' to return every row) and may name the resolved columns, such as Code, without a table
    ''' prefix. IsExist_SenderReceiver, GetSenderReceiver and GetDefaultSenderReceiverID all build
    ''' on this query.
    ''' </summary>
    Public Shared Function GetSQL_SenderReceiver(ByVal sCondition As String, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The outer SELECT wraps the joined query as a derived table named [SenderReceiver],
            ' so a condition on Code or Name filters on the language-resolved value rather than on
            ' the base column.
            sSQL = " SELECT * FROM ("
            sSQL += " SELECT "
            sSQL += "  [SenderReceiver].[ID] "
            ' No comma is added after the ML fragments, so the SQL is valid only while each
            ' generated fragment carries its own trailing separator; the literal columns after
            ' them start without a comma.
            sSQL += ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("Name", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("ContactPerson", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("Notes", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += "  [DebtorID] "
            sSQL += ", [CreditorID] "
            sSQL += ", [AddressID] "
            sSQL += ", [PickupDeliveryAreaID] "
            sSQL += ", [DateCreated] "
            sSQL += ", [CreatedByID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [UpdatedByID] "
            sSQL += ", " & typConnection.chlHandler.GenerateMLFieldStatement("UserDef1", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("UserDef2", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("UserDef3", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("UserDef4", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += "  [Active] "
            sSQL += ", [DebtorDefault] "
            sSQL += ", [CreditorDefault] "
            sSQL += ", [SalesManID] "
            sSQL += ", [SalesAreaID] "
            sSQL += ", [DealerID] "
            sSQL += ", [DeliveryRunID] "
            sSQL += ", [DropSequence] "
            sSQL += ", [ChargeZoneID] "
            sSQL += ", [FreightTypeID] "
            sSQL += ", [PreDeliveryConfirmation] "
            sSQL += ", [SalesWarehouseID] "
            sSQL += ", [MergeBackOrdersFlag] "
            sSQL += ", [SubcontractorChargeAccountID] "
            sSQL += ", [SubcontractorCalculationAccountID] "
            sSQL += ", [SenderReceiverGroupID] "
            sSQL += ", [DirectDeliveryFlag] "
            sSQL += ", [ConsignmentPickupOptionID] "
            sSQL += ", [VendorNumber] "
            sSQL += ", [ExciseDoesNotApply] "
            sSQL += ", [SpecialInstructions] "
            sSQL += ", [HandUnloadFlag] "
            sSQL += ", [TailLiftFlag] "
            sSQL += ", [DangerousGoodsFlag] "
            sSQL += ", [DefaultFileLocation] "
            sSQL += " FROM [SenderReceiver] "
            ' LEFT JOIN keeps sender/receivers that have no translation row for the current
            ' language; only the ML row for CurrentLanguageID can join, so each base row appears
            ' at most once if that language has one ML row per sender/receiver.
            sSQL += " LEFT JOIN [SenderReceiver_ML] "
            sSQL += " ON [SenderReceiver_ML].[SenderReceiverID] = [SenderReceiver].[ID]"
            sSQL += " AND [SenderReceiver_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL += " ) AS [SenderReceiver] "
            ' Example: IsExist_SenderReceiver passes " WHERE [Code] = 'ABC' And [ID] <> 7 And
            ' [DebtorID] = 12", which is applied to the derived table.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Reads only the first row of the first table, so a query returning several rows silently uses
    ''' the first. When the dataset is empty, the freshly constructed entity is returned unchanged;
    ''' when DatasetIsEmpty reports an error, it is shown through Err_Handler and the empty entity
    ''' is returned as well.
    ''' </summary>
    Public Shared Function Populate_SenderReceiver(ByVal dstDataset As DataSet, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SenderReceiver
        Dim typ_SenderReceiver As New LANTAVIA.Entities.cls_SenderReceiver
        Try
            ' DatasetIsEmpty gives three results: _true for no rows, _false for at least one row,
            ' and _error when the dataset could not be read.
            Dim tftError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            If tftError <> TrueFalseErrorType._error Then
                If tftError = TrueFalseErrorType._false Then
                    With dstDataset.Tables(0).Rows(0)
                        ' Numeric columns are converted directly with CLng or CInt, so a DBNull in
                        ' any of them raises an exception; the catch reports it and the partly
                        ' filled entity is still returned.
                        typ_SenderReceiver.ID = CLng(.Item("ID"))
                        ' Text columns use ToString, which turns a DBNull into an empty string.
                        typ_SenderReceiver.Code = .Item("Code").ToString
                        typ_SenderReceiver.Name = .Item("Name").ToString
                        typ_SenderReceiver.ContactPerson = .Item("ContactPerson").ToString
                        typ_SenderReceiver.Notes = .Item("Notes").ToString
                        typ_SenderReceiver.Active = CInt(.Item("Active"))
                        typ_SenderReceiver.DebtorID = CLng(.Item("DebtorID"))
                        typ_SenderReceiver.CreditorID = CLng(.Item("CreditorID"))
                        typ_SenderReceiver.AddressID = CLng(.Item("AddressID"))
                        typ_SenderReceiver.PickupDeliveryAreaID = CLng(.Item("PickupDeliveryAreaID"))

                        ' Only DateCreated, LastUpdated and DefaultFileLocation are tested for
                        ' DBNull; a null date leaves the entity's own default value in place.
                        If IsDBNull(.Item("DateCreated")) = False Then
                            typ_SenderReceiver.DateCreated = CDate(.Item("DateCreated"))
                        End If
                        typ_SenderReceiver.CreatedByID = CLng(.Item("CreatedByID"))
                        If (IsDBNull(.Item("LastUpdated")) = False) Then
                            typ_SenderReceiver.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typ_SenderReceiver.UpdatedByID = CLng(.Item("UpdatedByID"))
                        typ_SenderReceiver.UserDef1 = .Item("UserDef1").ToString
                        typ_SenderReceiver.UserDef2 = .Item("UserDef2").ToString
                        typ_SenderReceiver.UserDef3 = .Item("UserDef3").ToString
                        typ_SenderReceiver.UserDef4 = .Item("UserDef4").ToString
                        typ_SenderReceiver.DebtorDefault = CInt(.Item("DebtorDefault"))
                        typ_SenderReceiver.CreditorDefault = CInt(.Item("CreditorDefault"))
                        typ_SenderReceiver.SalesmanID = CLng(.Item("SalesmanID"))
                        typ_SenderReceiver.SalesAreaID = CLng(.Item("SalesAreaID"))
                        typ_SenderReceiver.DealerID = CLng(.Item("DealerID"))
                        typ_SenderReceiver.DeliveryRunID = CLng(.Item("DeliveryRunID"))
                        ' Keeps a second copy of the loaded run so UpdateSenderReceiver can tell
                        ' whether the user moved the record to a different delivery run.
                        typ_SenderReceiver._OrigDeliveryRunID = CLng(.Item("DeliveryRunID"))
                        typ_SenderReceiver.DropSequence = CInt(.Item("DropSequence"))
                        typ_SenderReceiver.ChargeZoneID = CLng(.Item("ChargeZoneID"))
                        typ_SenderReceiver.FreightTypeID = CLng(.Item("FreightTypeID"))
                        typ_SenderReceiver.PreDeliveryConfirmation = CInt(.Item("PreDeliveryConfirmation"))
                        typ_SenderReceiver.SalesWarehouseID = CLng(.Item("SalesWarehouseID"))
                        typ_SenderReceiver.MergeBackOrdersFlag = CInt(.Item("MergeBackOrdersFlag"))
                        typ_SenderReceiver.SubcontractorChargeAccountID = CLng(.Item("SubcontractorChargeAccountID"))
                        typ_SenderReceiver.SubContractorCalculationAccountID = CLng(.Item("SubcontractorCalculationAccountID"))
                        typ_SenderReceiver.SenderReceiverGroupID = CLng(.Item("SenderReceiverGroupID"))
                        typ_SenderReceiver.DirectDeliveryFlag = CInt(.Item("DirectDeliveryFlag"))
                        typ_SenderReceiver.ConsignmentPickupOptionID = CLng(.Item("ConsignmentPickupOptionID"))
                        ' VendorNumber and ExciseDoesNotApply are assigned without conversion, so
                        ' their values take whatever implicit conversion the entity's property
                        ' types allow.
                        typ_SenderReceiver.VendorNumber = .Item("VendorNumber")
                        typ_SenderReceiver.ExciseDoesNotApply = .Item("ExciseDoesNotApply")
                        typ_SenderReceiver.SpecialInstructions = .Item("SpecialInstructions").ToString
                        typ_SenderReceiver.HandUnloadFlag = CInt(.Item("HandUnloadFlag"))
                        typ_SenderReceiver.TailLiftFlag = CInt(.Item("TailLiftFlag"))
                        typ_SenderReceiver.DangerousGoodsFlag = CInt(.Item("DangerousGoodsFlag"))
                        ' Unlike the other text columns, a null DefaultFileLocation is set to an
                        ' empty string explicitly, which has the same result as ToString would
                        ' give.
                        If IsDBNull(.Item("DefaultFileLocation")) = False Then
                            typ_SenderReceiver.DefaultFileLocation = .Item("DefaultFileLocation").ToString
                        Else
                            typ_SenderReceiver.DefaultFileLocation = ""
                        End If

                    End With
                End If
            Else
                ' GetErrorException returns the exception held by the connector from its last
                ' failed call.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typ_SenderReceiver
    End Function

    ''' <summary>
    ''' Tells whether another SenderReceiver with the same code exists under the same debtor
    ''' (bDebtor True) or creditor (bDebtor False). lExceptID removes the record being edited from
    ''' the search, and lExistID receives the ID of the first match found. Any error also returns
    ''' True, so a caller that blocks saving on True also blocks it when the check could not run.
    ''' </summary>
    Public Shared Function IsExist_SenderReceiver(ByVal sCode As String,
                                                  ByVal lSearchID As Long,
                                                  ByVal bDebtor As Boolean,
                                                  typConnection As IConnectionVars,
                                                  Optional ByVal lExceptID As Long = 0,
                                                  Optional ByRef lExistID As Long = 0) As Boolean
        IsExist_SenderReceiver = False
        Try
            Dim dstTmp As DataSet
            Dim sSearch As String = ""
            Dim sSQL As String = ""
            ' Example: sCode "ABC", lSearchID 12, bDebtor True, lExceptID 7 gives a condition on
            ' Code 'ABC', ID not 7 and DebtorID 12; with the default lExceptID of 0 only a row
            ' whose ID is 0 is left out.
            sSearch = " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSearch += " And [ID] <> " & lExceptID
            If (bDebtor = True) Then
                sSearch += " And [DebtorID] = " & lSearchID
            Else
                sSearch += " And [CreditorID] = " & lSearchID
            End If
            ' The condition runs against the derived table, so Code is compared with the code text
            ' for the current language when an ML row exists.
            sSQL = clsSenderReceiver.GetSQL_SenderReceiver(sSearch, typConnection)
            dstTmp = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTmp)
                Case TrueFalseErrorType._error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' An unreadable result counts as a duplicate so that the caller does not go on
                    ' to save.
                    Return True
                Case TrueFalseErrorType._true
                    Return False
                Case TrueFalseErrorType._false
                    ' Only the first matching row's ID is returned, even when several rows share
                    ' the code.
                    lExistID = dstTmp.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Saves an existing sender/receiver. With bWIthinTxn True the caller owns the transaction:
    ''' nothing is committed or rolled back here, and a failure is only returned as False without
    ''' being reported. lstNotificationEvents, when given, is saved in Edit mode after the row.
    ''' </summary>
    Public Shared Function UpdateSenderReceiver(ByVal typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver,
                                                typConnection As IConnectionVars,
                                                Optional ByVal bWIthinTxn As Boolean = False,
                                                Optional lstNotificationEvents As List(Of LANTAVIA.Entities.cls_EventSetup) = Nothing) As Boolean
        UpdateSenderReceiver = False
        Dim bError As Boolean = False
        Dim sSQL As String = ""
        Try
            ' bError first records whether BeginTransaction succeeded; when the caller owns the
            ' transaction it is simply set to True so the later steps run.
            If bWIthinTxn = False Then
                bError = typConnection.dbcConnector.BeginTransaction
            Else
                bError = True
            End If
            If bError = False Then
                ' Returns False without a rollback, since no transaction was opened.
                Exit Function
            End If
            ' The address is saved first so that the AddressID returned, which may be a new ID, is
            ' written by the UPDATE built below. A value of -1 or less counts as failure.
            typSenderReceiver.AddressID = clsAddress.SaveAddress(typSenderReceiver.Address, typConnection)
            If (typSenderReceiver.AddressID > -1) Then
                bError = True
            Else
                bError = False
            End If
            ' Example: loaded on run 4 (_OrigDeliveryRunID 4) and moved to run 9, DropSequence
            ' becomes 0 before the SQL is built, so the old position is not carried into the new
            ' run.
            If typSenderReceiver.DeliveryRunID <> typSenderReceiver._OrigDeliveryRunID Then
                typSenderReceiver.DropSequence = 0
            End If
            If bError = True Then
                ' Emails and telephones go first in the batch, then the row update, then the
                ' delivery charge accounts; they run together through one ExecTransaction call.
                sSQL = SaveEmails(typSenderReceiver, typConnection) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typSenderReceiver, typConnection) & vbNewLine
                ' This test and the one guarding Update_SenderReceiver_ML below are exact
                ' opposites, so exactly one of the two paths writes the multilingual text; change
                ' them together.
                If (Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID) Then
                    sSQL &= clsSenderReceiver.GetSQL_Update_SenderReceiver(typSenderReceiver, typConnection)
                Else
                    sSQL &= clsSenderReceiver.GetSQL_Update_SenderReceiver_NonML(typSenderReceiver, typConnection)
                End If
                ' SaveSenderReceiverDeliveryChargeAccountDetails rethrows on error, so a failure
                ' here ends in the catch below instead of returning LogCriticalError SQL.
                sSQL &= SaveSenderReceiverDeliveryChargeAccountDetails(typSenderReceiver, typConnection) & vbNewLine

                bError = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bError = True Then
                ' Depots are saved outside the batch, after it has run, and only when the batch
                ' succeeded.
                bError = clsSenderReceiverDepot.SaveSenderReceiverDepot(typSenderReceiver, typConnection)
            End If

            If bError = True Then
                ' Non-default language without display-only mode: the translated Code, Name,
                ' ContactPerson, Notes and UserDef fields left out by the NonML update are stored
                ' here.
                If Not Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then
                    bError = clsSenderReceiver_ML.Update_SenderReceiver_ML(typSenderReceiver, typConnection)
                End If
            End If

            ' Notification Events Save
            If lstNotificationEvents IsNot Nothing Then
                ' After the first failed event the loop still goes through the rest of the list
                ' but skips saving them, so bError keeps the first failure.
                For Each typEventSetup In lstNotificationEvents
                    If bError = True Then
                        bError = SaveSenderReceiverNotificationEvent(typSenderReceiver, typEventSetup, typConnection,
                                                                     LANTAVIA.Enums.enumFormOpeningMode.Edit)
                    End If
                Next
            End If
            ' Commit happens only when this method began the transaction; a failed commit falls
            ' through to the rollback just below.
            If bWIthinTxn = False Then
                If bError = True Then
                    bError = typConnection.dbcConnector.CommitTransaction
                End If
                If bError = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                End If
            End If
        Catch ex As Exception
            ' Any exception makes the result False; the rollback happens only when this method
            ' owns the transaction, otherwise the caller must roll back.
            bError = False
            If bWIthinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bError
    End Function

    ''' <summary>
    ''' Saves a new sender/receiver and returns its new ID through lNewID. The transaction rules
    ''' match UpdateSenderReceiver: with bWithinTxn True the caller must commit or roll back. lNewID
    ''' is set as soon as the insert batch returns, so it can be non-zero even when later steps fail
    ''' and the method returns False.
    ''' </summary>
    Public Shared Function InsertSenderReceiver(ByVal typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver,
                                                typConnection As IConnectionVars,
                                                Optional ByRef lNewID As Long = 0,
                                                Optional ByVal bWithinTxn As Boolean = False,
                                                Optional lstNotificationEvents As List(Of LANTAVIA.Entities.cls_EventSetup) = Nothing) As Boolean
        InsertSenderReceiver = False
        Dim bError As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Zeroing the ID makes SaveEmails and SaveTelephoneNumbers reset each child's ID to 0,
            ' so every email and telephone is written as a new record referring to
            ' @SenderReceiverID.
            typSenderReceiver.ID = 0
            If bWithinTxn = False Then
                ' Here the result of BeginTransaction is not checked, unlike in
                ' UpdateSenderReceiver.
                typConnection.dbcConnector.BeginTransaction()
            End If
            ' As in the update, an address ID of -1 or less stops every later step and leads to a
            ' rollback.
            typSenderReceiver.AddressID = clsAddress.SaveAddress(typSenderReceiver.Address, typConnection)
            If (typSenderReceiver.AddressID > -1) Then
                bError = True
            End If
            If bError = True Then
                ' The batch declares a SQL variable, inserts the row, stores the new identity in
                ' it and uses it as the reference for the emails and telephones written in the
                ' same batch.
                sSQL &= "Declare @SenderReceiverID As BigInt " & vbNewLine
                sSQL &= GetSQL_Insert_SenderReceiver(typSenderReceiver, typConnection)
                ' @@IDENTITY is read right after the INSERT, before any email or telephone
                ' statement, so it holds the identity produced by that insert.
                sSQL &= "Set @SenderReceiverID = @@IDENTITY " & vbNewLine

                ' Email and Telephone may be Nothing for a new entity; the save helpers loop over
                ' Length and would raise on Nothing, which these checks avoid.
                If Not IsNothing(typSenderReceiver.Email) Then
                    sSQL &= SaveEmails(typSenderReceiver, typConnection) & vbNewLine
                End If
                If Not IsNothing(typSenderReceiver.Telephone) Then
                    sSQL &= SaveTelephoneNumbers(typSenderReceiver, typConnection) & vbNewLine
                End If
                ' The final SELECT makes the batch return the new ID as a one-row result, which is
                ' why GetDataSet is used instead of ExecTransaction.
                sSQL &= " Select @SenderReceiverID As ID "
                Dim resultDS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                Dim iResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(resultDS)
                ' Only the error result is treated as failure; any other result reads the ID from
                ' the first row.
                If iResult = TrueFalseErrorType._error Then
                    bError = False
                Else
                    lNewID = resultDS.Tables(0).Rows(0)("ID")
                End If
            End If
            If bError = True Then
                ' The depot save needs the new ID, so it can only run after the batch above has
                ' returned.
                typSenderReceiver.ID = lNewID
                ' The depot save result decides whether the later steps run.
                bError = clsSenderReceiverDepot.SaveSenderReceiverDepot(typSenderReceiver, typConnection)
            End If

            If bError = True Then
                ' Delivery charge accounts are written in their own ExecTransaction call because
                ' each needs the new ID, which is known only after the insert batch has returned.
                For Each typDeliveryChargeAccount In typSenderReceiver._typDeliveryChargeAccounts
                    typDeliveryChargeAccount.ReferenceID = typSenderReceiver.ID
                Next
                sSQL = SaveSenderReceiverDeliveryChargeAccountDetails(typSenderReceiver, typConnection)
                bError = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bError = True Then
                ' Notification Events Save
                If lstNotificationEvents IsNot Nothing Then
                    For Each typEventSetup In lstNotificationEvents
                        If bError = True Then
                            bError = SaveSenderReceiverNotificationEvent(typSenderReceiver, typEventSetup, typConnection,
                                                                         LANTAVIA.Enums.enumFormOpeningMode.Add)
                        End If
                    Next
                End If
            End If

            ' Same commit and rollback rule as UpdateSenderReceiver: only when this method opened
            ' the transaction.
            If bWithinTxn = False Then

                If bError = True Then
                    bError = typConnection.dbcConnector.CommitTransaction
                End If
                If bError = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                End If
            End If
        Catch ex As Exception
            bError = False
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bError
    End Function
#End Region

#Region " -- Helper Functions --"
    ''' <summary>
    ''' Returns concatenated SQL for all the entity's emails and modifies each email object in
    ''' place. An empty array returns an empty string; Email must not be Nothing, since Length is
    ''' read without a check.
    ''' </summary>
    Public Shared Function SaveEmails(ByVal typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            For iCounter = 0 To typSenderReceiver.Email.Length - 1
                With typSenderReceiver.Email(iCounter)
                    .ReferenceType = ReferenceType.SenderReceiver
                    .ReferenceID = typSenderReceiver.ID
                    ' The SQL variable name is passed to clsEmail so its statement can refer to
                    ' the parent ID that InsertSenderReceiver's batch declares and sets.
                    ._SQL_ReferenceID = "@SenderReceiverID"
                    ' A new parent (ID 0) forces each child's ID to 0 so it is saved as a new
                    ' record, even if it carries an ID copied from another record.
                    If typSenderReceiver.ID = 0 Then
                        .ID = 0
                    End If
                End With
                sSQL &= clsEmail.GetSQL_SaveEmail(typSenderReceiver.Email(iCounter), typConnection)
            Next
        Catch ex As Exception
            ' As in the GetSQL_ functions, an exception replaces everything built so far with a
            ' LogCriticalError call, so emails added before the failure are dropped from the
            ' batch.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Works exactly like SaveEmails for the Telephone array, building its SQL through
    ''' clsTelephone.GetSQL_SaveTelephone.
    ''' </summary>
    Public Shared Function SaveTelephoneNumbers(ByVal typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            For iCounter = 0 To typSenderReceiver.Telephone.Length - 1
                With typSenderReceiver.Telephone(iCounter)
                    .ReferenceType = ReferenceType.SenderReceiver
                    .ReferenceID = typSenderReceiver.ID
                    ._SQL_ReferenceID = "@SenderReceiverID"
                    If typSenderReceiver.ID = 0 Then
                        .ID = 0
                    End If
                End With
                sSQL &= clsTelephone.GetSQL_SaveTelephone(typSenderReceiver.Telephone(iCounter), typConnection)
            Next
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Saves one notification event and its field setups for the sender/receiver. Whether a record
    ''' is inserted, updated or deleted is decided by whether GetEventSetup and GetEventFieldSetup
    ''' find an existing record with that ID and by the _Deleted flags. The result is True only when
    ''' the last step run succeeded.
    ''' </summary>
    Public Shared Function SaveSenderReceiverNotificationEvent(typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, typEventSetup As LANTAVIA.Entities.cls_EventSetup, typConnection As IConnectionVars, Optional eMode As enumFormOpeningMode = enumFormOpeningMode.Add) As Boolean
        SaveSenderReceiverNotificationEvent = False
        Try
            ' The parent ID is set first so that an insert or update of the event stores the
            ' current sender/receiver, including one just created by InsertSenderReceiver.
            typEventSetup.SenderReceiverID = typSenderReceiver.ID
            Dim bDelete As Boolean = typEventSetup._Deleted
            ' An ID of 0 from the lookup means no stored event has this ID, which is taken to mean
            ' the event is new.
            Dim lEventID As Long = clsEventSetup.GetEventSetup(typEventSetup.ID, typConnection).ID
            ' A new event that is already marked deleted is not inserted; it goes to the delete
            ' branch instead.
            If lEventID = 0 AndAlso typEventSetup._Deleted = False Then
                SaveSenderReceiverNotificationEvent = clsEventSetup.InsertEventSetup(typEventSetup, typConnection, True)
                If SaveSenderReceiverNotificationEvent = False Then Return False
                ' The identity of the inserted event is taken from the connector and used as
                ' EventSetupID for field setups inserted below.
                lEventID = typConnection.dbcConnector.Identity
            ElseIf typEventSetup._Deleted Then
                SaveSenderReceiverNotificationEvent = clsEventSetup.DeleteEventSetup(typEventSetup, typConnection, True)
            Else
                SaveSenderReceiverNotificationEvent = clsEventSetup.UpdateEventSetup(typEventSetup, typConnection, True)
            End If
            ' EventFieldSetup Save
            For Each typEventFieldSetup In typEventSetup.EventFieldSetupList
                ' Deleting an event also deletes all of its field setups, whatever their own
                ' _Deleted flag.
                Dim Delete As Boolean = bDelete OrElse typEventFieldSetup._Deleted
                If clsEventFieldSetup.GetEventFieldSetup(typEventFieldSetup.ID, typConnection).ID = 0 AndAlso Delete = False Then
                    ' Only new field setups get EventSetupID here; existing ones keep the value
                    ' they already carry.
                    typEventFieldSetup.EventSetupID = lEventID
                    SaveSenderReceiverNotificationEvent = clsEventFieldSetup.InsertEventFieldSetup(typEventFieldSetup, typConnection, True)
                ElseIf Delete Then
                    SaveSenderReceiverNotificationEvent = clsEventFieldSetup.DeleteEventFieldSetup(typEventFieldSetup, typConnection, True)
                Else
                    SaveSenderReceiverNotificationEvent = clsEventFieldSetup.UpdateEventFieldSetup(typEventFieldSetup, typConnection, True)
                End If
                ' Stops at the first field setup that fails, leaving the rest unsaved.
                If SaveSenderReceiverNotificationEvent = False Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return SaveSenderReceiverNotificationEvent
    End Function

#End Region

#Region "Mapping to TMS SenderReceiver ID"
    ''' <summary>
    ''' Returns a fresh entity when the query fails or finds nothing, so callers test ID rather than
    ''' expecting Nothing. Only the first row of the result is used.
    ''' </summary>
    Public Shared Function GetSenderReceiver(ByVal sSearchClause As String, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SenderReceiver
        Dim typSenderReceiver As New LANTAVIA.Entities.cls_SenderReceiver
        Try
            Dim sSQL As String = ""
            Dim dstTmp As DataSet
            sSQL = clsSenderReceiver.GetSQL_SenderReceiver(sSearchClause, typConnection)
            dstTmp = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTmp)
                Case TrueFalseErrorType._error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._true
                Case TrueFalseErrorType._false
                    typSenderReceiver = clsSenderReceiver.Populate_SenderReceiver(dstTmp, typConnection)
                    ' A row whose ID reads as 0 gets empty telephone and email arrays instead of a
                    ' query, so later code can read Length on them.
                    If typSenderReceiver.ID = 0 Then
                        typSenderReceiver.Telephone = {}
                        typSenderReceiver.Email = {}
                    Else
                        With typSenderReceiver

                            ' The address is filled into the entity's existing Address object by
                            ' clsAddress.GetAddress, and telephones and emails are loaded by the
                            ' record's ID with ReferenceType SenderReceiver.
                            clsAddress.GetAddress(typConnection, .AddressID, .Address)
                            .Telephone = clsTelephone.Populate_Telephone(typConnection, ReferenceType.SenderReceiver, .ID)
                            .Email = clsEmail.Populate_Email(typConnection, ReferenceType.SenderReceiver, .ID)
                        End With
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSenderReceiver
    End Function
    ''' <summary>
    ''' IDs below 1 return a fresh entity without a query. Example: ID 42 builds " WHERE ID = 42",
    ''' which the clause overload applies to the derived table.
    ''' </summary>
    Public Shared Function GetSenderReceiver(ByVal lSenderReceiverID As Long, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SenderReceiver
        Dim typSenderReceiver As New LANTAVIA.Entities.cls_SenderReceiver
        Try
            Dim sSearchClause As String = ""
            If (lSenderReceiverID < 1) Then Return typSenderReceiver
            sSearchClause = " WHERE ID = " & lSenderReceiverID
            typSenderReceiver = clsSenderReceiver.GetSenderReceiver(sSearchClause, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSenderReceiver
    End Function
#End Region
#Region " -- Mapping Functions --"
    ''' <summary>
    ''' Resolves an AdvancedTextBox entry to exactly one sender/receiver by ID, Code or Name,
    ''' filling lID, sCode and sDescription on success. Searches other than by ID only find active
    ''' rows and can be narrowed to a debtor (sSearch1) and a creditor (sSearch2). Any query error,
    ''' no match or more than one match returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               ByVal sSearch1 As String,
                               ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) _
                               As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim sSQL As String = ""
        Dim dstTmp As DataSet
        Try
            ' A Code search with a blank code returns False without querying.
            If eSearch = AdvancedTextBox.eSearchField.Code And sCode = "" Then
                Return False
            End If
            ' TOP 2 is enough to tell one match from several; an ID search is not wrapped, since
            ' ID matches at most one row.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [SenderReceiver].[ID] "
            sSQL &= ", " & chlHandler.GenerateMLFieldStatement("Code", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL &= chlHandler.GenerateMLFieldStatement("Name", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL &= "  [DebtorID] "
            sSQL &= ", [CreditorID] "
            sSQL &= " FROM [SenderReceiver] "
            sSQL &= " LEFT JOIN [SenderReceiver_ML] "
            sSQL &= "    ON [SenderReceiver_ML].[SenderReceiverID] = [SenderReceiver].[ID]"
            sSQL &= "    AND [SenderReceiver_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            ' An ID search has no Active filter, so an inactive record can still be shown by its
            ' ID.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [SenderReceiver].[ID] = " & lID
            Else
                ' With every search value blank there is nothing to filter on, so the lookup ends
                ' before querying.
                If sCode = "" And sDescription = "" And sSearch1 = "" And sSearch2 = "" Then Return False
                ' The Active filter sits inside the derived table, and the Code or Name filter is
                ' applied outside it, so it compares the language-resolved values.
                sSQL &= " WHERE [SenderReceiver].[Active] = " & 1 & " ) As [SenderReceiver] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' When GetValue turns sSearch1 into a positive number, rows are kept that belong
                ' to that debtor, to no debtor (DebtorID 0) or to the debtor whose DebtorNo is
                ' WEBCODE.
                If gcmlFunction.GetValue(sSearch1, -1) > 0 Then
                    ' Example: sSearch1 "15" yields DebtorID 15, so rows with DebtorID 15,
                    ' DebtorID 0 or the WEBCODE debtor's ID remain.
                    sSQL &= " AND ([DebtorID] = " & CLng(gcmlFunction.GetValue(sSearch1, -1)) & " OR [DebtorID] = 0 OR DebtorID = (select ID from Debtor where DebtorNo ='WEBCODE'))"
                End If
                ' The creditor filter is the same except that only the matching creditor or no
                ' creditor (CreditorID 0) is accepted.
                If gcmlFunction.GetValue(sSearch2, -1) > 0 Then
                    sSQL &= " AND ([CreditorID] = " & CLng(gcmlFunction.GetValue(sSearch2, -1)) & " OR [CreditorID] = 0)"
                End If
            End If
            dstTmp = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstTmp)
                Case TrueFalseErrorType._error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType._true
                    Return False
                Case TrueFalseErrorType._false
                    ' Two rows mean the entry is ambiguous; no output parameter is changed in that
                    ' case.
                    If dstTmp.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    ' The ByRef outputs are overwritten only on a single match, so on every False
                    ' return the caller's values stay as they were.
                    sCode = dstTmp.Tables(0).Rows(0)("Code")
                    sDescription = dstTmp.Tables(0).Rows(0)("Name")
                    lID = CLng(dstTmp.Tables(0).Rows(0)("ID"))
                    Return True
            End Select
        Catch ex As Exception
            ' Errors here are reported with Exclamation rather than Critical, unlike the rest of
            ' the file.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns default SenderReceiverID. If no default is present and it's single active Sender/Receiver, and "Only Default Sender/Receiver if Ticked" preference is not ticked; sender/receiver ID is returned. 
    ''' If no default is present and "Only Default Sender/Receiver if Ticked" preference is ticked; Zero is returned.
    ''' </summary>
    ''' <param name="lSearchID"></param>
    ''' <param name="bDebtor"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lExceptID"></param>
    ''' <returns>Long</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDefaultSenderReceiverID(ByVal lSearchID As Long, ByVal bDebtor As Boolean, typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Long
        ' The function returns through its own name, so any path that does not set it, including
        ' errors and no rows, yields 0.
        GetDefaultSenderReceiverID = 0
        Try
            Dim sSQL As String = ""
            Dim sSearchClause As String = ""
            Dim sOrderByClause As String = ""
            ' Sorting by the debtor or creditor default flag in descending order puts a row
            ' flagged 1 ahead of those flagged 0; among several flagged rows the order is not
            ' fixed, so any of them may be returned.
            If (bDebtor = True) Then
                sSearchClause &= " WHERE DebtorID = " & lSearchID
                sOrderByClause &= " ORDER BY DebtorDefault Desc "
            Else
                sSearchClause &= " WHERE CreditorID = " & lSearchID
                sOrderByClause &= " ORDER BY CreditorDefault Desc "
            End If
            sSearchClause &= " AND Active = " & 1
            ' With lExceptID set, only other rows already flagged as default are considered, so
            ' the result is the ID of another default record or 0.
            If lExceptID > 0 Then
                sSearchClause &= " AND ID <> " & lExceptID
                If (bDebtor = True) Then
                    sSearchClause &= " AND DebtorDefault = " & 1
                Else
                    sSearchClause &= " AND CreditorDefault = " & 1
                End If
            End If
            ' TOP 2 is applied after the ORDER BY, so the two rows kept are the flagged one (if
            ' any) plus one other, enough to tell whether the record is the only candidate.
            sSQL &= " SELECT TOP 2 * FROM ("
            sSQL &= GetSQL_SenderReceiver(sSearchClause, typConnection)
            sSQL &= ") AS [Tmp] "
            sSQL &= sOrderByClause
            Dim dstTmp As DataSet
            With typConnection.dbcConnector
                dstTmp = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dstTmp)
                    Case TrueFalseErrorType._error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType._true
                    Case TrueFalseErrorType._false
                        With dstTmp.Tables(0)
                            ' Case one: the first row is flagged as default, so its ID is returned
                            ' however many rows there are.
                            If (bDebtor And .Rows(0)("DebtorDefault") = 1) Or
                            (Not bDebtor And .Rows(0)("CreditorDefault") = 1) Then
                                GetDefaultSenderReceiverID = .Rows(0)("ID")
                            Else
                                ' Case two: no default and exactly one active row; its ID is
                                ' returned unless the client preference
                                ' DEFAULT_SENDER_ONLY_IF_TICKED is set to Yes. Example: debtor 5
                                ' with two unflagged active rows gives 0; with one unflagged row
                                ' and the preference not Yes it gives that row's ID.
                                If .Rows.Count < 2 AndAlso
                                   (clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SENDER_ONLY_IF_TICKED", typConnection) <> clsYesNoVar.Yes(typConnection)) Then
                                    GetDefaultSenderReceiverID = .Rows(0)("ID")
                                End If
                            End If
                        End With
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Writes new drop positions for the rows in dtvLines in a transaction of its own; each row
    ''' must expose ID and DropSequence columns. Returns True only when every update and the commit
    ''' succeed.
    ''' </summary>
    Public Overloads Shared Function UpdateDropSequenceNumbers(ByVal lDeliveryRunID As Long, ByVal dtvLines As DataView, typConnection As IConnectionVars) As Boolean
        Dim bError As Boolean = False
        Try
            Dim sSQL As String = ""
            ' If BeginTransaction fails, bError stays False, so the code below still calls
            ' RollbackTransaction and reports the connector's error.
            bError = typConnection.dbcConnector.BeginTransaction
            If bError = True Then
                For Each drvRow As DataRowView In dtvLines
                    sSQL = "UPDATE SenderReceiver SET DropSequence = " & drvRow("DropSequence")
                    sSQL &= " WHERE ID = " & drvRow("ID").ToString
                    ' The run condition means a row whose record has since moved to another
                    ' delivery run updates nothing rather than writing a stale position.
                    sSQL &= " AND DeliveryRunID = " & lDeliveryRunID
                    bError = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' The first failed update ends the loop, and the whole transaction is rolled
                    ' back below.
                    If bError = False Then
                        Exit For
                    End If
                Next
            End If
            If bError = True Then
                bError = typConnection.dbcConnector.CommitTransaction
            End If
            If bError = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
        Catch ex As Exception
            bError = False
            ' Rolls back unconditionally, since this method always opens its own transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bError
    End Function
#End Region

#Region "DeliveryChargeAccounts "
    ''' <summary>
    ''' Returns SQL, not a result. After an exception the error is reported and passed on to
    ''' the caller.
    ''' </summary>
    Private Shared Function SaveSenderReceiverDeliveryChargeAccountDetails(ByVal typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver, typConnection As IConnectionVars) As String
        ' The entity's _typDeliveryChargeAccounts list is passed to the debtor-side save in
        ' clsDeliveryChargeAccount, whose returned SQL is used as is.
        Try
            Return clsDeliveryChargeAccount.SaveDebtorDeliveryChargeAccountDetails(typSenderReceiver._typDeliveryChargeAccounts, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Because of the rethrow, the exception reaches the catch of UpdateSenderReceiver or
            ' InsertSenderReceiver, which rolls back when it owns the transaction and reports the
            ' error a second time.
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Sets or clears the Active flag of one record with a single statement outside any transaction
    ''' here; IDs of 0 or less return False without touching the database.
    ''' </summary>
    Public Shared Function SetActive(ByVal lSenderReceiverID As Long, ByVal toActive As Boolean, typConnection As IConnectionVars) As Boolean
        Dim bError As Boolean = True
        Try
            Dim iActive As Integer = 1
            If toActive = False Then iActive = 0
            Dim sSQL As String = ""
            If lSenderReceiverID <= 0 Then
                Return False
            End If
            sSQL = "UPDATE SenderReceiver SET Active = " & iActive
            sSQL &= ", [LastUpdated] = GETDATE() "
            sSQL &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
            sSQL &= " WHERE ID = " & lSenderReceiverID
            ' The Active condition skips rows already in the requested state, so setting the same
            ' state twice does not change LastUpdated or UpdatedByID.
            sSQL &= " AND Active <> " & iActive
            bError = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bError
    End Function
    ''' <summary>
    ''' Finds a sender/receiver through the TMS mapping table, whose active Description must equal a
    ''' text built from the name and address. The built text is returned to the caller through
    ''' stbSenderReceiverConcatenation, which is always replaced by a new StringBuilder. If the
    ''' mapping yields an ID below 1, the ID overload of GetSenderReceiver returns a fresh entity.
    ''' </summary>
    Public Shared Function LookupSenderReceiverMapping(sName As String, typAddress As LANTAVIA.Entities.cls_Address, ByRef stbSenderReceiverConcatenation As StringBuilder, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SenderReceiver
        Dim typSenderReceiver As LANTAVIA.Entities.cls_SenderReceiver = New LANTAVIA.Entities.cls_SenderReceiver
        Try

            ' Each non-blank part is trimmed and followed by one space, except the postcode, which
            ' ends the text. Example: name " North Depot ", address "1 Main St", suburb "Town", no
            ' state, postcode "2000" gives "North Depot 1 Main St Town 2000"; with no postcode the
            ' text ends in a space, which must also appear in the stored Description.
            stbSenderReceiverConcatenation = New StringBuilder
            ' Set Name
            If sName.Trim <> "" Then
                stbSenderReceiverConcatenation.Append(sName.Trim & " ")
            End If
            ' Set Address
            If typAddress.Address.Trim <> "" Then
                stbSenderReceiverConcatenation.Append(typAddress.Address.Trim & " ")
            End If
            ' Set Suburb
            If typAddress.Suburb.Trim <> "" Then
                stbSenderReceiverConcatenation.Append(typAddress.Suburb.Trim & " ")
            End If
            ' Set State
            If typAddress.StateID > 0 Then
                ' The state is written as the Code of the STATE parameter with that StateID, not
                ' as the ID itself; a StateID of 0 or less leaves the state out.
                stbSenderReceiverConcatenation.Append(typConnection.prmParameters.GetParamClass("STATE", typAddress.StateID).Code.Trim & " ")
            End If
            ' Set Postcode
            If typAddress.Postcode.Trim <> "" Then
                stbSenderReceiverConcatenation.Append(typAddress.Postcode.Trim)
            End If

            ' The concatenated text is quoted with Str2SQL and must match Description exactly;
            ' only the SenderReceiverID of the mapping found is used, to load the full entity with
            ' its address, telephones and emails.
            typSenderReceiver = clsSenderReceiver.GetSenderReceiver(clsSenderReceiverMapping.GetTMS_SenderReceiverMapping("WHERE Description = " & typConnection.dbcConnector.Str2SQL(stbSenderReceiverConcatenation.ToString) & " AND  Active = 1", typConnection).SenderReceiverID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSenderReceiver
    End Function
End Class
