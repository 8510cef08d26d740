' Reads, creates and updates debtor records and their dependent rows through the connection
' object's database connector, building each SQL statement as concatenated text. Reads go through
' GetSQL_Debtor, which joins the translation table for the current language and wraps the result
' in a derived table so that callers' WHERE clauses filter the resolved columns. Populate_Debtor
' maps one row onto the debtor entity, and GetDebtor then adds custom fields, addresses,
' telephones and emails. InsertDebtor and SaveDebtor save both addresses first so their IDs can go
' into the debtor row, then execute the debtor and child-row SQL, then call the GL account, custom
' field, subcontractor, document format and notification savers in a fixed order, each running
' only while every earlier step has succeeded. Every method catches its own exceptions, hands them
' with its name to the connection's error handler, and returns a default or failure value instead
' of rethrowing.
Imports System.Drawing
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports AdvancedTextBox


''' <summary>
''' Declares no fields, so it keeps no state of its own. Every member is Shared except GetDetails,
''' which satisfies iGetDetails. Callers pass an IConnectionVars that supplies both the database
''' connector (dbcConnector) and the error handler (chlHandler).
''' </summary>
Public Class clsDebtor
    Implements iGetDetails

#Region "***************GET Methods***************"
    '********************************************************************************
    '* Name: GetDebtor
    '*
    '* Contents:
    '*
    '* Get specific Debtor
    '*
    '********************************************************************************
    Public Shared Function GetDebtor(ByVal lDebtorID As Long,
                                     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                     Optional ByVal bLoadDebtorOnly As Boolean = False,
                                     Optional ByVal bGetLogo As Boolean = False) As LANTAVIA.Entities.cls_Debtor
        ' Turns the ID into a search clause and delegates to the string overload. For ID 42 the
        ' clause is " WHERE [ID] = 42", which GetSQL_Debtor appends after its derived table. When
        ' no debtor matches, the caller gets a new, unpopulated entity rather than Nothing.
        Dim typDebtor As New LANTAVIA.Entities.cls_Debtor

        Try
            typDebtor = GetDebtor(" WHERE [ID] = " & lDebtorID, typConnection, bLoadDebtorOnly, bGetLogo)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typDebtor
    End Function
    '********************************************************************************
    '* Name: GetDebtor
    '*
    '* Contents:
    '*
    '* Get specific Debtor
    '*
    '********************************************************************************
    Public Shared Function GetDebtor(ByVal sSearchClause As String,
                                     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                     Optional ByVal bLoadDebtorOnly As Boolean = False,
                                     Optional ByVal bGetLogo As Boolean = False) As LANTAVIA.Entities.cls_Debtor
        ' sSearchClause is appended verbatim after the derived-table alias, so it must start with
        ' WHERE or be empty. Its column names refer to GetSQL_Debtor's select list, so [DebtorNo]
        ' in the clause is the language-resolved value. The new entity declared here is what comes
        ' back when no row is found or an exception occurs.
        Dim typDebtor As New LANTAVIA.Entities.cls_Debtor

        Try
            Dim dstDebtor As DataSet
            Dim sSQL As String = ""

            ' The same bGetLogo flag goes to the SQL builder here and to Populate_Debtor below.
            ' The Logo column is selected only when the flag is true, and Populate_Debtor reads
            ' that column only when it is true, so the two calls must receive the same value.
            sSQL = GetSQL_Debtor(sSearchClause, typConnection, bGetLogo)

            dstDebtor = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty returns a three-way result, and the False result is the one where row
            ' 0 is read. The Error case reports the connector's stored exception. When no row
            ' matches, neither branch runs and the blank entity is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDebtor)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only row 0 is mapped (lRow takes its default), so a clause that matches
                    ' several debtors yields just one of them.
                    typDebtor = Populate_Debtor(dstDebtor, typConnection, , bGetLogo)
                    Dim objDefaultValueVar As clsDefaultValueVar
                    ' Custom fields are loaded only when the Debtor default value
                    ' USE_DEBTOR_CUSTOM_FIELDS numerically equals the ID that clsYesNoVar returns
                    ' for Yes. This load happens whether or not bLoadDebtorOnly is set.
                    objDefaultValueVar = New clsDefaultValueVar(typConnection, "Debtor")

                    Dim use_debtor_custom_fields As Double
                    use_debtor_custom_fields = objDefaultValueVar.GetValue_DefaultValue("USE_DEBTOR_CUSTOM_FIELDS")

                    If use_debtor_custom_fields = clsYesNoVar.GetValue(typConnection, YesNoType.yes, ReturnTypes.Id) Then
                        typDebtor.CustomFields = clsDebtorCustomField.GetDebtorCustomFields("WHERE DebtorID = " & typDebtor.ID, typConnection)
                    End If

                    ' bLoadDebtorOnly skips the four lookups below. Without them the address
                    ' objects, telephone numbers and email addresses stay as the new entity
                    ' created them, although the address IDs read from the row are already set.
                    If Not bLoadDebtorOnly Then
                        ' Each address is fetched by the ID just read from the row and placed into
                        ' the matching address object on the entity. Telephones and emails are
                        ' looked up by ReferenceType.Debtor together with the debtor ID.
                        clsAddress.GetAddress(typConnection, typDebtor.PostalAddressID, typDebtor.PostalAddress)
                        clsAddress.GetAddress(typConnection, typDebtor.OperationalAddressID, typDebtor.OperationalAddress)
                        typDebtor.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.Debtor, typDebtor.ID)
                        typDebtor.EmailAddresses = clsEmail.Populate_Email(typConnection, ReferenceType.Debtor, typDebtor.ID)
                    End If
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typDebtor
    End Function
    '********************************************************************************
    '* Name: GetDebtorABN
    '*
    '* Contents:
    '*
    '* Get ABN of Debtor
    '*
    '********************************************************************************
    Public Shared Function GetDebtorABN(ByVal lDebtorID As Long,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Reads ABN straight from the Debtor table, without the translation join. The result is an
        ' empty string when no row matches or when any error occurs.
        Dim sABN As String = ""
        Try
            Dim dstDebtor As DataSet
            Dim sSQL As String = ""
            sSQL = " SELECT ABN FROM Debtor WHERE ID = " & lDebtorID

            dstDebtor = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDebtor)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' The column value is assigned to a String without a null check. A NULL ABN
                    ' therefore raises a cast exception, which the Catch reports, and the returned
                    ' value stays empty.
                    sABN = dstDebtor.Tables(0).Rows(0).Item("ABN")
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sABN
    End Function
#End Region

#Region "***************EXIST Methods***************"

    '********************************************************************************
    '* Name: IsExist_Debtor
    '*
    '* Contents:
    '*
    '* Check whether Debtor already exists
    '*
    '********************************************************************************
    Public Shared Function IsExist_Debtor(ByVal sCode As String,
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                          Optional ByVal lExceptID As Long = 0) As Boolean

        ' Returns True when a debtor other than lExceptID already uses sCode as its DebtorNo. For
        ' example, with sCode "D100" and lExceptID 15, a row with ID 15 and DebtorNo D100 does not
        ' count, but a row with ID 16 and D100 does. With the default 0, only a row whose ID is 0
        ' is skipped. A query error is reported and treated as not existing, and an exception
        ' leaves bExist at False.
        Dim bExist As Boolean = False
        Try
            Dim dstDebtor As DataSet
            Dim sSQL As String = ""

            ' The filter runs on GetSQL_Debtor's derived table, so DebtorNo is compared as
            ' resolved for the current language, not as the raw base-table column.
            sSQL = GetSQL_Debtor(" WHERE [DebtorNo] = " & typConnection.dbcConnector.Str2SQL(sCode) &
                                  " AND [ID] <> " & lExceptID, typConnection)

            dstDebtor = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDebtor)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return bExist
    End Function
#End Region

#Region "***************INSERT Methods***************"
    '********************************************************************************
    '* Name: InsertDebtor
    '*
    '* Contents:
    '*
    '* Insert a new debtor
    '*
    '********************************************************************************
    Public Shared Function InsertDebtor(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                        Optional ByVal bWithinTxn As Boolean = False,
                                        Optional ByVal lstNotificationEvents As List(Of LANTAVIA.Entities.cls_EventSetup) = Nothing) As Boolean
        ' The insert runs as a chain of steps guarded by bOK, and the first failure skips every
        ' later step. With bWithinTxn false, this method owns the transaction: it begins it here
        ' and commits or rolls back at the end. With bWithinTxn true, the caller's transaction is
        ' used and the result is returned without commit or rollback, even after an exception.
        Try
            Dim bOK As Boolean
            Dim sSQL As String = ""
            Dim sVarImage As String = "@DebtorImage"
            Dim oParams As New Hashtable

            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            ' Both addresses are saved before the debtor row because their returned IDs are
            ' written into the insert as PostalAddressID and OperationalAddressID. A return of -1
            ' fails the "> -1" test, and bOK is still False from its declaration, so a failed
            ' postal save skips everything up to the final rollback.
            typDebtor.PostalAddressID = clsAddress.SaveAddress(typDebtor.PostalAddress, typConnection)
            If typDebtor.PostalAddressID > -1 Then
                bOK = True
            End If

            If bOK Then
                typDebtor.OperationalAddressID = clsAddress.SaveAddress(typDebtor.OperationalAddress, typConnection)
                If typDebtor.OperationalAddressID > -1 Then
                    bOK = True
                Else
                    bOK = False
                End If
            End If

            If bOK Then

                ' When _AutoNumber is set, the batch first declares @DebtorNo and fills it from
                ' the expression that clsCommonFunctions.GenerateNumber returns for "DEBTOR".
                ' GetSQL_Insert_Debtor then inserts @DebtorNo instead of the entity's DebtorNo.
                ' The declaration and the INSERT must run in the same batch, because a T-SQL
                ' variable exists only within the batch that declares it.
                If typDebtor._AutoNumber Then
                    'If Create_Debtor is set to true, then need to run 'DECLARE @DebtorNo...'
                    sSQL = sSQL & " DECLARE @DebtorNo AS nvarchar(20) "
                    sSQL = sSQL & " SET @DebtorNo = (" _
                                & clsCommonFunctions.GenerateNumber("DEBTOR", typConnection) _
                                & ")"
                End If

                'If Image variable has an image, turn the image to Bytes and save to hashtable, expected to be false
                'Normally there is no image during insertion
                If typDebtor._LogoHasChanged Then
                    ' sVarImage is the parameter name that the INSERT text references. The image
                    ' bytes are bound to that name through oParams. Without a changed logo, the
                    ' literal NULL is inserted into [Logo] and no parameter is needed.
                    oParams.Item(sVarImage) = clsImages.ImageToBytes(typDebtor.Logo, EImageDocType.Debtor, typConnection)
                    sSQL = sSQL & GetSQL_Insert_Debtor(typDebtor, sVarImage, typConnection)
                Else
                    sSQL = sSQL & GetSQL_Insert_Debtor(typDebtor, "NULL", typConnection)
                End If

                ' The overload used here must match the text built above: the statement refers to
                ' @DebtorImage only in the changed-logo branch, and only then is oParams passed.
                If typDebtor._LogoHasChanged Then
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL, oParams)
                Else
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            If bOK Then

                ' The new key is read through the connector's Identity right after the insert
                ' batch and before any other statement runs, because every later step needs it. A
                ' second batch then declares @DebtorID with that value. In Insert mode the child
                ' SQL builders write @DebtorID into their reference columns.
                typDebtor.ID = typConnection.dbcConnector.Identity()
                sSQL = " DECLARE @DebtorID as BigInt " & vbNewLine
                sSQL = sSQL & " SET @DebtorID = " & typDebtor.ID & vbNewLine

                ' SaveEmails, SaveTelephoneNumbers and SaveDebtorCommsDetails only return SQL
                ' text, and nothing is written until this concatenated batch executes. Because
                ' typDebtor.ID has just been set from Identity, their reset of child IDs for a
                ' debtor with ID 0 does not apply on this path.
                sSQL = sSQL & SaveEmails(typDebtor, typConnection, enumFormOpeningMode.Insert) & vbNewLine
                sSQL = sSQL & SaveTelephoneNumbers(typDebtor, typConnection, enumFormOpeningMode.Insert) & vbNewLine
                sSQL = sSQL & SaveDebtorCommsDetails(typDebtor, typConnection, enumFormOpeningMode.Insert) & vbNewLine

                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bOK Then
                ' From here on, each saver receives the entity with its new ID and reports success
                ' as a Boolean. The order of the calls below is the order in which the related
                ' records are written.
                bOK = clsDebtorGLAccount.SaveDebtorGLAccounts(typDebtor, typConnection)
            End If

            '********************************************************************************
            '* Name: Sender Receiver
            '*
            '* Contents:
            '*
            '* Auto create the details of Sender/Receiver ..etc
            '*
            '********************************************************************************
            If bOK And typDebtor._CreateSenderReceiver = True Then
                ' The stored procedure receives the debtor ID as a literal argument, so this call
                ' can only run after the ID has been read back above.
                sSQL = "EXEC dbo.CreateSendRecvFromDebtor " & typDebtor.ID
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Nothing is saved for custom fields when the entity carries no values.
            If bOK And typDebtor.CustomFields.CustomFieldValues.Count > 0 Then
                ' The custom-field record's ID is reset to 0 and its DebtorID is pointed at the
                ' debtor just created, so any ID the record carried before the insert is discarded
                ' before it is saved.
                typDebtor.CustomFields.ID = 0
                typDebtor.CustomFields.DebtorID = typDebtor.ID
                bOK = clsDebtorCustomField.SaveDebtorCustomField(typDebtor.CustomFields, typConnection)
            End If

            'added for Debtor/Sub-Contractor
            If bOK Then
                bOK = clsDebtorSubcontractor.SaveDebtorSubcontractor(typDebtor, typConnection)
            End If

            If bOK Then
                bOK = clsDebtorDocumentFormat.SaveDebtorDocumentFormat(typDebtor, typConnection)
            End If

            'retrieve the auto-generated debtor no
            If bOK And typDebtor._AutoNumber Then
                ' With _AutoNumber, the number was generated inside the database, so it is read
                ' back into the entity to give the caller the real DebtorNo. This is skipped when
                ' any earlier step failed.
                typDebtor.DebtorNo = GetDebtorNo(typDebtor.ID, typConnection)
            End If

            Dim typNotificationEvent As cls_EventSetup
            ' Each event is saved in Insert mode. After one event fails, the loop keeps iterating
            ' but skips the remaining saves, because bOK stays False.
            If bOK = True AndAlso lstNotificationEvents IsNot Nothing Then
                For Each typNotificationEvent In lstNotificationEvents
                    If bOK = True Then
                        bOK = SaveDebtorNotificationEvent(typDebtor, typNotificationEvent, typConnection, enumFormOpeningMode.Insert)
                    End If
                Next
            End If

            ' When the transaction belongs to this method, a failed commit is handled like any
            ' failed step: the transaction is rolled back, the connector's last error is reported,
            ' and False is returned.
            If bWithinTxn Then
                Return bOK
            Else
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If bOK Then
                    Return True
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If
        Catch ex As System.Exception
            ' The rollback happens here only when this method began the transaction. Inside a
            ' caller's transaction, the rollback is left to the caller.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function
#End Region

#Region "***************SAVE Methods***************"
    '********************************************************************************
    '* Name: SaveDebtor
    '*
    '* Contents:
    '*
    '* Save (insert or update) debtor
    '*
    '********************************************************************************
    Public Shared Function SaveDebtor(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                      ByVal eMode As LANTAVIA.Enums.enumFormOpeningMode,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                      Optional ByVal lstNotificationEvents As List(Of LANTAVIA.Entities.cls_EventSetup) = Nothing) As Boolean
        ' Unlike InsertDebtor, this method has no bWithinTxn option: it always begins its own
        ' transaction and always commits or rolls it back. It always issues an UPDATE for the
        ' debtor row. eMode is passed on to the child-row builders and to the notification saver.
        Try
            Dim bOK As Boolean
            Dim sSQL As String = ""
            Dim sVarImage As String = "@DebtorImage"
            Dim oParams As New Hashtable

            typConnection.dbcConnector.BeginTransaction()

            ' This is the same address step as InsertDebtor. The returned IDs overwrite the
            ' entity's address IDs before the UPDATE text is built, and -1 from either save stops
            ' the whole save.
            typDebtor.PostalAddressID = clsAddress.SaveAddress(typDebtor.PostalAddress, typConnection)
            If typDebtor.PostalAddressID > -1 Then
                bOK = True
            End If

            If bOK Then
                typDebtor.OperationalAddressID = clsAddress.SaveAddress(typDebtor.OperationalAddress, typConnection)
                If typDebtor.OperationalAddressID > -1 Then
                    bOK = True
                Else
                    bOK = False
                End If
            End If

            If bOK Then
                ' The child-row statements, the delivery charge account statements and the Debtor
                ' UPDATE are concatenated into one batch. That batch is executed in a single
                ' ExecTransaction call below.
                sSQL = sSQL & SaveEmails(typDebtor, typConnection, eMode) & vbNewLine
                sSQL = sSQL & SaveTelephoneNumbers(typDebtor, typConnection, eMode) & vbNewLine
                sSQL = sSQL & SaveDebtorCommsDetails(typDebtor, typConnection, eMode) & vbNewLine
                ' Delivery charge account details are written only on this path. InsertDebtor does
                ' not include them.
                sSQL = sSQL & SaveDebtorDeliveryChargeAccountDetails(typDebtor, typConnection) & vbNewLine
                ' The UPDATE is chosen by language. When the system only displays multilingual
                ' text, or the user is working in the default language, the full UPDATE writes the
                ' text columns to Debtor. Otherwise GetSQL_Update_Debtor_NonML leaves out
                ' DebtorNo, DebtorName, both contact persons, Notes, TaxExempt, UserDef1 to
                ' UserDef4 and CompBranch. Those values are then written by
                ' clsDebtor_ML.Update_Debtor_ML further down.
                If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then
                    sSQL = sSQL & GetSQL_Update_Debtor(typDebtor, sVarImage, typConnection)
                Else
                    sSQL = sSQL & GetSQL_Update_Debtor_NonML(typDebtor, sVarImage, typConnection)
                End If

                ' A cleared logo needs no parameter, because both update builders write "[Logo] =
                ' NULL". A new logo is converted to bytes and bound as @DebtorImage.
                If typDebtor._LogoHasChanged Then
                    If typDebtor.Logo Is Nothing Then
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    Else
                        oParams.Item(sVarImage) = clsImages.ImageToBytes(typDebtor.Logo, EImageDocType.Debtor, typConnection)
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL, oParams)
                    End If
                Else
                    ' When the logo is unchanged, neither UPDATE builder adds a Logo assignment,
                    ' so the stored image stays as it is and no parameter is bound.
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                ' Notification events are saved only after the batch, and each one is skipped once
                ' bOK turns False.
                If lstNotificationEvents IsNot Nothing Then
                    For Each typNotificationEvent As cls_EventSetup In lstNotificationEvents
                        If bOK = True Then
                            bOK = SaveDebtorNotificationEvent(typDebtor, typNotificationEvent, typConnection, eMode)
                        End If
                    Next
                End If
            End If

            ' This condition is the exact complement of the UPDATE choice above. The translation
            ' row is therefore written only when the non-multilingual UPDATE has skipped the text
            ' columns.
            If bOK AndAlso Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then
                bOK = clsDebtor_ML.Update_Debtor_ML(typDebtor, typConnection)
            End If

            If bOK Then
                bOK = clsDebtorGLAccount.SaveDebtorGLAccounts(typDebtor, typConnection)
            End If

            '********************************************************************************
            '* Name: Sender Receiver
            '*
            '* Contents:
            '*
            '* Auto create the details of Sender/Receiver ..etc
            '*
            '********************************************************************************
            If bOK And typDebtor._CreateSenderReceiver = True Then
                sSQL = "EXEC dbo.CreateSendRecvFromDebtor " & typDebtor.ID
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'save custom fields
            If bOK And typDebtor.CustomFields.CustomFieldValues.Count > 0 Then
                ' Unlike the insert path, the custom-field record keeps the ID and DebtorID it was
                ' loaded with.
                bOK = clsDebtorCustomField.SaveDebtorCustomField(typDebtor.CustomFields, typConnection)
            End If

            'added for Debtor/Sub-Contractor
            If bOK Then
                bOK = clsDebtorSubcontractor.SaveDebtorSubcontractor(typDebtor, typConnection)
            End If

            If bOK Then
                bOK = clsDebtorDocumentFormat.SaveDebtorDocumentFormat(typDebtor, typConnection)
            End If

            'When the debtor is deactivated, need to deactivate the respective WMS Principal
            If bOK And typDebtor.Active = 0 Then
                sSQL = " UPDATE [WMS_Principal]" _
                    & " SET [Active] = " & typDebtor.Active _
                    & " WHERE WMS_Principal.CustomerID = " & typDebtor.ID
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' A failed commit falls into the same rollback-and-report path as a failed step, and
            ' the final bOK is returned.
            If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            Return bOK
        Catch ex As System.Exception
            ' This method always began the transaction, so an exception always rolls it back here.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function
    '********************************************************************************
    '* Name: SaveEmails
    '*
    '* Contents:
    '*
    '* This function to insert or update email details
    '*
    '********************************************************************************
    Public Shared Function SaveEmails(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                      Optional ByVal eMode As LANTAVIA.Enums.enumFormOpeningMode = enumFormOpeningMode.Insert) As String
        ' Builds, but does not run, the save statements for every email address on the entity and
        ' returns them concatenated. An empty array yields an empty string. Each address is first
        ' stamped with ReferenceType.Debtor and the debtor's ID, so its statement points at this
        ' debtor.
        Dim sSQL As String = ""
        Try
            For iIndex As Integer = 0 To typDebtor.EmailAddresses.Length - 1
                With typDebtor.EmailAddresses(iIndex)
                    ' A debtor whose ID is 0 has no stored row yet, so every email's ID is reset
                    ' to 0 and no address carries over a stored ID.
                    If typDebtor.ID = 0 Then
                        .ID = 0
                    End If
                    .ReferenceType = ReferenceType.Debtor
                    .ReferenceID = typDebtor.ID
                    ' In Insert mode, the reference is emitted as the SQL variable @DebtorID
                    ' instead of the numeric ID. This works only inside a batch that declares
                    ' @DebtorID, as InsertDebtor's second batch does.
                    If eMode = enumFormOpeningMode.Insert Then
                        ._SQL_ReferenceID = "@DebtorID"
                    End If
                End With

                ' If an exception occurs part way through, the Catch reports it and the text built
                ' for the earlier addresses is still returned.
                sSQL = sSQL & clsEmail.GetSQL_SaveEmail(typDebtor.EmailAddresses(iIndex), typConnection)
            Next

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
    '********************************************************************************
    '* Name: SaveTelephoneNumbers
    '*
    '* Contents:
    '*
    '* This function to insert or update telephone details
    '*
    '********************************************************************************
    Public Shared Function SaveTelephoneNumbers(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                Optional ByVal eMode As LANTAVIA.Enums.enumFormOpeningMode = enumFormOpeningMode.Insert) As String
        ' Applies the same stamping rules as SaveEmails, including the ID reset for a debtor with
        ' ID 0 and the @DebtorID reference in Insert mode. The statements are built by
        ' clsTelephone for each telephone number, and the method returns the concatenated text
        ' without executing it.
        Dim sSQL As String = ""
        Try
            For iIndex As Integer = 0 To typDebtor.TelephoneNumbers.Length - 1
                With typDebtor.TelephoneNumbers(iIndex)
                    If typDebtor.ID = 0 Then
                        .ID = 0
                    End If
                    .ReferenceType = ReferenceType.Debtor
                    .ReferenceID = typDebtor.ID
                    If eMode = enumFormOpeningMode.Insert Then
                        ._SQL_ReferenceID = "@DebtorID"
                    End If
                End With

                sSQL = sSQL & clsTelephone.GetSQL_SaveTelephone(typDebtor.TelephoneNumbers(iIndex), typConnection)
            Next

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
    '********************************************************************************
    '* Name: SaveDebtorCommsDetails
    '*
    '* Contents:
    '*
    '* This function to insert or update Debtor Comms Details
    '*
    '********************************************************************************
    Public Shared Function SaveDebtorCommsDetails(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                  Optional ByVal eMode As LANTAVIA.Enums.enumFormOpeningMode = enumFormOpeningMode.Insert) As String
        ' Follows the SaveEmails pattern, except that comms details are linked through DebtorID
        ' and _SQL_DebtorID instead of a reference type and reference ID. The concatenated SQL is
        ' returned, not executed.
        Dim sSQL As String = ""
        Try
            For iIndex As Integer = 0 To typDebtor.DebtorCommsDetails.Length - 1
                With typDebtor.DebtorCommsDetails(iIndex)
                    If typDebtor.ID = 0 Then
                        .ID = 0
                    End If
                    .DebtorID = typDebtor.ID
                    If eMode = enumFormOpeningMode.Insert Then
                        ._SQL_DebtorID = "@DebtorID"
                    End If
                End With

                sSQL = sSQL & clsDebtorCommsDetails.GetSQL_SaveDebtorCommsDetails(typDebtor.DebtorCommsDetails(iIndex), typConnection)
            Next

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
    '********************************************************************************
    '* Name: SaveDebtorDeliveryChargeAccountDetails
    '*
    '* Contents:
    '*
    '* This function to insert or update Debtor Delivery Charge Account details
    '*
    '********************************************************************************
    Private Shared Function SaveDebtorDeliveryChargeAccountDetails(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                                                   ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Passes the entity's delivery charge account collection to clsDeliveryChargeAccount and
        ' returns that SQL text unchanged. If the call throws, the handler runs and the function
        ' ends without a Return, so VB returns Nothing for the String. SaveDebtor's "&"
        ' concatenation treats that Nothing as an empty string.
        Try

            '*** structure changed 2207041
            Return clsDeliveryChargeAccount.SaveDebtorDeliveryChargeAccountDetails(typDebtor._typDeliveryChargeAccounts, typConnection)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    '********************************************************************************
    '* Name: SaveDebtorNotificationEvent
    '*
    '* Contents:
    '*
    '********************************************************************************
    Public Shared Function SaveDebtorNotificationEvent(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                                       ByVal typEventSetup As LANTAVIA.Entities.cls_EventSetup,
                                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                       Optional ByVal eMode As LANTAVIA.Enums.enumFormOpeningMode = enumFormOpeningMode.Insert) As Boolean

        ' Saves one notification event and its field setups for this debtor. Whether to insert,
        ' delete or update is decided by looking up the stored event by ID, and a looked-up ID of
        ' 0 is treated as meaning no stored event exists.
        Dim bOK As Boolean = False
        Try
            ' DebtorID is stamped before any write, so an inserted or updated event belongs to
            ' this debtor.
            typEventSetup.DebtorID = typDebtor.ID
            ' The event's deleted flag is captured once here so the field loop below can apply it
            ' to every field setup.
            Dim bEventIsDeleted As Boolean = typEventSetup._Deleted
            Dim typFoundEventSetup As cls_EventSetup = clsEventSetup.GetEventSetup(typEventSetup.ID, typConnection)
            Dim lEventSetupID As Long = typFoundEventSetup.ID
            ' The event is not stored and not deleted, so it is inserted. If it is deleted, it is
            ' deleted whether stored or not. If it is stored and not deleted, it is updated. For
            ' example, an event with ID 0 that the user added and then removed has _Deleted set,
            ' so it goes to DeleteEventSetup.
            If lEventSetupID = 0 AndAlso Not typEventSetup._Deleted Then
                bOK = clsEventSetup.InsertEventSetup(typEventSetup, typConnection, True)
                ' After an insert, the new event's key is taken from the connector's Identity and
                ' given to new field setups below. On update or delete, lEventSetupID stays as the
                ' stored ID.
                lEventSetupID = typConnection.dbcConnector.Identity
            ElseIf typEventSetup._Deleted Then
                'Notification got Deleted
                bOK = clsEventSetup.DeleteEventSetup(typEventSetup, typConnection, True)
            Else
                bOK = clsEventSetup.UpdateEventSetup(typEventSetup, typConnection, True)
            End If

            If bOK Then
                ' A deleted event forces deletion of every field setup under it, whatever each
                ' field's own flag says. New field setups get lEventSetupID so they attach to the
                ' event that was just saved. The loop stops at the first failure, and False is
                ' returned.
                For Each typEventFieldSetup As cls_EventFieldSetup In typEventSetup.EventFieldSetupList

                    Dim bShouldDelete As Boolean = bEventIsDeleted OrElse typEventFieldSetup._Deleted
                    Dim typFound As cls_EventFieldSetup = clsEventFieldSetup.GetEventFieldSetup(typEventFieldSetup.ID, typConnection)
                    If typFound.ID = 0 AndAlso Not bShouldDelete Then
                        typEventFieldSetup.EventSetupID = lEventSetupID
                        bOK = clsEventFieldSetup.InsertEventFieldSetup(typEventFieldSetup, typConnection, True)
                    ElseIf bShouldDelete Then
                        bOK = clsEventFieldSetup.DeleteEventFieldSetup(typEventFieldSetup, typConnection, True)
                    Else
                        bOK = clsEventFieldSetup.UpdateEventFieldSetup(typEventFieldSetup, typConnection, True)
                    End If

                    If Not bOK Then Exit For
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function
#End Region

#Region "***************DELETE Methods***************"
    '********************************************************************************
    '* Name: GetDebtorNo
    '*
    '* Contents:
    '*
    '*Returns the DebtorNo of the specified debtor
    '*
    '********************************************************************************
    Private Shared Function GetDebtorNo(ByVal lDebtorID As Long,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sDebtorNo As String = ""

        Try
            Dim sSQL As String = ""

            sSQL = "Select [DebtorNo] FROM [Debtor] WHERE [ID] = " & lDebtorID

            With typConnection.dbcConnector
                Dim dstDebtor As DataSet
                dstDebtor = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dstDebtor)
                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        sDebtorNo = dstDebtor.Tables(0).Rows(0).Item("DebtorNo").ToString
                    Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sDebtorNo
    End Function
#End Region

#Region "***************Populate Methods***************"
    '********************************************************************************
    '* Name: GetDebtorField
    '*
    '* Contents:
    '*
    '* Return desired field value of the specified debtor record
    '*
    '********************************************************************************
    Public Shared Function GetDebtorField(ByVal sFieldName As String,
                                          ByVal lDebtorID As Long,
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' sFieldName is spliced into the SELECT and is also used to find the result column, so it
        ' must be a bare Debtor column name. For example, "ABN" with ID 7 gives "Select ABN FROM
        ' Debtor WHERE ID = 7" and reads column ABN. A bracketed or aliased name would not match
        ' the result column, and the lookup would throw into the Catch. The value comes from the
        ' base table untranslated, and a NULL becomes an empty string through ToString.
        Dim sField As String = ""

        Try
            Dim sSQL As String = ""

            sSQL = "Select " & sFieldName & " FROM Debtor WHERE ID = " & lDebtorID

            Dim dstDebtor As DataSet
            dstDebtor = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDebtor)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    sField = dstDebtor.Tables(0).Rows(0).Item(sFieldName).ToString
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sField
    End Function

    '********************************************************************************
    '* Name: Populate_Debtor
    '*
    '* Contents:
    '*
    '*This function loads DebtorEntity class with selected Debtor data
    '*
    '********************************************************************************
    Public Shared Function Populate_Debtor(ByVal dstDataset As DataSet,
                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                           Optional ByVal lRow As Long = 0,
                                           Optional ByVal bGetLogo As Boolean = False) _
                                           As LANTAVIA.Entities.cls_Debtor

        ' Maps one row of the first table, chosen by lRow, onto a new entity. When the dataset is
        ' empty or failed, the new, unpopulated entity is returned. Every column read here must be
        ' in the dataset's SELECT, and GetSQL_Debtor selects each of them, selecting Logo only
        ' when bGetLogo is true.
        Dim typDebtor As New LANTAVIA.Entities.cls_Debtor
        Try
            With typConnection
                Select Case .dbcConnector.DatasetIsEmpty(dstDataset)
                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        With dstDataset.Tables(0).Rows(lRow)
                            typDebtor.ID = CLng(dstDataset.Tables(0).Rows(lRow).Item("ID"))
                            typDebtor.DebtorNo = .Item("DebtorNo").ToString
                            typDebtor.DebtorName = .Item("DebtorName").ToString
                            ' Columns converted with CLng, CInt, CDbl, CDec or CType have no null
                            ' check. A NULL in any of them raises an exception, the Catch reports
                            ' it, and the entity is returned with only the fields set before that
                            ' column.
                            typDebtor.PostalAddressID = CLng(.Item("PostalAddressID"))
                            typDebtor.PostalBranchID = CLng(.Item("PostalBranchID"))
                            typDebtor.PostalContactPerson = .Item("PostalContactPerson").ToString
                            typDebtor.OperationalAddressID = CLng(.Item("OperationalAddressID"))
                            typDebtor.OperationalBranchID = CLng(.Item("OperationalBranchID"))
                            typDebtor.OperationalContactPerson = .Item("OperationalContactPerson").ToString
                            ' CType converts the stored number to YesNoType without validating it,
                            ' so a value outside the enum's members is kept as it is.
                            typDebtor.OperationalSame = CType(.Item("OperationalSame"), LANTAVIA.Enums.YesNoType)
                            typDebtor.Notes = .Item("Notes").ToString
                            typDebtor.TermsID = CLng(.Item("TermsID"))
                            typDebtor.CreditTypeID = CLng(.Item("CreditTypeID"))
                            typDebtor.CreditLimit = CDbl(.Item("CreditLimit"))
                            ' This one column tolerates NULL and text. ToString turns NULL into
                            ' "", which Val reads as 0. "1500.75" becomes 1500.75 and CInt rounds
                            ' it to 1501, and text that does not start with a number also gives 0.
                            typDebtor.GroupCreditLimit = CInt(Val(.Item("GroupCreditLimit").ToString))
                            typDebtor.AccountStatusID = CLng(.Item("AccountStatusID"))
                            typDebtor.CreditorAppicationlOnFile = CInt(.Item("CreditorAppicationlOnFile"))
                            typDebtor.TaxExemptFlag = CType(.Item("TaxExemptFlag"), LANTAVIA.Enums.YesNoType)
                            typDebtor.TaxExempt = .Item("TaxExempt").ToString
                            typDebtor.SalesDiscountPercentage = CDbl(.Item("SalesDiscountPercentage"))
                            typDebtor.SettlementDiscountPercentage = CDbl(.Item("SettlementDiscountPercentage"))
                            typDebtor.IsParent = CInt(.Item("IsParent"))
                            typDebtor.ParentID = CLng(.Item("ParentID"))
                            typDebtor.CreditCheck = CInt(.Item("CreditCheck"))
                            typDebtor.PricingCodeID = CLng(.Item("PricingCodeID"))
                            typDebtor.ProofOfDelivery = CInt(.Item("ProofOfDelivery"))
                            typDebtor.MinimumOrderValue = CDbl(.Item("MinimumOrderValue"))
                            typDebtor.OrderNoRequired = CInt(.Item("OrderNoRequired"))
                            typDebtor.Partial_BackOrder = CInt(.Item("Partial_BackOrder"))
                            typDebtor.InvoiceTypeID = CLng(.Item("InvoiceTypeID"))
                            typDebtor.PrintInvoice = CType(.Item("PrintInvoice"), LANTAVIA.Enums.YesNoType)
                            typDebtor.InvoiceMethodID = CLng(.Item("InvoiceMethodID"))
                            typDebtor.PaymentDetailID = CLng(.Item("PaymentDetailID"))
                            typDebtor.StatementPrint = CType(.Item("StatementPrint"), LANTAVIA.Enums.YesNoType)
                            typDebtor.SalesGroupID = CLng(.Item("SalesGroupID"))
                            typDebtor.SalesManID = CLng(.Item("SalesManID"))
                            typDebtor.SalesAreaID = CLng(.Item("SalesAreaID"))
                            typDebtor.CustomGroupID = CLng(.Item("CustomGroupID"))
                            ' Nullable dates are assigned only when present. A NULL leaves the
                            ' entity's own initial value for that date in place.
                            If Not IsDBNull(.Item("DateOpened")) Then
                                typDebtor.DateOpened = CDate(.Item("DateOpened"))
                            End If

                            If Not IsDBNull(.Item("DateClosed")) Then
                                typDebtor.DateClosed = CDate(.Item("DateClosed"))
                            End If

                            If Not IsDBNull(.Item("DateReceivership")) Then
                                typDebtor.DateReceivership = CDate(.Item("DateReceivership"))
                            End If
                            typDebtor.CurrencyID = CLng(.Item("CurrencyID"))
                            typDebtor.UserDef1 = .Item("UserDef1").ToString
                            typDebtor.UserDef2 = .Item("UserDef2").ToString
                            typDebtor.UserDef3 = .Item("UserDef3").ToString
                            typDebtor.UserDef4 = .Item("UserDef4").ToString
                            typDebtor.ABN = .Item("ABN").ToString
                            typDebtor.Active = CInt(.Item("Active"))

                            If Not IsDBNull(.Item("LastUpdated")) Then
                                typDebtor.LastUpdated = CDate(.Item("LastUpdated"))
                            End If

                            typDebtor.CurrentBalance = CDbl(.Item("CurrentBalance"))
                            typDebtor.InsuranceFlag = CType(.Item("InsuranceFlag"), LANTAVIA.Enums.YesNoType)
                            typDebtor.InsuranceChargeType = CLng(.Item("InsuranceChargeType"))
                            typDebtor.ApplyDGRateFlag = CType(.Item("ApplyDGRateFlag"), LANTAVIA.Enums.YesNoType)
                            typDebtor.ApplyDGRateChargeType = CLng(.Item("ApplyDGRateChargeType"))
                            typDebtor.DebtorPricingMethod = CLng(.Item("DebtorPricingMethod"))
                            typDebtor.CostCentreID = CLng(.Item("CostCentreID"))
                            typDebtor.DefaultBank = .Item("DefaultBank").ToString
                            typDebtor.DefaultBSB = .Item("DefaultBSB").ToString
                            typDebtor.TaxTypeID = CLng(.Item("TaxTypeID"))
                            typDebtor.FranchiseID = CLng(.Item("FranchiseID"))
                            typDebtor.DaysLateAllowed = CInt(.Item("DaysLateAllowed"))
                            typDebtor.DaysEarlyAllowed = CInt(.Item("DaysEarlyAllowed"))
                            typDebtor.PercUnderAllowed = CDec(.Item("PercUnderAllowed"))
                            typDebtor.PercOverAllowed = CDec(.Item("PercOverAllowed"))
                            typDebtor.CN_Line_CubicMandatory = CType(.Item("CN_Line_CubicMandatory"), LANTAVIA.Enums.YesNoType)
                            typDebtor.CN_Line_WeightMandatory = CType(.Item("CN_Line_WeightMandatory"), LANTAVIA.Enums.YesNoType)
                            typDebtor.AutoPrintEDIConsignment = CType(.Item("AutoPrintEDIConsignment"), LANTAVIA.Enums.YesNoType)
                            typDebtor.AttachConnoteListToInvoiceEmail = CType(.Item("AttachConnoteListToInvoiceEmail"), LANTAVIA.Enums.YesNoType)
                            typDebtor.OverseasDebtor = CType(.Item("OverseasDebtor"), LANTAVIA.Enums.YesNoType)
                            typDebtor.InvoiceIntervalID = CLng(.Item("InvoiceIntervalID"))
                            typDebtor.ConsignmentPricingMethod = CLng(.Item("ConsignmentPricingMethod"))
                            typDebtor.WeightBasicChargeMethod = CLng(.Item("WeightBasicChargeMethod"))
                            typDebtor.CompBranch = .Item("CompBranch").ToString

                            ' The Logo column exists in the row only when the SELECT was built
                            ' with the same bGetLogo, so this read is guarded by that flag. A NULL
                            ' logo is stored on the entity as Nothing.
                            If bGetLogo Then
                                If Not IsDBNull(.Item("Logo")) Then
                                    typDebtor.Logo = clsImages.BytesToImage(CType(.Item("Logo"), Byte()), typConnection)
                                Else
                                    typDebtor.Logo = Nothing
                                End If
                            End If

                            typDebtor.UseLogoOnDespatchDoc = CType(.Item("UseLogoOnDespatchDoc"), LANTAVIA.Enums.YesNoType)
                            typDebtor.DespatchCopyNames = .Item("DespatchCopyNames").ToString
                            typDebtor.OverrideDefaultDespatchCopyNames = CType(.Item("OverrideDefaultDespatchCopyNames"), LANTAVIA.Enums.YesNoType)
                            typDebtor.DeliveryRunID = CLng(.Item("DeliveryRunID"))
                            typDebtor.AltCustomerGroupID = CLng(.Item("AltCustomerGroupID"))
                            typDebtor.AutoPrintConsignment = CType(.Item("AutoPrintConsignment"), Integer)
                            typDebtor.ConsignPrinterName = .Item("ConsignPrinterName").ToString
                            typDebtor.AutoPrintConsignLabel = CType(.Item("AutoPrintConsignLabel"), Integer)
                            typDebtor.LabelPrinterName = .Item("LabelPrinterName").ToString
                            typDebtor.ItemCommodityID = CLng(.Item("ItemCommodityID"))
                            typDebtor.PalletCommodityID = CLng(.Item("PalletCommodityID"))
                            typDebtor.UseLogoDangerousGoodsDoc = CType(.Item("UseLogoDangerousGoodsDoc"), LANTAVIA.Enums.YesNoType)
                            typDebtor.CustomMessageDG = .Item("CustomMessageDG").ToString
                            typDebtor.UseCustomMessageDG = CType(.Item("UseCustomMessageDG"), YesNoType)
                            If Not IsDBNull(.Item("FixedPricingDate")) Then
                                typDebtor.FixedPricingDate = CDate(.Item("FixedPricingDate"))
                            End If
                            typDebtor.DeliverySequenceInRun = CInt(.Item("DeliverySequenceInRun"))
                            typDebtor.DocumentCopies = CInt(.Item("DocumentCopies"))
                            typDebtor.StockReturnOnHold = CType(.Item("StockReturnOnHold"), YesNoType)
                            If Not IsDBNull(.Item("TradingName")) Then
                                typDebtor.TradingName = CType(.Item("TradingName"), String)
                            End If
                            typDebtor.DelivDocPrintPickFees = CType(.Item("DelivDocPrintPickFees"), YesNoType)
                            typDebtor.DelivDocPrintFreightCharges = CType(.Item("DelivDocPrintFreightCharges"), YesNoType)
                            typDebtor.DelivDocPrintProductSell = CType(.Item("DelivDocPrintProductSell"), YesNoType)

                            typDebtor.MinShelfLifePerc = CInt(.Item("MinShelfLifePerc"))
                            typDebtor.ConsignBarcodeFmtID = CLng(.Item("ConsignBarcodeFmtID"))
                            typDebtor.PromptAddConsignments = CType(.Item("PromptAddConsignments"), YesNoType)
                            typDebtor.ShowSKUInInvoiceAttachment = CType(.Item("ShowSKUInInvoiceAttachment"), YesNoType)
                            typDebtor.WMSInvoicePrintingFormatID = CLng(.Item("WMSInvoicePrintingFormatID"))
                            typDebtor.WMSInvoiceEmailFormatID = CLng(.Item("WMSInvoiceEmailFormatID"))
                            typDebtor.ConsignmentPickupOptionID = CLng(.Item("ConsignmentPickupOptionID"))
                            typDebtor.AttachInvoiceSummary = CType(.Item("AttachInvoiceSummary"), YesNoType)
                            typDebtor.StatementOutstandingInvOnly = CType(.Item("StatementOutstandingInvOnly"), YesNoType)
                            typDebtor.InvoiceParent = CInt(.Item("InvoiceParent"))
                            typDebtor.FreeStorageDays = CInt(.Item("FreeStorageDays"))
                            typDebtor.MinTrolleyLevel = CInt(.Item("MinTrolleyLevel"))
                            typDebtor.UseDebtorRateOnlyFlag = CType(.Item("UseDebtorRateOnlyFlag"), YesNoType)
                            typDebtor.SundryFlag = CType(.Item("SundryFlag"), YesNoType)
                            typDebtor.SupportFeeIncasePerc = CDec(.Item("SupportFeeIncasePerc"))
                            typDebtor.ExternalIdentifier = .Item("ExternalIdentifier").ToString
                            typDebtor.RequireEPGFlag = CType(.Item("RequireEPGFlag"), YesNoType)
                            typDebtor.EDIResponseNonImported = CType(.Item("EDIResponseNonImported"), YesNoType)
                            typDebtor.AllowConsolidatedPricing = CType(.Item("AllowConsolidatedPricing"), YesNoType)
                            typDebtor.FinancedFlag = CType(.Item("FinancedFlag"), YesNoType)
                            typDebtor.FinanceBankAccountID = CLng(.Item("FinanceBankAccountID"))
                            'Debtor table - Terms field is using ParamVar, so this is the one that need to populate into the new TradingTerms
                            typDebtor._TradingTerms = clsParamVar.GetClass(typConnection, "TRADING_TERMS", typDebtor.TermsID, False)

                            If Not IsDBNull(.Item("BillingAccount")) Then
                                typDebtor.BillingAccount = CType(.Item("BillingAccount"), String)
                            End If

                            ' A NULL here becomes an empty string, which is also what ToString
                            ' alone would give for DBNull. The WMS and TMS reference numbers below
                            ' use the same rule through If.
                            If Not IsDBNull(.Item("DefaultFileLocation")) Then
                                typDebtor.DefaultFileLocation = .Item("DefaultFileLocation").ToString
                            Else
                                typDebtor.DefaultFileLocation = ""
                            End If

                            typDebtor.WMSReferenceNumber = If(IsDBNull(.Item("WMSReferenceNumber")),
                                                                    String.Empty, .Item("WMSReferenceNumber").ToString)
                            typDebtor.TMSReferenceNumber = If(IsDBNull(.Item("TMSReferenceNumber")),
                                                                    String.Empty, .Item("TMSReferenceNumber").ToString)
                            If Not IsDBNull(.Item("PickupCutOffTime")) Then
                                typDebtor.PickupCutOffTime = CDate(.Item("PickupCutOffTime"))
                            End If
                        End With
                    Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typDebtor
    End Function
#End Region

#Region "***************SQL Methods***************"
    '********************************************************************************
    '* Name: GetSQL_Update_Debtor_NonML
    '*
    '* Contents:
    '*
    '*This function generate update Debtor sql for non multi-lingual version
    '*
    '********************************************************************************
    Public Shared Function GetSQL_Update_Debtor_NonML(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                                      ByVal sImageName As String,
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Builds the UPDATE used when editing in a non-default language. The text columns that
        ' GetSQL_Debtor reads through the translation join are left out, so their base-language
        ' values stay. Neither UPDATE touches CurrentBalance, and within this class the balance
        ' changes only through GetSQL_Update_DebtorCurrentBalance. Numbers and YesNoType values
        ' are concatenated directly, with enums written as their underlying numbers, while strings
        ' and dates go through the connector's Str2SQL and Date2SQL.
        Dim sSQL As String = ""
        Try
            With typDebtor
                sSQL = " UPDATE [Debtor] "
                sSQL = sSQL & " Set "
                sSQL = sSQL & "  [PostalAddressID] = " & .PostalAddressID
                sSQL = sSQL & ", [PostalBranchID] = " & .PostalBranchID
                sSQL = sSQL & ", [OperationalAddressID] = " & .OperationalAddressID
                sSQL = sSQL & ", [OperationalSame] = " & .OperationalSame
                sSQL = sSQL & ", [OperationalBranchID] = " & .OperationalBranchID
                sSQL = sSQL & ", [TermsID] = " & .TermsID
                sSQL = sSQL & ", [CreditTypeID] = " & .CreditTypeID
                sSQL = sSQL & ", [CreditLimit] = " & .CreditLimit
                sSQL = sSQL & ", [GroupCreditLimit] = " & .GroupCreditLimit
                sSQL = sSQL & ", [AccountStatusID] = " & .AccountStatusID
                sSQL = sSQL & ", [CreditorAppicationlOnFile] = " & .CreditorAppicationlOnFile
                sSQL = sSQL & ", [TaxExemptFlag] = " & .TaxExemptFlag
                sSQL = sSQL & ", [SalesDiscountPercentage] = " & .SalesDiscountPercentage
                sSQL = sSQL & ", [SettlementDiscountPercentage] = " & .SettlementDiscountPercentage
                sSQL = sSQL & ", [IsParent] = " & .IsParent
                sSQL = sSQL & ", [ParentID] = " & .ParentID
                sSQL = sSQL & ", [CreditCheck] = " & .CreditCheck
                sSQL = sSQL & ", [PricingCodeID] = " & .PricingCodeID
                sSQL = sSQL & ", [ProofOfDelivery] = " & .ProofOfDelivery
                sSQL = sSQL & ", [MinimumOrderValue] = " & .MinimumOrderValue
                sSQL = sSQL & ", [OrderNoRequired] = " & .OrderNoRequired
                sSQL = sSQL & ", [Partial_BackOrder] = " & .Partial_BackOrder
                sSQL = sSQL & ", [InvoiceTypeID] = " & .InvoiceTypeID
                sSQL = sSQL & ", [PrintInvoice] = " & .PrintInvoice
                sSQL = sSQL & ", [InvoiceMethodID] = " & .InvoiceMethodID
                sSQL = sSQL & ", [PaymentDetailID] = " & .PaymentDetailID
                sSQL = sSQL & ", [StatementPrint] = " & .StatementPrint
                sSQL = sSQL & ", [SalesGroupID] = " & .SalesGroupID
                sSQL = sSQL & ", [SalesManID] = " & .SalesManID
                sSQL = sSQL & ", [SalesAreaID] = " & .SalesAreaID
                sSQL = sSQL & ", [CustomGroupID] = " & .CustomGroupID
                sSQL = sSQL & ", [DateOpened] = " & typConnection.dbcConnector.Date2SQL(.DateOpened)
                sSQL = sSQL & ", [DateClosed] = " & typConnection.dbcConnector.Date2SQL(.DateClosed)
                sSQL = sSQL & ", [DateReceivership] = " & typConnection.dbcConnector.Date2SQL(.DateReceivership)
                sSQL = sSQL & ", [CurrencyID] = " & .CurrencyID
                sSQL = sSQL & ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
                sSQL = sSQL & ", [Active] = " & .Active
                ' LastUpdated is set from the database server's clock, not from the entity's
                ' LastUpdated value.
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [InsuranceFlag] = " & .InsuranceFlag
                sSQL = sSQL & ", [InsuranceChargeType] = " & .InsuranceChargeType
                sSQL = sSQL & ", [ApplyDGRateFlag] = " & .ApplyDGRateFlag
                sSQL = sSQL & ", [ApplyDGRateChargeType] = " & .ApplyDGRateChargeType
                sSQL = sSQL & ", [DebtorPricingMethod] = " & .DebtorPricingMethod
                sSQL = sSQL & ", [CostCentreID] = " & .CostCentreID
                sSQL = sSQL & ", [DefaultBank] = " & typConnection.dbcConnector.Str2SQL(.DefaultBank)
                sSQL = sSQL & ", [DefaultBSB] = " & typConnection.dbcConnector.Str2SQL(.DefaultBSB)
                'replace Debtor.TaxApplicableID with TaxTypeID
                sSQL = sSQL & ", [TaxTypeID] = " & .TaxTypeID
                sSQL = sSQL & ", [FranchiseID] = " & .FranchiseID
                sSQL = sSQL & ", [DaysLateAllowed] = " & .DaysLateAllowed
                sSQL = sSQL & ", [DaysEarlyAllowed] = " & .DaysEarlyAllowed
                sSQL = sSQL & ", [PercUnderAllowed] = " & .PercUnderAllowed
                sSQL = sSQL & ", [PercOverAllowed] = " & .PercOverAllowed
                sSQL = sSQL & ", [CN_Line_CubicMandatory] = " & .CN_Line_CubicMandatory
                sSQL = sSQL & ", [CN_Line_WeightMandatory] = " & .CN_Line_WeightMandatory
                sSQL = sSQL & ", [AutoPrintEDIConsignment] = " & .AutoPrintEDIConsignment
                sSQL = sSQL & ", [AttachConnoteListToInvoiceEmail] = " & .AttachConnoteListToInvoiceEmail
                sSQL = sSQL & ", [OverseasDebtor] = " & .OverseasDebtor
                sSQL = sSQL & ", [InvoiceIntervalID] = " & .InvoiceIntervalID
                sSQL = sSQL & ", [ConsignmentPricingMethod] = " & .ConsignmentPricingMethod
                sSQL = sSQL & ", [WeightBasicChargeMethod] = " & .WeightBasicChargeMethod
                'change the logic to insert null from hashtable
                If ._LogoHasChanged Then
                    ' The Logo assignment is added only when the logo changed. Otherwise the
                    ' stored image is kept. A cleared logo is written as NULL, as in
                    ' GetSQL_Update_Debtor, since SaveDebtor binds no parameter for it.
                    If .Logo Is Nothing Then
                        sSQL = sSQL & ", [Logo] = NULL "
                    Else
                        sSQL = sSQL & ", [Logo] = " & sImageName
                    End If
                End If
                sSQL = sSQL & ", [UseLogoOnDespatchDoc] = " & .UseLogoOnDespatchDoc
                ' Trim(Environment.NewLine) converts the string to its characters, so only
                ' carriage returns and line feeds are trimmed from the ends, and spaces are kept.
                sSQL = sSQL & ", [DespatchCopyNames] = " & typConnection.dbcConnector.Str2SQL(.DespatchCopyNames.Trim(Environment.NewLine))
                sSQL = sSQL & ", [OverrideDefaultDespatchCopyNames] = " & .OverrideDefaultDespatchCopyNames
                sSQL = sSQL & ", [DeliveryRunID] = " & .DeliveryRunID
                sSQL = sSQL & ", [AltCustomerGroupID] = " & .AltCustomerGroupID
                sSQL = sSQL & ", [AutoPrintConsignment] = " & .AutoPrintConsignment
                sSQL = sSQL & ", [ConsignPrinterName] = " & typConnection.dbcConnector.Str2SQL(.ConsignPrinterName)
                sSQL = sSQL & ", [AutoPrintConsignLabel] = " & .AutoPrintConsignLabel
                sSQL = sSQL & ", [LabelPrinterName] = " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
                sSQL = sSQL & ", [ItemCommodityID] = " & .ItemCommodityID
                sSQL = sSQL & ", [PalletCommodityID] = " & .PalletCommodityID
                sSQL = sSQL & ", [UseLogoDangerousGoodsDoc] = " & .UseLogoDangerousGoodsDoc
                sSQL = sSQL & ", [CustomMessageDG] = " & typConnection.dbcConnector.Str2SQL(.CustomMessageDG)
                sSQL = sSQL & ", [UseCustomMessageDG] = " & .UseCustomMessageDG
                sSQL = sSQL & ", [FixedPricingDate] = " & typConnection.dbcConnector.Date2SQL(.FixedPricingDate)
                sSQL = sSQL & ", [DeliverySequenceInRun] = " & .DeliverySequenceInRun
                sSQL = sSQL & ", [DocumentCopies] = " & .DocumentCopies
                sSQL = sSQL & ", [StockReturnOnHold] = " & .StockReturnOnHold

                sSQL = sSQL & ", [TradingName] = " & typConnection.dbcConnector.Str2SQL(.TradingName)

                sSQL = sSQL & ", [DelivDocPrintPickFees] = " & .DelivDocPrintPickFees
                sSQL = sSQL & ", [DelivDocPrintFreightCharges] = " & .DelivDocPrintFreightCharges
                sSQL = sSQL & ", [DelivDocPrintProductSell] = " & .DelivDocPrintProductSell
                sSQL = sSQL & ", [MinShelfLifePerc] = " & .MinShelfLifePerc
                sSQL = sSQL & ", [ConsignBarcodeFmtID] = " & .ConsignBarcodeFmtID
                sSQL = sSQL & ", [PromptAddConsignments] = " & .PromptAddConsignments
                sSQL = sSQL & ", [ShowSKUInInvoiceAttachment] = " & .ShowSKUInInvoiceAttachment
                sSQL = sSQL & ", [WMSInvoicePrintingFormatID] = " & .WMSInvoicePrintingFormatID
                sSQL = sSQL & ", [WMSInvoiceEmailFormatID] = " & .WMSInvoiceEmailFormatID
                sSQL = sSQL & ", [ConsignmentPickupOptionID] = " & .ConsignmentPickupOptionID
                sSQL = sSQL & ", [AttachInvoiceSummary] = " & .AttachInvoiceSummary
                sSQL = sSQL & ", [StatementOutstandingInvOnly] = " & .StatementOutstandingInvOnly
                sSQL = sSQL & ", [InvoiceParent] = " & .InvoiceParent
                sSQL = sSQL & ", [FreeStorageDays] = " & .FreeStorageDays
                sSQL = sSQL & ", [MinTrolleyLevel] = " & .MinTrolleyLevel
                sSQL = sSQL & ", [UseDebtorRateOnlyFlag] = " & .UseDebtorRateOnlyFlag
                sSQL = sSQL & ", [SundryFlag] = " & .SundryFlag
                sSQL = sSQL & ", [SupportFeeIncasePerc] = " & .SupportFeeIncasePerc
                sSQL = sSQL & ", [ExternalIdentifier] = " & typConnection.dbcConnector.Str2SQL(.ExternalIdentifier)
                sSQL = sSQL & ", [RequireEPGFlag] = " & .RequireEPGFlag
                sSQL = sSQL & ", [EDIResponseNonImported] = " & .EDIResponseNonImported
                sSQL = sSQL & ", [AllowConsolidatedPricing] = " & .AllowConsolidatedPricing
                sSQL = sSQL & ", [FinancedFlag] = " & .FinancedFlag
                sSQL = sSQL & ", [FinanceBankAccountID] = " & .FinanceBankAccountID

                sSQL = sSQL & ", [BillingAccount] = " & typConnection.dbcConnector.Str2SQL(.BillingAccount)
                sSQL = sSQL & ", [DefaultFileLocation] = " & typConnection.dbcConnector.Str2SQL(.DefaultFileLocation)

                sSQL = sSQL & ", [WMSReferenceNumber] = " & typConnection.dbcConnector.Str2SQL(.WMSReferenceNumber)
                sSQL = sSQL & ", [TMSReferenceNumber] = " & typConnection.dbcConnector.Str2SQL(.TMSReferenceNumber)
                sSQL = sSQL & ", [PickupCutOffTime] = " & typConnection.dbcConnector.Date2SQL(.PickupCutOffTime)

                ' The row is matched by the entity's ID alone, so ID must already hold the stored
                ' key when this text is built.
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
    '********************************************************************************
    '* Name: GetSQL_Update_Debtor
    '*
    '* Contents:
    '*
    '*This function generate update Debtor sql
    '*
    '********************************************************************************
    Public Shared Function GetSQL_Update_Debtor(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                                ByVal sImageName As String,
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Writes every editable Debtor column, including DebtorNo, DebtorName and the other
        ' translatable text columns, for the case that SaveDebtor sends to the base table.
        ' CurrentBalance is left out, as in the non-multilingual version.
        Dim sSQL As String = ""
        Try
            With typDebtor
                sSQL = " UPDATE [Debtor] "
                sSQL = sSQL & " Set "
                sSQL = sSQL & "  [DebtorNo] = " & typConnection.dbcConnector.Str2SQL(.DebtorNo)
                sSQL = sSQL & ", [DebtorName] = " & typConnection.dbcConnector.Str2SQL(.DebtorName)
                sSQL = sSQL & ", [PostalAddressID] = " & .PostalAddressID
                sSQL = sSQL & ", [PostalBranchID] = " & .PostalBranchID
                sSQL = sSQL & ", [PostalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                sSQL = sSQL & ", [OperationalAddressID] = " & .OperationalAddressID
                sSQL = sSQL & ", [OperationalBranchID] = " & .OperationalBranchID
                sSQL = sSQL & ", [OperationalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                sSQL = sSQL & ", [OperationalSame] = " & .OperationalSame
                sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", [TermsID] = " & .TermsID
                sSQL = sSQL & ", [CreditTypeID] = " & .CreditTypeID
                sSQL = sSQL & ", [CreditLimit] = " & .CreditLimit
                sSQL = sSQL & ", [GroupCreditLimit] = " & .GroupCreditLimit
                sSQL = sSQL & ", [AccountStatusID] = " & .AccountStatusID
                sSQL = sSQL & ", [CreditorAppicationlOnFile] = " & .CreditorAppicationlOnFile
                sSQL = sSQL & ", [TaxExemptFlag] = " & .TaxExemptFlag
                sSQL = sSQL & ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
                sSQL = sSQL & ", [SalesDiscountPercentage] = " & .SalesDiscountPercentage
                sSQL = sSQL & ", [SettlementDiscountPercentage] = " & .SettlementDiscountPercentage
                sSQL = sSQL & ", [IsParent] = " & .IsParent
                sSQL = sSQL & ", [ParentID] = " & .ParentID
                sSQL = sSQL & ", [CreditCheck] = " & .CreditCheck
                sSQL = sSQL & ", [PricingCodeID] = " & .PricingCodeID
                sSQL = sSQL & ", [ProofOfDelivery] = " & .ProofOfDelivery
                sSQL = sSQL & ", [MinimumOrderValue] = " & .MinimumOrderValue
                sSQL = sSQL & ", [OrderNoRequired] = " & .OrderNoRequired
                sSQL = sSQL & ", [Partial_BackOrder] = " & .Partial_BackOrder
                sSQL = sSQL & ", [InvoiceTypeID] = " & .InvoiceTypeID
                sSQL = sSQL & ", [PrintInvoice] = " & .PrintInvoice
                sSQL = sSQL & ", [InvoiceMethodID] = " & .InvoiceMethodID
                sSQL = sSQL & ", [PaymentDetailID] = " & .PaymentDetailID
                sSQL = sSQL & ", [StatementPrint] = " & .StatementPrint
                sSQL = sSQL & ", [SalesGroupID] = " & .SalesGroupID
                sSQL = sSQL & ", [SalesManID] = " & .SalesManID
                sSQL = sSQL & ", [SalesAreaID] = " & .SalesAreaID
                sSQL = sSQL & ", [CustomGroupID] = " & .CustomGroupID
                sSQL = sSQL & ", [DateOpened] = " & typConnection.dbcConnector.Date2SQL(.DateOpened)
                sSQL = sSQL & ", [DateClosed] = " & typConnection.dbcConnector.Date2SQL(.DateClosed)
                sSQL = sSQL & ", [DateReceivership] = " & typConnection.dbcConnector.Date2SQL(.DateReceivership)
                sSQL = sSQL & ", [CurrencyID] = " & .CurrencyID
                sSQL = sSQL & ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL = sSQL & ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL = sSQL & ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL = sSQL & ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL = sSQL & ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [InsuranceFlag] = " & .InsuranceFlag
                sSQL = sSQL & ", [InsuranceChargeType] = " & .InsuranceChargeType
                sSQL = sSQL & ", [ApplyDGRateFlag] = " & .ApplyDGRateFlag
                sSQL = sSQL & ", [ApplyDGRateChargeType] = " & .ApplyDGRateChargeType
                sSQL = sSQL & ", [DebtorPricingMethod] = " & .DebtorPricingMethod
                sSQL = sSQL & ", [CostCentreID] = " & .CostCentreID
                sSQL = sSQL & ", [DefaultBank] = " & typConnection.dbcConnector.Str2SQL(.DefaultBank)
                sSQL = sSQL & ", [DefaultBSB] = " & typConnection.dbcConnector.Str2SQL(.DefaultBSB)
                'replace Debtor.TaxApplicableID with TaxTypeID
                sSQL = sSQL & ", [TaxTypeID] = " & .TaxTypeID
                sSQL = sSQL & ", [FranchiseID] = " & .FranchiseID
                sSQL = sSQL & ", [DaysLateAllowed] = " & .DaysLateAllowed
                sSQL = sSQL & ", [DaysEarlyAllowed] = " & .DaysEarlyAllowed
                sSQL = sSQL & ", [PercUnderAllowed] = " & .PercUnderAllowed
                sSQL = sSQL & ", [PercOverAllowed] = " & .PercOverAllowed
                sSQL = sSQL & ", [CN_Line_CubicMandatory] = " & .CN_Line_CubicMandatory
                sSQL = sSQL & ", [CN_Line_WeightMandatory] = " & .CN_Line_WeightMandatory
                sSQL = sSQL & ", [AutoPrintEDIConsignment] = " & .AutoPrintEDIConsignment
                sSQL = sSQL & ", [AttachConnoteListToInvoiceEmail] = " & .AttachConnoteListToInvoiceEmail
                sSQL = sSQL & ", [OverseasDebtor] = " & .OverseasDebtor
                sSQL = sSQL & ", [InvoiceIntervalID] = " & .InvoiceIntervalID
                sSQL = sSQL & ", [ConsignmentPricingMethod] = " & .ConsignmentPricingMethod
                sSQL = sSQL & ", [WeightBasicChargeMethod] = " & .WeightBasicChargeMethod
                sSQL = sSQL & ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                If ._LogoHasChanged Then
                    If .Logo Is Nothing Then
                        sSQL = sSQL & ", [Logo] = NULL "
                    Else
                        sSQL = sSQL & ", [Logo] = " & sImageName
                    End If
                End If
                sSQL = sSQL & ", [UseLogoOnDespatchDoc] = " & .UseLogoOnDespatchDoc
                ' Trim with no arguments removes all leading and trailing white space. The insert
                ' and the non-multilingual update trim only carriage returns and line feeds, so
                ' the stored text can differ by which path saved it.
                sSQL = sSQL & ", [DespatchCopyNames] = " & typConnection.dbcConnector.Str2SQL(.DespatchCopyNames.Trim)
                sSQL = sSQL & ", [OverrideDefaultDespatchCopyNames] = " & .OverrideDefaultDespatchCopyNames
                sSQL = sSQL & ", [DeliveryRunID] = " & .DeliveryRunID
                sSQL = sSQL & ", [AltCustomerGroupID] = " & .AltCustomerGroupID

                sSQL = sSQL & ", [AutoPrintConsignment] = " & .AutoPrintConsignment
                sSQL = sSQL & ", [ConsignPrinterName] = " & typConnection.dbcConnector.Str2SQL(.ConsignPrinterName)
                sSQL = sSQL & ", [AutoPrintConsignLabel] = " & .AutoPrintConsignLabel
                sSQL = sSQL & ", [LabelPrinterName] = " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
                sSQL = sSQL & ", [ItemCommodityID] = " & .ItemCommodityID
                sSQL = sSQL & ", [PalletCommodityID] = " & .PalletCommodityID
                sSQL = sSQL & ", [UseLogoDangerousGoodsDoc] = " & .UseLogoDangerousGoodsDoc
                sSQL = sSQL & ", [CustomMessageDG] = " & typConnection.dbcConnector.Str2SQL(.CustomMessageDG)
                sSQL = sSQL & ", [UseCustomMessageDG] = " & .UseCustomMessageDG
                sSQL = sSQL & ", [FixedPricingDate] = " & typConnection.dbcConnector.Date2SQL(.FixedPricingDate)

                sSQL = sSQL & ", [DeliverySequenceInRun] = " & .DeliverySequenceInRun
                sSQL = sSQL & ", [DocumentCopies] = " & .DocumentCopies
                sSQL = sSQL & ", [StockReturnOnHold] = " & .StockReturnOnHold

                sSQL = sSQL & ", [TradingName] = " & typConnection.dbcConnector.Str2SQL(.TradingName)

                sSQL = sSQL & ", [DelivDocPrintPickFees] = " & .DelivDocPrintPickFees
                sSQL = sSQL & ", [DelivDocPrintFreightCharges] = " & .DelivDocPrintFreightCharges
                sSQL = sSQL & ", [DelivDocPrintProductSell] = " & .DelivDocPrintProductSell
                sSQL = sSQL & ", [MinShelfLifePerc] = " & .MinShelfLifePerc
                sSQL = sSQL & ", [ConsignBarcodeFmtID] = " & .ConsignBarcodeFmtID
                sSQL = sSQL & ", [PromptAddConsignments] = " & .PromptAddConsignments
                sSQL = sSQL & ", [ShowSKUInInvoiceAttachment] = " & .ShowSKUInInvoiceAttachment
                sSQL = sSQL & ", [WMSInvoicePrintingFormatID] = " & .WMSInvoicePrintingFormatID
                sSQL = sSQL & ", [WMSInvoiceEmailFormatID] = " & .WMSInvoiceEmailFormatID
                sSQL = sSQL & ", [ConsignmentPickupOptionID] = " & .ConsignmentPickupOptionID
                sSQL = sSQL & ", [AttachInvoiceSummary] = " & .AttachInvoiceSummary
                sSQL = sSQL & ", [StatementOutstandingInvOnly] = " & .StatementOutstandingInvOnly
                sSQL = sSQL & ", [InvoiceParent] = " & .InvoiceParent
                sSQL = sSQL & ", [FreeStorageDays] = " & .FreeStorageDays
                sSQL = sSQL & ", [MinTrolleyLevel] = " & .MinTrolleyLevel
                sSQL = sSQL & ", [UseDebtorRateOnlyFlag] = " & .UseDebtorRateOnlyFlag
                sSQL = sSQL & ", [SundryFlag] = " & .SundryFlag
                sSQL = sSQL & ", [SupportFeeIncasePerc] = " & .SupportFeeIncasePerc
                sSQL = sSQL & ", [ExternalIdentifier] = " & typConnection.dbcConnector.Str2SQL(.ExternalIdentifier)
                sSQL = sSQL & ", [RequireEPGFlag] = " & .RequireEPGFlag
                sSQL = sSQL & ", [EDIResponseNonImported] = " & .EDIResponseNonImported
                sSQL = sSQL & ", [AllowConsolidatedPricing] = " & .AllowConsolidatedPricing
                sSQL = sSQL & ", [FinancedFlag] = " & .FinancedFlag
                sSQL = sSQL & ", [FinanceBankAccountID] = " & .FinanceBankAccountID

                sSQL = sSQL & ", [BillingAccount] = " & typConnection.dbcConnector.Str2SQL(.BillingAccount)
                sSQL = sSQL & ", [DefaultFileLocation] = " & typConnection.dbcConnector.Str2SQL(.DefaultFileLocation)

                sSQL = sSQL & ", [WMSReferenceNumber] = " & typConnection.dbcConnector.Str2SQL(.WMSReferenceNumber)
                sSQL = sSQL & ", [TMSReferenceNumber] = " & typConnection.dbcConnector.Str2SQL(.TMSReferenceNumber)
                sSQL = sSQL & ", [PickupCutOffTime] = " & typConnection.dbcConnector.Date2SQL(.PickupCutOffTime)


                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
    '********************************************************************************
    '* Name: GetSQL_Insert_Debtor
    '*
    '* Contents:
    '*
    '*This function generate the insert Debtor sql
    '*
    '********************************************************************************
    Public Shared Function GetSQL_Insert_Debtor(ByVal typDebtor As LANTAVIA.Entities.cls_Debtor,
                                                ByVal sImageName As String,
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' The column list and the VALUES list are built separately and matched only by position.
        ' Adding or moving a column means changing both lists at the same place, or values land in
        ' the wrong columns. Unlike the updates, this writes CurrentBalance, and it always writes
        ' [Logo] from sImageName. InsertDebtor passes sImageName as either the parameter name
        ' @DebtorImage or the literal NULL.
        Dim sSQL As String = ""
        Try
            With typDebtor


                sSQL = " INSERT INTO [Debtor] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [DebtorNo] "
                sSQL = sSQL & ", [DebtorName] "
                sSQL = sSQL & ", [PostalAddressID] "
                sSQL = sSQL & ", [PostalBranchID] "
                sSQL = sSQL & ", [PostalContactPerson] "
                sSQL = sSQL & ", [OperationalAddressID] "
                sSQL = sSQL & ", [OperationalBranchID] "
                sSQL = sSQL & ", [OperationalContactPerson] "
                sSQL = sSQL & ", [OperationalSame] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & ", [TermsID] "
                sSQL = sSQL & ", [CreditTypeID] "
                sSQL = sSQL & ", [CreditLimit] "
                sSQL = sSQL & ", [GroupCreditLimit] "
                sSQL = sSQL & ", [AccountStatusID] "
                sSQL = sSQL & ", [CreditorAppicationlOnFile] "
                sSQL = sSQL & ", [TaxExemptFlag] "
                sSQL = sSQL & ", [TaxExempt] "
                sSQL = sSQL & ", [SalesDiscountPercentage] "
                sSQL = sSQL & ", [SettlementDiscountPercentage] "
                sSQL = sSQL & ", [IsParent] "
                sSQL = sSQL & ", [ParentID] "
                sSQL = sSQL & ", [CreditCheck] "
                sSQL = sSQL & ", [PricingCodeID] "
                sSQL = sSQL & ", [ProofOfDelivery] "
                sSQL = sSQL & ", [MinimumOrderValue] "
                sSQL = sSQL & ", [OrderNoRequired] "
                sSQL = sSQL & ", [Partial_BackOrder] "
                sSQL = sSQL & ", [InvoiceTypeID] "
                sSQL = sSQL & ", [PrintInvoice] "
                sSQL = sSQL & ", [InvoiceMethodID] "
                sSQL = sSQL & ", [PaymentDetailID] "
                sSQL = sSQL & ", [StatementPrint] "
                sSQL = sSQL & ", [SalesGroupID] "
                sSQL = sSQL & ", [SalesManID] "
                sSQL = sSQL & ", [SalesAreaID] "
                sSQL = sSQL & ", [CustomGroupID] "
                sSQL = sSQL & ", [DateOpened] "
                sSQL = sSQL & ", [DateClosed] "
                sSQL = sSQL & ", [DateReceivership] "
                sSQL = sSQL & ", [CurrencyID] "
                sSQL = sSQL & ", [UserDef1] "
                sSQL = sSQL & ", [UserDef2] "
                sSQL = sSQL & ", [UserDef3] "
                sSQL = sSQL & ", [UserDef4] "
                sSQL = sSQL & ", [ABN] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [CurrentBalance] "
                sSQL = sSQL & ", [InsuranceFlag] "
                sSQL = sSQL & ", [InsuranceChargeType] "
                sSQL = sSQL & ", [ApplyDGRateFlag] "
                sSQL = sSQL & ", [ApplyDGRateChargeType] "
                sSQL = sSQL & ", [DebtorPricingMethod] "
                sSQL = sSQL & ", [CostCentreID] "
                sSQL = sSQL & ", [DefaultBank] "
                sSQL = sSQL & ", [DefaultBSB] "
                'replace Debtor.TaxApplicableID with TaxTypeID
                sSQL = sSQL & ", [TaxTypeID] "
                sSQL = sSQL & ", [FranchiseID] "
                sSQL = sSQL & ", [DaysLateAllowed] "
                sSQL = sSQL & ", [DaysEarlyAllowed] "
                sSQL = sSQL & ", [PercUnderAllowed] "
                sSQL = sSQL & ", [PercOverAllowed] "
                sSQL = sSQL & ", [CN_Line_CubicMandatory] "
                sSQL = sSQL & ", [CN_Line_WeightMandatory] "
                sSQL = sSQL & ", [AutoPrintEDIConsignment] "
                sSQL = sSQL & ", [AttachConnoteListToInvoiceEmail] "
                sSQL = sSQL & ", [OverseasDebtor] "
                sSQL = sSQL & ", [InvoiceIntervalID] "
                sSQL = sSQL & ", [ConsignmentPricingMethod] "
                sSQL = sSQL & ", [WeightBasicChargeMethod] "
                sSQL = sSQL & ", [CompBranch] "
                sSQL = sSQL & ", [Logo] "
                sSQL = sSQL & ", [UseLogoOnDespatchDoc] "
                sSQL = sSQL & ", [DespatchCopyNames] "
                sSQL = sSQL & ", [OverrideDefaultDespatchCopyNames] "
                sSQL = sSQL & ", [DeliveryRunID] "
                sSQL = sSQL & ", [AltCustomerGroupID] "
                sSQL = sSQL & ", [AutoPrintConsignment] "
                sSQL = sSQL & ", [ConsignPrinterName] "
                sSQL = sSQL & ", [AutoPrintConsignLabel] "
                sSQL = sSQL & ", [LabelPrinterName] "
                sSQL = sSQL & ", [ItemCommodityID] "
                sSQL = sSQL & ", [PalletCommodityID] "
                sSQL = sSQL & ", [UseLogoDangerousGoodsDoc] "
                sSQL = sSQL & ", [CustomMessageDG] "
                sSQL = sSQL & ", [UseCustomMessageDG] "
                sSQL = sSQL & ", [FixedPricingDate] "
                sSQL = sSQL & ", [DeliverySequenceInRun] "
                sSQL = sSQL & ", [DocumentCopies] "
                sSQL = sSQL & ", [StockReturnOnHold] "

                sSQL = sSQL & ", [TradingName] "

                sSQL = sSQL & ", [DelivDocPrintPickFees]  "
                sSQL = sSQL & ", [DelivDocPrintFreightCharges] "
                sSQL = sSQL & ", [DelivDocPrintProductSell] "
                sSQL = sSQL & ", [MinShelfLifePerc] "
                sSQL = sSQL & ", [ConsignBarcodeFmtID] "
                sSQL = sSQL & ", [PromptAddConsignments] "
                sSQL = sSQL & ", [ShowSKUInInvoiceAttachment] "
                sSQL = sSQL & ", [WMSInvoicePrintingFormatID] "
                sSQL = sSQL & ", [WMSInvoiceEmailFormatID] "
                sSQL = sSQL & ", [ConsignmentPickupOptionID] "
                sSQL = sSQL & ", [AttachInvoiceSummary] "
                sSQL = sSQL & ", [StatementOutstandingInvOnly] "
                sSQL = sSQL & ", [InvoiceParent] "
                sSQL = sSQL & ", [FreeStorageDays] "
                sSQL = sSQL & ", [MinTrolleyLevel] "
                sSQL = sSQL & ", [UseDebtorRateOnlyFlag] "
                sSQL = sSQL & ", [SundryFlag] "
                sSQL = sSQL & ", [SupportFeeIncasePerc] "
                sSQL = sSQL & ", [ExternalIdentifier] "
                sSQL = sSQL & ", [RequireEPGFlag] "
                sSQL = sSQL & ", [EDIResponseNonImported] "
                sSQL = sSQL & ", [AllowConsolidatedPricing] "
                sSQL = sSQL & ", [FinancedFlag] "
                sSQL = sSQL & ", [FinanceBankAccountID] "
                sSQL = sSQL & ", [BillingAccount] "
                sSQL = sSQL & ", [DefaultFileLocation] "
                sSQL = sSQL & ", [WMSReferenceNumber] "
                sSQL = sSQL & ", [TMSReferenceNumber] "
                sSQL = sSQL & ", [PickupCutOffTime] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                'If Create_Debtor is set to true, then using @DebtorNo declared in the function InsertDebtor
                If typDebtor._AutoNumber Then
                    sSQL = sSQL & "  @DebtorNo "
                Else
                    sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.DebtorNo)
                End If
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DebtorName)
                sSQL = sSQL & ", " & .PostalAddressID
                sSQL = sSQL & ", " & .PostalBranchID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                sSQL = sSQL & ", " & .OperationalAddressID
                sSQL = sSQL & ", " & .OperationalBranchID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                sSQL = sSQL & ", " & .OperationalSame
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", " & .TermsID
                sSQL = sSQL & ", " & .CreditTypeID
                sSQL = sSQL & ", " & .CreditLimit
                sSQL = sSQL & ", " & .GroupCreditLimit
                sSQL = sSQL & ", " & .AccountStatusID
                sSQL = sSQL & ", " & .CreditorAppicationlOnFile
                sSQL = sSQL & ", " & .TaxExemptFlag
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
                sSQL = sSQL & ", " & .SalesDiscountPercentage
                sSQL = sSQL & ", " & .SettlementDiscountPercentage
                sSQL = sSQL & ", " & .IsParent
                sSQL = sSQL & ", " & .ParentID
                sSQL = sSQL & ", " & .CreditCheck
                sSQL = sSQL & ", " & .PricingCodeID
                sSQL = sSQL & ", " & .ProofOfDelivery
                sSQL = sSQL & ", " & .MinimumOrderValue
                sSQL = sSQL & ", " & .OrderNoRequired
                sSQL = sSQL & ", " & .Partial_BackOrder
                sSQL = sSQL & ", " & .InvoiceTypeID
                sSQL = sSQL & ", " & .PrintInvoice
                sSQL = sSQL & ", " & .InvoiceMethodID
                sSQL = sSQL & ", " & .PaymentDetailID
                sSQL = sSQL & ", " & .StatementPrint
                sSQL = sSQL & ", " & .SalesGroupID
                sSQL = sSQL & ", " & .SalesManID
                sSQL = sSQL & ", " & .SalesAreaID
                sSQL = sSQL & ", " & .CustomGroupID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateOpened)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateClosed)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateReceivership)
                sSQL = sSQL & ", " & .CurrencyID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ABN)
                sSQL = sSQL & ", " & .Active
                ' GetDate() stamps LastUpdated from the database server's clock at insert time.
                sSQL = sSQL & ", " & "GetDate()"
                sSQL = sSQL & ", " & .CurrentBalance
                sSQL = sSQL & ", " & .InsuranceFlag
                sSQL = sSQL & ", " & .InsuranceChargeType
                sSQL = sSQL & ", " & .ApplyDGRateFlag
                sSQL = sSQL & ", " & .ApplyDGRateChargeType
                sSQL = sSQL & ", " & .DebtorPricingMethod
                sSQL = sSQL & ", " & .CostCentreID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DefaultBank)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DefaultBSB)
                'replace Debtor.TaxApplicableID with TaxTypeID
                sSQL = sSQL & ", " & .TaxTypeID
                sSQL = sSQL & ", " & .FranchiseID
                sSQL = sSQL & ", " & .DaysLateAllowed
                sSQL = sSQL & ", " & .DaysEarlyAllowed
                sSQL = sSQL & ", " & .PercUnderAllowed
                sSQL = sSQL & ", " & .PercOverAllowed
                sSQL = sSQL & ", " & .CN_Line_CubicMandatory
                sSQL = sSQL & ", " & .CN_Line_WeightMandatory
                sSQL = sSQL & ", " & .AutoPrintEDIConsignment
                sSQL = sSQL & ", " & .AttachConnoteListToInvoiceEmail
                sSQL = sSQL & ", " & .OverseasDebtor
                sSQL = sSQL & ", " & .InvoiceIntervalID
                sSQL = sSQL & ", " & .ConsignmentPricingMethod
                sSQL = sSQL & ", " & .WeightBasicChargeMethod
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                sSQL = sSQL & ", " & sImageName
                sSQL = sSQL & ", " & .UseLogoOnDespatchDoc
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DespatchCopyNames.Trim(Environment.NewLine))
                sSQL = sSQL & ", " & .OverrideDefaultDespatchCopyNames
                sSQL = sSQL & ", " & .DeliveryRunID
                sSQL = sSQL & ", " & .AltCustomerGroupID
                sSQL = sSQL & ", " & .AutoPrintConsignment
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ConsignPrinterName)
                sSQL = sSQL & ", " & .AutoPrintConsignLabel
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
                sSQL = sSQL & ", " & .ItemCommodityID
                sSQL = sSQL & ", " & .PalletCommodityID
                sSQL = sSQL & ", " & .UseLogoDangerousGoodsDoc
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomMessageDG)
                sSQL = sSQL & ", " & .UseCustomMessageDG
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.FixedPricingDate)
                sSQL = sSQL & ", " & .DeliverySequenceInRun
                sSQL = sSQL & ", " & .DocumentCopies
                sSQL = sSQL & ", " & .StockReturnOnHold

                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TradingName)

                sSQL = sSQL & ", " & .DelivDocPrintPickFees
                sSQL = sSQL & ", " & .DelivDocPrintFreightCharges
                sSQL = sSQL & ", " & .DelivDocPrintProductSell
                sSQL = sSQL & ", " & .MinShelfLifePerc
                sSQL = sSQL & ", " & .ConsignBarcodeFmtID
                sSQL = sSQL & ", " & .PromptAddConsignments
                sSQL = sSQL & ", " & .ShowSKUInInvoiceAttachment
                sSQL = sSQL & ", " & .WMSInvoicePrintingFormatID
                sSQL = sSQL & ", " & .WMSInvoiceEmailFormatID
                sSQL = sSQL & ", " & .ConsignmentPickupOptionID
                sSQL = sSQL & ", " & .AttachInvoiceSummary
                sSQL = sSQL & ", " & .StatementOutstandingInvOnly
                sSQL = sSQL & ", " & .InvoiceParent
                sSQL = sSQL & ", " & .FreeStorageDays
                sSQL = sSQL & ", " & .MinTrolleyLevel
                sSQL = sSQL & ", " & .UseDebtorRateOnlyFlag
                sSQL = sSQL & ", " & .SundryFlag
                sSQL = sSQL & ", " & .SupportFeeIncasePerc
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExternalIdentifier)
                sSQL = sSQL & ", " & .RequireEPGFlag
                sSQL = sSQL & ", " & .EDIResponseNonImported
                sSQL = sSQL & ", " & .AllowConsolidatedPricing
                sSQL = sSQL & ", " & .FinancedFlag
                sSQL = sSQL & ", " & .FinanceBankAccountID

                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.BillingAccount)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DefaultFileLocation)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.WMSReferenceNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TMSReferenceNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupCutOffTime)

                sSQL = sSQL & " ) "
            End With

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
    '********************************************************************************
    '* Name: GetSQL_Debtor
    '*
    '* Contents:
    '*
    '*This function generate the get Debtor sql
    '*
    '* Parameters:
    '* sCondition - WHERE clause, i.e ": WHERE ID = 1 AND CodeNo = 'A'"
    '* typConnection - Connector class
    '* bGetLogo - To indicate wheter to include Logo field in the result
    '********************************************************************************
    Public Shared Function GetSQL_Debtor(ByVal sCondition As String,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                         Optional ByVal bGetLogo As Boolean = False) As String
        ' Wraps the select in a derived table aliased [Debtor], so the caller's condition is
        ' applied after translation. For example, " WHERE [ID] = 42" produces "... ) AS [Debtor]
        ' WHERE [ID] = 42", and an empty condition returns every debtor. Translatable text columns
        ' come from GetSQL_MLField, and all other columns come from the Debtor table.
        Dim sSQL As String = ""
        Try

            sSQL = sSQL & " SELECT * FROM ( "
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [Debtor].[ID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
            sSQL = sSQL & ", [PostalAddressID] "
            sSQL = sSQL & ", [PostalBranchID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "PostalContactPerson", "Debtor", "Debtor_ML", "PostalContactPerson")
            sSQL = sSQL & ", [OperationalAddressID] "
            sSQL = sSQL & ", [OperationalBranchID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "OperationalContactPerson", "Debtor", "Debtor_ML", "OperationalContactPerson")
            sSQL = sSQL & ", [OperationalSame] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "Debtor", "Debtor_ML", "Notes")
            sSQL = sSQL & ", [TermsID] "
            sSQL = sSQL & ", [CreditTypeID] "
            sSQL = sSQL & ", [CreditLimit] "
            sSQL = sSQL & ", [GroupCreditLimit] "
            sSQL = sSQL & ", [AccountStatusID] "
            sSQL = sSQL & ", [CreditorAppicationlOnFile] "
            sSQL = sSQL & ", [TaxExemptFlag] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "TaxExempt", "Debtor", "Debtor_ML", "TaxExempt")
            sSQL = sSQL & ", [SalesDiscountPercentage] "
            sSQL = sSQL & ", [SettlementDiscountPercentage] "
            sSQL = sSQL & ", [IsParent] "
            sSQL = sSQL & ", [ParentID] "
            sSQL = sSQL & ", [CreditCheck] "
            sSQL = sSQL & ", [PricingCodeID] "
            sSQL = sSQL & ", [ProofOfDelivery] "
            sSQL = sSQL & ", [MinimumOrderValue] "
            sSQL = sSQL & ", [OrderNoRequired] "
            sSQL = sSQL & ", [Partial_BackOrder] "
            sSQL = sSQL & ", [InvoiceTypeID] "
            sSQL = sSQL & ", [PrintInvoice] "
            sSQL = sSQL & ", [InvoiceMethodID] "
            sSQL = sSQL & ", [PaymentDetailID] "
            sSQL = sSQL & ", [StatementPrint] "
            sSQL = sSQL & ", [SalesGroupID] "
            sSQL = sSQL & ", [SalesManID] "
            sSQL = sSQL & ", [SalesAreaID] "
            sSQL = sSQL & ", [CustomGroupID] "
            sSQL = sSQL & ", [DateOpened] "
            sSQL = sSQL & ", [DateClosed] "
            sSQL = sSQL & ", [DateReceivership] "
            sSQL = sSQL & ", [CurrencyID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "Debtor", "Debtor_ML", "UserDef1")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "Debtor", "Debtor_ML", "UserDef2")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "Debtor", "Debtor_ML", "UserDef3")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "Debtor", "Debtor_ML", "UserDef4")
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [CurrentBalance] "
            sSQL = sSQL & ", [InsuranceFlag] "
            sSQL = sSQL & ", [InsuranceChargeType] "
            sSQL = sSQL & ", [ApplyDGRateFlag] "
            sSQL = sSQL & ", [ApplyDGRateChargeType] "
            sSQL = sSQL & ", [DebtorPricingMethod] "
            sSQL = sSQL & ", [CostCentreID] "
            sSQL = sSQL & ", [DefaultBank] "
            sSQL = sSQL & ", [DefaultBSB] "
            sSQL = sSQL & ", [ABN] "
            'replace Debtor.TaxApplicableID with TaxTypeID
            sSQL = sSQL & ", [TaxTypeID] "
            sSQL = sSQL & ", [FranchiseID] "
            sSQL = sSQL & ", [DaysLateAllowed] "
            sSQL = sSQL & ", [DaysEarlyAllowed] "
            sSQL = sSQL & ", [PercUnderAllowed] "
            sSQL = sSQL & ", [PercOverAllowed] "
            sSQL = sSQL & ", [CN_Line_CubicMandatory] "
            sSQL = sSQL & ", [CN_Line_WeightMandatory] "
            sSQL = sSQL & ", [AutoPrintEDIConsignment] "
            sSQL = sSQL & ", [AttachConnoteListToInvoiceEmail] "
            sSQL = sSQL & ", [OverseasDebtor] "
            sSQL = sSQL & ", [InvoiceIntervalID] "
            sSQL = sSQL & ", [ConsignmentPricingMethod] "
            sSQL = sSQL & ", [WeightBasicChargeMethod] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "CompBranch", "Debtor", "Debtor_ML", "CompBranch")
            ' Logo is selected only on request. Populate_Debtor must then be called with the same
            ' flag, or the image column is absent or ignored.
            If bGetLogo Then
                sSQL = sSQL & ", [Logo] "
            End If
            sSQL = sSQL & ", [UseLogoOnDespatchDoc] "
            sSQL = sSQL & ", [DespatchCopyNames] "
            sSQL = sSQL & ", [OverrideDefaultDespatchCopyNames] "
            'change TripID to DeliveryRunID
            sSQL = sSQL & ", [DeliveryRunID] "
            sSQL = sSQL & ", [AltCustomerGroupID] "
            sSQL = sSQL & ", [Debtor].[AutoPrintConsignment] "
            sSQL = sSQL & ", [Debtor].[ConsignPrinterName] "
            sSQL = sSQL & ", [Debtor].[AutoPrintConsignLabel] "
            sSQL = sSQL & ", [Debtor].[LabelPrinterName] "
            sSQL = sSQL & ", [Debtor].[ItemCommodityID] "
            sSQL = sSQL & ", [Debtor].[PalletCommodityID] "
            sSQL = sSQL & ", [Debtor].[UseLogoDangerousGoodsDoc] "
            sSQL = sSQL & ", [Debtor].[CustomMessageDG] "
            sSQL = sSQL & ", [Debtor].[UseCustomMessageDG] "
            sSQL = sSQL & ", [Debtor].[FixedPricingDate] "
            sSQL = sSQL & ", [Debtor].[DeliverySequenceInRun] "
            sSQL = sSQL & ", [Debtor].[DocumentCopies] "
            sSQL = sSQL & ", [Debtor].[StockReturnOnHold] "

            sSQL = sSQL & ", [Debtor].[TradingName] "

            sSQL = sSQL & ", [Debtor].[DelivDocPrintPickFees] "
            sSQL = sSQL & ", [Debtor].[DelivDocPrintFreightCharges] "
            sSQL = sSQL & ", [Debtor].[DelivDocPrintProductSell] "
            sSQL = sSQL & ", [Debtor].[MinShelfLifePerc] "
            sSQL = sSQL & ", [Debtor].[ConsignBarcodeFmtID] "
            sSQL = sSQL & ", [Debtor].[PromptAddConsignments] "
            sSQL = sSQL & ", [Debtor].[ShowSKUInInvoiceAttachment] "
            sSQL = sSQL & ", [WMSInvoicePrintingFormatID] "
            sSQL = sSQL & ", [WMSInvoiceEmailFormatID] "
            sSQL = sSQL & ", [ConsignmentPickupOptionID] "
            sSQL = sSQL & ", [AttachInvoiceSummary] "
            sSQL = sSQL & ", [StatementOutstandingInvOnly] "
            sSQL = sSQL & ", [InvoiceParent] "
            sSQL = sSQL & ", [FreeStorageDays] "
            sSQL = sSQL & ", [MinTrolleyLevel] "
            sSQL = sSQL & ", [UseDebtorRateOnlyFlag] "
            sSQL = sSQL & ", [SundryFlag] "
            sSQL = sSQL & ", [SupportFeeIncasePerc] "
            sSQL = sSQL & ", [ExternalIdentifier] "
            sSQL = sSQL & ", [RequireEPGFlag] "
            sSQL = sSQL & ", [EDIResponseNonImported] "
            sSQL = sSQL & ", [AllowConsolidatedPricing] "
            sSQL = sSQL & ", [FinancedFlag] "
            sSQL = sSQL & ", [FinanceBankAccountID] "
            sSQL = sSQL & ", [DefaultFileLocation] "
            sSQL = sSQL & ", [BillingAccount] "
            sSQL = sSQL & ", [WMSReferenceNumber] "
            sSQL = sSQL & ", [TMSReferenceNumber] "
            sSQL = sSQL & ", [PickupCutOffTime] "
            sSQL = sSQL & " FROM [Debtor] "
            ' The LEFT JOIN keeps debtors that have no translation row for the current language.
            ' The language ID is taken from the handler at the moment the text is built, so the
            ' SQL is tied to that language.
            sSQL = sSQL & " LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] "
            sSQL = sSQL & " AND [Debtor_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL = sSQL & " ) AS [Debtor] "
            sSQL = sSQL & sCondition
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    '********************************************************************************
    '* Name: GetSQL_Update_DebtorCurrentBalance
    '*
    '* Contents:
    '*
    '*This function to update the current balance of debtor
    '*
    '********************************************************************************
    Public Shared Function GetSQL_Update_DebtorCurrentBalance(ByVal lDebtorID As Long, ByVal dAmountToBeAdded As Double,
                                                              ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Returns an UPDATE that adds dAmountToBeAdded to the stored balance instead of
        ' overwriting it, so a negative amount reduces the balance. The amount is formatted with
        ' the invariant culture, so -12.5 is written as "-12.5" even where the current culture
        ' uses a comma. The caller executes the text.
        Dim sSQL As String = ""
        Try

            sSQL = " UPDATE [Debtor] "
            sSQL = sSQL & " SET "
            sSQL = sSQL & " [CurrentBalance] = [CurrentBalance] + " & dAmountToBeAdded.ToString(Globalization.CultureInfo.InvariantCulture) & " "
            sSQL = sSQL & " WHERE "
            ' The trailing new line lets callers append further statements to the same batch.
            sSQL = sSQL & " [ID] = " & lDebtorID & " " & vbNewLine

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

#End Region

    ''' <summary>
    ''' Looks up a debtor by ID, by DebtorNo or by DebtorName, and on a unique match writes the ID,
    ''' code and name back through the ByRef arguments. Unlike the other members, it uses chlHandler
    ''' and its DatabaseObject rather than an IConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            ' A code search with an empty code returns False without querying.
            If eSearch = eSearchField.Code And sCode = "" Then
                Return False
            End If

            ' Code and name searches select TOP 2 from a derived table. A second row is enough to
            ' show that the match is ambiguous, and that case returns False below.
            If eSearch <> eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [Debtor].[ID] "
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
            sSQL &= "  , Debtor.Active "
            sSQL &= " FROM "
            sSQL &= "   [Debtor] "
            sSQL &= "   LEFT JOIN "
            sSQL &= "   [Debtor_ML] "
            sSQL &= "   ON "
            sSQL &= "   ( "
            sSQL &= "      [Debtor].ID = [Debtor_ML].DebtorID "
            sSQL &= "      AND [Debtor_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL &= "   ) "

            ' An ID search queries the joined tables directly, without the derived table, without
            ' TOP 2 and without the Active filter, so an inactive debtor can still be found by ID.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [Debtor].[ID] = " & lID
            Else
                sSQL &= " ) As [Debtor] "
                sSQL &= " WHERE "

                Select eSearch
                    Case Is = eSearchField.Code
                        sSQL &= " [DebtorNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case Is = eSearchField.Description
                        sSQL &= " [DebtorName] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' Code and name searches return only active debtors. YesNoType.Yes is concatenated
                ' as its underlying number.
                sSQL &= " AND Active = " & YesNoType.Yes
            End If

            Dim dstResult As DataSet
            dstResult = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstResult)
                Case TrueFalseErrorType.ErrorOccured
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Exactly one row fills the ByRef outputs and returns True. Two rows mean the
                    ' code or name is not unique among active debtors, so nothing is written back
                    ' and False is returned.
                    If Not dstResult.Tables(0).Rows.Count > 1 Then
                        sCode = dstResult.Tables(0).Rows(0).Item("DebtorNo")
                        sDescription = dstResult.Tables(0).Rows(0).Item("DebtorName")
                        lID = CLng(dstResult.Tables(0).Rows(0).Item("ID"))
                        Return True
                    Else
                        Return False
                    End If
            End Select

        Catch ex As System.Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        Return False
    End Function



    '********************************************************************************
    '* Name: GetTotalChildDebtor
    '*
    '* Contents:
    '*
    '* Get total number of child debtors of the berrer by parent of debtor
    '*
    '********************************************************************************
    Public Shared Function GetTotalChildDebtor(ByVal lParentID As Long,
                                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        ' Counts debtors whose ParentID equals lParentID. An ID below 1 returns 0 without
        ' querying. COUNT(*) always yields one row, so the False branch reads that count, and an
        ' error leaves 0.
        Dim lTotalChildRecords As Long = 0

        Try
            If lParentID >= 1 Then
                Dim dstChildID As DataSet
                Dim sSQL As String = ""
                sSQL = "SELECT COUNT(*) AS [TotalRecords] FROM [Debtor] WHERE [ParentID] = " & lParentID
                With typConnection.dbcConnector
                    dstChildID = .GetDataSet(sSQL)

                    Select Case .DatasetIsEmpty(dstChildID)
                        Case TrueFalseErrorType.ErrorOccured
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                                 .GetErrorException, MsgBoxStyle.Critical)
                        Case TrueFalseErrorType.False
                            lTotalChildRecords = CLng(dstChildID.Tables(0).Rows(0).Item("TotalRecords"))
                    End Select
                End With
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lTotalChildRecords
    End Function



    '********************************************************************************
    '* Name: GetDebtorEmailTypeID
    '*
    '* Contents:
    '*
    '* Get Debtor Email Type ID
    '*
    '********************************************************************************
    Public Shared Function GetDebtorEmailTypeID(ByVal lDebtorID As Long,
                                                ByVal lExportMailingTypeID As Long,
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long

        ' Returns the EmailTypeID of the comms detail that clsDebtorCommsDetails returns for this
        ' debtor and export mailing type. The result is 0 when an exception occurs.
        Dim lEmailTypeID As Long = 0
        Try

            'add lExportMailingTypeID In the Scope
            lEmailTypeID = clsDebtorCommsDetails.GetDebtorCommsDetails(" WHERE [DebtorID] = " & lDebtorID & " AND ExportMailingTypeID =  " & lExportMailingTypeID, typConnection).EmailTypeID

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lEmailTypeID
    End Function


    ''' <summary>
    ''' Loads the invoice to get its CustID, loads that debtor with bLoadDebtorOnly set to skip
    ''' addresses, telephones and emails, and returns whether AttachConnoteListToInvoiceEmail is
    ''' Yes. Any exception gives False.
    ''' </summary>
    Public Shared Function AttachConsignmentListWithInvoiceForEmailing(ByVal lInvoiceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            bOK = (GetDebtor(clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection).CustID, typConnection, True).AttachConnoteListToInvoiceEmail = LANTAVIA.Enums.YesNoType.yes)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Follows the same steps as AttachConsignmentListWithInvoiceForEmailing, but tests the
    ''' debtor's AttachInvoiceSummary flag instead.
    ''' </summary>
    Public Shared Function AttachInvoiceSummaryWithInvoiceForEmailing(ByVal lInvoiceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            bOK = (GetDebtor(clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection).CustID, typConnection, True).AttachInvoiceSummary = LANTAVIA.Enums.YesNoType.yes)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bOK
    End Function


    '********************************************************************************
    '* Name: GetDebtorLogo
    '*
    '* Contents:
    '*
    '* Get Debtor Logo
    '*
    '********************************************************************************
    Public Shared Function GetDebtorLogo(ByVal iDebtorID As Integer,
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Image

        ' Reads only the Logo column from the base table and converts its bytes back to an Image.
        ' A missing debtor, a NULL logo, a query error or an exception all return Nothing.
        Dim imgLogo As Image = Nothing

        Try
            Dim sSQL As String = ""
            Dim dstLogo As DataSet

            sSQL = "SELECT Logo FROM Debtor WHERE ID = " & iDebtorID
            dstLogo = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstLogo)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case TrueFalseErrorType.True
                    Return Nothing
                Case TrueFalseErrorType.False
                    If Not IsDBNull(dstLogo.Tables(0).Rows(0).Item("Logo")) Then
                        imgLogo = clsImages.BytesToImage(CType(dstLogo.Tables(0).Rows(0).Item("Logo"), Byte()), typConnection)
                    End If
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return imgLogo

    End Function

    '********************************************************************************
    '* Name: GetDebtorChildList
    '*
    '* Contents:
    '*
    '* Get List of Debtor Chiild ID
    '*
    '********************************************************************************
    Public Shared Function GetDebtorChildList(ByVal lDebtorID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Long)
        ' Returns the IDs of debtors whose ParentID is lDebtorID. When the first table has no rows
        ' the list comes back empty, while a query error or an exception returns Nothing, so
        ' callers must check for Nothing as well as for an empty list.
        Try
            Dim sSQL As String = ""
            Dim dstResult As DataSet
            Dim lstChildDebtorID As New List(Of Long)
            sSQL = "SELECT ID FROM Debtor WHERE ParentID = " & lDebtorID
            dstResult = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResult)
                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case Else
                    For Each drRow As DataRow In dstResult.Tables(0).Rows
                        lstChildDebtorID.Add(CLng(drRow.Item("ID")))
                    Next
            End Select
            Return lstChildDebtorID
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        End Try
    End Function
End Class
