' Reads and writes [RMS_Transfers] rows, which move an RMS record from an old warehouse and
' location to a new one, and builds the SQL that keeps the moved records, their transactions and
' their descendants in step. Populate_RMS_Transfers maps a result row onto cls_RMS_Transfers, and
' the GetRMS_Transfers overloads and GetCurrentTransfer feed it through GetSQL_RMS_Transfers.
' InsertRMS_Transfers and UpdateRMS_Transfers join statements from the GetSQL_ builders,
' clsRMS_Transactions and clsRMS_PickPutaway into one batch. They run it inside a connector
' transaction and commit or roll back the whole batch. Builders return an EXEC LogCriticalError
' statement instead of throwing, and errors go to typConnection.chlHandler rather than to the
' caller.
Imports CentralHandlerLibrary

Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Holds only Shared members; all state travels in the cls_RMS_Transfers argument and the
''' IConnectionVars connection passed to each call.
''' </summary>
Public Class clsRMS_Transfers

  ''' <summary>
  ''' How a transfer takes the record's descendants along ([RMS_Transfers].[Descendants]): not at
  ''' all, all qualifying descendants, those at the selected old location, a descendant transfer
  ''' still open (Partial_Completion) or one completed with its parent. The values are those of
  ''' eRMS_TransferDescendants, which the stored rows carry.
  ''' </summary>
  Public Enum Descendants
    None = eRMS_TransferDescendants.No
    All_Records = eRMS_TransferDescendants.All
    Multiple_Locations_Selected = eRMS_TransferDescendants.Location
    ''' <summary>
    ''' Stamped on every row GetSQL_Insert_DescendantTransfers creates, which together with a
    ''' nonzero ParentTfrID marks a child transfer.
    ''' </summary>
    Partial_Completion = eRMS_TransferDescendants.Descendant
    ''' <summary>
    ''' Written by GetSQL_Update_TransferStatus when _DescendentCompletion is set, together with
    ''' ParentTfrID = 0, which detaches the row from its parent.
    ''' </summary>
    Completed = eRMS_TransferDescendants.NA
  End Enum

#Region " Populate Entities "
  ''' <summary>
  ''' Fills a new cls_RMS_Transfers from row lRow of the first table. An empty dataset
  ''' (DatasetIsEmpty returning True) leaves the object blank, and an Error result is reported.
  ''' Either way a non-Nothing object is returned, so callers cannot tell "not found" from an empty
  ''' row except by its field values.
  ''' </summary>
  Public Shared Function Populate_RMS_Transfers(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_RMS_Transfers
    Dim typRMS_Transfers As New cls_RMS_Transfers
    Try
      Dim beError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
      If beError <> TrueFalseErrorType.Error Then
        If beError = TrueFalseErrorType.False Then
          ' lRow is a Long but DataRowCollection indexes by Integer, hence the CInt; a row past
          ' the end throws and lands in the Catch.
          With dtsDataset.Tables(0).Rows(CInt(lRow))
            ' Only Details, TransferDate and CompletionDate are tested for DBNull; a NULL in any
            ' other column makes its cast throw, and the object is returned with the fields filled
            ' before that column.
            typRMS_Transfers.ID = CLng(.Item("ID"))
            typRMS_Transfers.RecordID = CLng(.Item("RecordID"))
            typRMS_Transfers.OldWarehouseID = CLng(.Item("OldWarehouseID"))
            typRMS_Transfers.NewWarehouseID = CLng(.Item("NewWarehouseID"))
            typRMS_Transfers.OldLocationID = CLng(.Item("OldLocationID"))
            typRMS_Transfers.NewLocationID = CLng(.Item("NewLocationID"))
            typRMS_Transfers.EmployeeID = CLng(.Item("EmployeeID"))
            If Not IsDBNull(.Item("Details")) Then typRMS_Transfers.Details = CStr(.Item("Details"))
            If Not IsDBNull(.Item("TransferDate")) Then typRMS_Transfers.TransferDate = CDate(.Item("TransferDate"))
            If Not IsDBNull(.Item("CompletionDate")) Then typRMS_Transfers.CompletionDate = CDate(.Item("CompletionDate"))
            typRMS_Transfers.UserID = CLng(.Item("UserID"))
            ' Status is stored as an integer and cast back to the enum; Descendants is kept as a
            ' plain integer matching the Descendants enum values.
            typRMS_Transfers.Status = CType(CInt(.Item("Status")), eRMS_TransferStatus)
            typRMS_Transfers.Descendants = CInt(.Item("Descendants"))
            typRMS_Transfers.ParentTfrID = CLng(.Item("ParentTfrID"))
          End With
        End If
      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                           ex,
                                           MsgBoxStyle.Critical)
    End Try

    Return typRMS_Transfers
  End Function

#End Region

#Region " SQL Insert / Update / Delete Statments "
  ''' <summary>
  ''' Saves a status change on an existing transfer as one transaction: parent transfer status, then
  ''' the parent record, the parent transaction, and for All_Records or Multiple_Locations_Selected
  ''' the same three steps for the child transfers. Returns True only when both the batch and the
  ''' commit succeed.
  ''' </summary>
  Public Shared Function UpdateRMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, ByVal typConnection As IConnectionVars) As Boolean
    Dim bInsertUpdate As Boolean = False
    Try
      Dim sSQL As String = ""
      ' All statements are only concatenated here; nothing reaches the database until
      ' ExecTransaction, so a failure anywhere rolls back every part of the batch.
      typConnection.dbcConnector.BeginTransaction()
      'Parent Tfr
      sSQL &= GetSQL_Update_TransferStatus(typRMS_Transfers, False, typConnection)
      'Parent Records
      If typRMS_Transfers.Status = eRMS_TransferStatus.Complete3 Or
         typRMS_Transfers.Status = eRMS_TransferStatus.Complete1 Or
         typRMS_Transfers.Status = eRMS_TransferStatus.Canceled Then
        ' The record row is touched only for the three final statuses; for Canceled
        ' GetSQL_Update_RMS_Records changes the record's status but not its warehouse or location.
        sSQL &= GetSQL_Update_RMS_Records(typRMS_Transfers, False, typConnection)
      End If
      'Parent Transaction
      sSQL &= clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(typRMS_Transfers._TransactionType, CStr(typRMS_Transfers.ID), typConnection)
      'Descendants
      If typRMS_Transfers.Descendants = Descendants.All_Records Or
         typRMS_Transfers.Descendants = Descendants.Multiple_Locations_Selected Then
        'RMS_Records
        If typRMS_Transfers.Status = eRMS_TransferStatus.Complete3 Or
           typRMS_Transfers.Status = eRMS_TransferStatus.Complete1 Or
           typRMS_Transfers.Status = eRMS_TransferStatus.Canceled Then
          ' The descendant record update selects records through RMS_Transfers.[ParentTfrID] = ID,
          ' so it must run before the status update below, which with _DescendentCompletion sets
          ' ParentTfrID to 0 on those child rows and would leave the subquery with nothing to
          ' match.
          sSQL &= GetSQL_Update_RMS_Records(typRMS_Transfers, True, typConnection)
        End If
        'Transactions
        sSQL &= clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(CType(typRMS_Transfers._TransactionType + 100, eRMS_TransactionType), CStr(typRMS_Transfers.ID), typConnection)
        'TransferStatus
        sSQL &= GetSQL_Update_TransferStatus(typRMS_Transfers, True, typConnection)
      End If
      'Execute and Commit
      bInsertUpdate = typConnection.dbcConnector.ExecTransaction(sSQL)
      ' Commit is attempted only after the batch succeeds; a failed commit also falls through to
      ' the rollback below.
      If bInsertUpdate Then bInsertUpdate = typConnection.dbcConnector.CommitTransaction()
      ' A False result from either step rolls back and reports the connector's stored exception;
      ' an exception thrown in the Try is reported in the Catch and the method returns False.
      If Not bInsertUpdate Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                           ex,
                                           MsgBoxStyle.Critical)
    End Try
    Return bInsertUpdate
  End Function

  Public Shared Function InsertRMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, ByVal typConnection As IConnectionVars) As Boolean
    Dim bInsertUpdate As Boolean = False
    Try
      Dim sSQL As String = ""
      ' The variable name is padded with spaces so it can be concatenated straight into SQL
      ' without extra separators.
      Dim sSQL_TransferID As String = " @TransferID "
      typConnection.dbcConnector.BeginTransaction()
      sSQL &= " DECLARE " & sSQL_TransferID & " AS BIGINT " & vbCrLf
      sSQL &= GetSQL_Insert_RMS_Transfers(typRMS_Transfers, typConnection)
      ' @@IDENTITY returns the last identity generated in the session, so it must be read
      ' immediately after the parent insert and before any later insert in the batch replaces it.
      sSQL &= " SET " & sSQL_TransferID & " = @@IDENTITY " & vbCrLf
      'Parent Tfr
      If typRMS_Transfers.Status = eRMS_TransferStatus.Pending_Pick_Putaway Or
         typRMS_Transfers.Status = eRMS_TransferStatus.Complete_Pick_Putaway Then
        'Pick_Putaway
        sSQL &= clsRMS_PickPutaway.GetSQL_Insert_RMS_PickPutaway(typRMS_Transfers, sSQL_TransferID, typConnection)
      End If
      'Parent Record
      sSQL &= GetSQL_Update_RMS_Records(typRMS_Transfers, False, typConnection)
      'Parent Transaction
      sSQL &= clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(eRMS_TransactionType.Transfer_Multiple_Locations, sSQL_TransferID, typConnection)
      'Descendants
      If typRMS_Transfers.Descendants = Descendants.All_Records Or
         typRMS_Transfers.Descendants = Descendants.Multiple_Locations_Selected Then
        'Descendant Transfers
        sSQL &= GetSQL_Insert_DescendantTransfers(typRMS_Transfers, sSQL_TransferID, typConnection)
        ' Child rows must already exist before this and the following steps, as they locate
        ' descendants through transfers whose ParentTfrID is @TransferID.
        If typRMS_Transfers.Status = eRMS_TransferStatus.Pending_Pick_Putaway Or
                typRMS_Transfers.Status = eRMS_TransferStatus.Complete_Pick_Putaway Then
          'Pick Putaway
          sSQL &= clsRMS_PickPutaway.GetSQL_Insert_Transfer_Descendants(typRMS_Transfers, sSQL_TransferID, typConnection)
        End If
        'RMS_Records
        sSQL &= GetSQL_Update_RMS_Records(typRMS_Transfers, True, typConnection, sSQL_TransferID)
        'Transactions
        sSQL &= clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(CType(eRMS_TransactionType.Transfer_Multiple_Locations + 100, eRMS_TransactionType), sSQL_TransferID, typConnection)
      End If
      'Execute and Commit
      bInsertUpdate = typConnection.dbcConnector.ExecTransaction(sSQL)
      If bInsertUpdate Then bInsertUpdate = typConnection.dbcConnector.CommitTransaction()
      If Not bInsertUpdate Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                           ex,
                                           MsgBoxStyle.Critical)
    End Try
    Return bInsertUpdate
  End Function

  ''' <summary>
  ''' Builds a single-row INSERT from every field but ID, which the database assigns. Numbers are
  ''' written with CStr, Details goes through Str2SQL and the dates through Date2SQL, so the column
  ''' list and value list must stay in the same order.
  ''' </summary>
  Public Shared Function GetSQL_Insert_RMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typRMS_Transfers
        sSQL = " INSERT INTO [RMS_Transfers] " & vbCrLf
        sSQL &= " ( "
        sSQL &= "  [RecordID] " & vbCrLf
        sSQL &= ", [OldWarehouseID] " & vbCrLf
        sSQL &= ", [NewWarehouseID] " & vbCrLf
        sSQL &= ", [OldLocationID] " & vbCrLf
        sSQL &= ", [NewLocationID] " & vbCrLf
        sSQL &= ", [EmployeeID] " & vbCrLf
        sSQL &= ", [Details] " & vbCrLf
        sSQL &= ", [TransferDate] " & vbCrLf
        sSQL &= ", [CompletionDate] " & vbCrLf
        sSQL &= ", [UserID] " & vbCrLf
        sSQL &= ", [Status] " & vbCrLf
        sSQL &= ", [Descendants] " & vbCrLf
        sSQL &= ", [ParentTfrID] " & vbCrLf
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( " & vbCrLf
        sSQL &= "  " & CStr(.RecordID) & vbCrLf
        sSQL &= ", " & CStr(.OldWarehouseID) & vbCrLf
        sSQL &= ", " & CStr(.NewWarehouseID) & vbCrLf
        sSQL &= ", " & CStr(.OldLocationID) & vbCrLf
        sSQL &= ", " & CStr(.NewLocationID) & vbCrLf
        sSQL &= ", " & CStr(.EmployeeID) & vbCrLf
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Details) & vbCrLf
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TransferDate) & vbCrLf
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate) & vbCrLf
        sSQL &= ", " & CStr(.UserID) & vbCrLf
        ' CStr on an enum yields its numeric value, matching the integer Populate_RMS_Transfers
        ' reads back with CInt.
        sSQL &= ", " & CStr(.Status) & vbCrLf
        sSQL &= ", " & CStr(.Descendants) & vbCrLf
        sSQL &= ", " & CStr(.ParentTfrID) & vbCrLf
        sSQL &= " ) " & vbCrLf
      End With
    Catch ex As Exception
      ' The fallback statement keeps the joined batch runnable and records the failing builder's
      ' name on the server instead of leaving a half-built INSERT in the batch.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             ex,
                                             MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Overwrites every column of the row whose ID matches, so the object should come from a loaded
  ''' row; an unset ID of 0 targets a row with ID 0.
  ''' </summary>
  Public Shared Function GetSQL_Update_RMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typRMS_Transfers
        sSQL = " UPDATE [RMS_Transfers] " & vbCrLf
        sSQL &= " SET " & vbCrLf
        sSQL &= "  [RecordID] = " & CStr(.RecordID) & vbCrLf
        sSQL &= ", [OldWarehouseID] = " & CStr(.OldWarehouseID) & vbCrLf
        sSQL &= ", [NewWarehouseID] = " & CStr(.NewWarehouseID) & vbCrLf
        sSQL &= ", [OldLocationID] = " & CStr(.OldLocationID) & vbCrLf
        sSQL &= ", [NewLocationID] = " & CStr(.NewLocationID) & vbCrLf
        sSQL &= ", [EmployeeID] = " & CStr(.EmployeeID) & vbCrLf
        sSQL &= ", [Details] = " & typConnection.dbcConnector.Str2SQL(.Details) & vbCrLf
        sSQL &= ", [TransferDate] = " & typConnection.dbcConnector.Date2SQL(.TransferDate) & vbCrLf
        sSQL &= ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate) & vbCrLf
        sSQL &= ", [UserID] = " & CStr(.UserID) & vbCrLf
        sSQL &= ", [Status] = " & CStr(.Status) & vbCrLf
        sSQL &= ", [Descendants] = " & CStr(.Descendants) & vbCrLf
        sSQL &= ", [ParentTfrID] = " & CStr(.ParentTfrID) & vbCrLf
        sSQL &= " WHERE [ID] = " & CStr(.ID) & vbCrLf
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             ex,
                                             MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Updates only Status and UserID. It adds CompletionDate for final statuses, and when
  ''' _DescendentCompletion is set it also writes ParentTfrID = 0 and Descendants = Completed. With
  ''' bDescendants False the WHERE targets the transfer itself by ID; with True it targets all child
  ''' transfers whose ParentTfrID equals that ID.
  ''' </summary>
  Public Shared Function GetSQL_Update_TransferStatus(ByVal typRMS_Transfers As cls_RMS_Transfers, bDescendants As Boolean, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typRMS_Transfers
        sSQL = " UPDATE [RMS_Transfers] " & vbCrLf
        sSQL &= " SET " & vbCrLf
        sSQL &= "  [Status] = " & CStr(.Status) & vbCrLf
        sSQL &= ", [UserID] = " & CStr(.UserID) & vbCrLf
        If typRMS_Transfers.Status = eRMS_TransferStatus.Complete3 Or
           typRMS_Transfers.Status = eRMS_TransferStatus.Complete1 Or
           typRMS_Transfers.Status = eRMS_TransferStatus.Canceled Then
          sSQL &= ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate) & vbCrLf
        End If
        If typRMS_Transfers._DescendentCompletion = True Then
          ' These fragments carry no line break, which is harmless because the following " WHERE "
          ' starts with a space.
          sSQL &= ", [ParentTfrID] = 0 "
          sSQL &= ", [Descendants] = " & CStr(Descendants.Completed)
        End If
        sSQL &= " WHERE "
        If bDescendants = True Then
          sSQL &= " [ParentTfrID] = "
        Else
          sSQL &= " [ID] = "
        End If
        sSQL &= CStr(.ID) & vbCrLf
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             ex,
                                             MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Removes only the row with this ID; child transfers pointing to it through ParentTfrID are left
  ''' in place.
  ''' </summary>
  Public Shared Function GetSQL_Delete_RMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [RMS_Transfers] "
      sSQL &= " WHERE "
      sSQL &= " [ID] = " & CStr(typRMS_Transfers.ID)
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             ex,
                                             MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function
#End Region

#Region " SQL Load / Search Statments "
  ''' <summary>
  ''' The column names here are the ones Populate_RMS_Transfers reads by name. sCondition is
  ''' appended as raw text, so it must begin with its own " WHERE ..." (or ORDER BY); an empty
  ''' string returns every transfer.
  ''' </summary>
  Public Shared Function GetSQL_RMS_Transfers(ByVal typConnection As IConnectionVars,
                                                 Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT " & vbCrLf
      sSQL &= "  [ID] " & vbCrLf
      sSQL &= ", [RecordID] " & vbCrLf
      sSQL &= ", [OldWarehouseID] " & vbCrLf
      sSQL &= ", [NewWarehouseID] " & vbCrLf
      sSQL &= ", [OldLocationID] " & vbCrLf
      sSQL &= ", [NewLocationID] " & vbCrLf
      sSQL &= ", [EmployeeID] " & vbCrLf
      sSQL &= ", [Details] " & vbCrLf
      sSQL &= ", [TransferDate] " & vbCrLf
      sSQL &= ", [CompletionDate] " & vbCrLf
      sSQL &= ", [UserID] " & vbCrLf
      sSQL &= ", [Status] " & vbCrLf
      sSQL &= ", [Descendants] " & vbCrLf
      sSQL &= ", [ParentTfrID] " & vbCrLf
      sSQL &= " FROM [RMS_Transfers] " & vbCrLf
      sSQL &= sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             ex,
                                             MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

#Region " Updates and Inserts "
  ''' <summary>
  ''' Builds one UPDATE of [RMS_Records]: CurStatusID from the transfer object, LastUpdated set to
  ''' the client's current time, and the new warehouse and location only for Complete1 or Complete3.
  ''' With bDescendants False it updates the single RecordID. With True it updates every record
  ''' referenced by a child transfer of this one.
  ''' </summary>
  Public Shared Function GetSQL_Update_RMS_Records(ByVal typTransfers As cls_RMS_Transfers, bDescendants As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal sTransferID As String = "") As String
    Dim sSQL As String = ""
    Try
      With typTransfers
        sSQL = " UPDATE [RMS_Records] " & vbCrLf
        sSQL &= " SET " & vbCrLf
        sSQL &= "  [CurStatusID] = " & CStr(.CurStatusID) & vbCrLf
        sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(Now) & vbCrLf
        If .Status = eRMS_TransferStatus.Complete3 Or
           .Status = eRMS_TransferStatus.Complete1 Then
          sSQL &= ", [WarehouseID] = " & CStr(.NewWarehouseID) & vbCrLf
          sSQL &= ", [LocationID] = " & CStr(.NewLocationID) & vbCrLf
        End If
        If bDescendants = True Then
          sSQL &= " WHERE [ID] IN "
          sSQL &= "  ( SELECT RecordID "
          sSQL &= "    FROM   RMS_Transfers "
          sSQL &= "    WHERE [ParentTfrID] = "
          ' An empty sTransferID means the parent already exists and its ID is known;
          ' InsertRMS_Transfers passes "@TransferID" because the ID exists only inside the SQL
          ' batch.
          If sTransferID = "" Then
            sSQL &= CStr(.ID)
          Else
            sSQL &= sTransferID
          End If
          sSQL &= "  ) "

        Else
          sSQL &= " WHERE [ID] = " & CStr(.RecordID) & vbCrLf
        End If
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             ex,
                                             MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Inserts one child transfer per descendant of the parent record with a single INSERT ...
  ''' SELECT, copying every field except RecordID, Descendants and ParentTfrID from the parent
  ''' transfer row found through sSQL_TransferID. That parent row must already be inserted earlier
  ''' in the same batch, or the LEFT JOIN yields NULL fields.
  ''' </summary>
  Public Shared Function GetSQL_Insert_DescendantTransfers(ByVal typRMS_Transfers As cls_RMS_Transfers, sSQL_TransferID As String, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      'Record Entity
      sSQL &= " INSERT INTO RMS_Transfers " & vbCrLf
      sSQL &= "   ( RecordID " & vbCrLf
      sSQL &= "   , OldWarehouseID " & vbCrLf
      sSQL &= "   , NewWarehouseID " & vbCrLf
      sSQL &= "   , OldLocationID " & vbCrLf
      sSQL &= "   , NewLocationID " & vbCrLf
      sSQL &= "   , EmployeeID " & vbCrLf
      sSQL &= "   , Details " & vbCrLf
      sSQL &= "   , TransferDate " & vbCrLf
      sSQL &= "   , CompletionDate " & vbCrLf
      sSQL &= "   , UserID " & vbCrLf
      sSQL &= "   , Status " & vbCrLf
      sSQL &= "   , Descendants " & vbCrLf
      sSQL &= "   , ParentTfrID ) " & vbCrLf
      sSQL &= " SELECT " & vbCrLf
      sSQL &= "     Descendants.[RecordID] " & vbCrLf
      sSQL &= "   , Parent.[OldWarehouseID] " & vbCrLf
      sSQL &= "   , Parent.[NewWarehouseID] " & vbCrLf
      sSQL &= "   , Parent.[OldLocationID] " & vbCrLf
      sSQL &= "   , Parent.[NewLocationID] " & vbCrLf
      sSQL &= "   , Parent.[EmployeeID] " & vbCrLf
      sSQL &= "   , Parent.[Details] " & vbCrLf
      sSQL &= "   , Parent.[TransferDate] " & vbCrLf
      sSQL &= "   , Parent.[CompletionDate] " & vbCrLf
      sSQL &= "   , Parent.[UserID] " & vbCrLf
      sSQL &= "   , Parent.[Status] " & vbCrLf
      ' Every child is tagged Partial_Completion and linked back through ParentTfrID, which is how
      ' later updates find children with WHERE [ParentTfrID] = parent ID.
      sSQL &= "   , " & CStr(Descendants.Partial_Completion) & " AS [Descendants] " & vbCrLf
      sSQL &= "   , " & sSQL_TransferID & " AS [ParentTfrID] " & vbCrLf
      sSQL &= " FROM	( " & vbCrLf
      sSQL &= " 	SELECT RecordID " & vbCrLf
      ' RMS_GetDescendants supplies the candidate RecordIDs for the parent record; joining them to
      ' RMS_Records gives each one's current status, warehouse and location.
      sSQL &= " 	FROM dbo.RMS_GetDescendants(" & CStr(typRMS_Transfers.RecordID) & ",0) AS DescRecords " & vbCrLf
      sSQL &= " 	LEFT JOIN RMS_Records AS Rec ON Rec.ID = DescRecords.RecordID " & vbCrLf
      ' Par is the parent record itself, joined on a constant, so each candidate row is paired
      ' with that one parent record.
      sSQL &= "   LEFT JOIN RMS_Records AS Par ON Par.ID = " & CStr(typRMS_Transfers.RecordID)
      ' Both status IDs are looked up through clsRMS_RecordStatusVar when the SQL is built.
      ' Because the WHERE tests Rec's columns, candidates with no RMS_Records row drop out even
      ' though the join is a LEFT JOIN.
      sSQL &= "   WHERE ( Rec.CurStatusID = " & CStr(clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Unassigned, typConnection))
      sSQL &= "        OR Rec.CurStatusID = " & CStr(clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.In_Warehouse, typConnection)) & " ) "
      ' Only descendants in the same warehouse as the parent record are taken, so records
      ' elsewhere are left without a child transfer.
      sSQL &= "   AND   Rec.WarehouseID = Par.WarehouseID "
      ' Multiple_Locations_Selected narrows the set further to descendants still at the transfer's
      ' OldLocationID; All_Records takes every qualifying descendant in that warehouse.
      If typRMS_Transfers.Descendants = Descendants.Multiple_Locations_Selected Then
        sSQL &= "   AND   Rec.LocationID = " & CStr(typRMS_Transfers.OldLocationID) & vbCrLf
      End If
      sSQL &= " ) AS Descendants" & vbCrLf
      ' Parent.ID is the new transfer's identity, so every descendant row joins to the same single
      ' parent transfer row.
      sSQL &= " LEFT JOIN RMS_Transfers AS Parent ON Parent.ID = " & sSQL_TransferID & vbCrLf

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                             ex,
                                             MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

#End Region
#End Region

#Region " Retrieve Database Rows "
  ''' <summary>
  ''' Loads one transfer by primary key; a missing ID returns a blank object, as
  ''' Populate_RMS_Transfers does for an empty dataset.
  ''' </summary>
  Public Shared Function GetRMS_Transfers(ByVal lRMS_TransfersID As Long, ByVal typConnection As IConnectionVars) As cls_RMS_Transfers
    Dim typRMS_Transfers As New cls_RMS_Transfers
    Try
      typRMS_Transfers = GetRMS_Transfers(" WHERE [ID] = " & CStr(lRMS_TransfersID), typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                           ex,
                                           MsgBoxStyle.Critical)
    End Try
    Return typRMS_Transfers
  End Function

  ''' <summary>
  ''' Runs the select with the given clause and maps only the first row (lRow defaults to 0); any
  ''' further matching rows are ignored.
  ''' </summary>
  Public Shared Function GetRMS_Transfers(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_RMS_Transfers
    Dim typRMS_Transfers As New cls_RMS_Transfers
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_RMS_Transfers(typConnection, sSearchClause)
      typRMS_Transfers = Populate_RMS_Transfers(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                           ex,
                                           MsgBoxStyle.Critical)
    End Try
    Return typRMS_Transfers
  End Function
  ''' <summary>
  ''' Finds the record's open transfer, one still Incomplete_Pick_Putaway or Incomplete_Transfer.
  ''' With no ORDER BY, if more than one matches, which row comes first depends on the database.
  ''' With none, the result is a blank object whose ID is unset.
  ''' </summary>
  Public Shared Function GetCurrentTransfer(ByVal lRecordID As Long, ByVal typConnection As IConnectionVars) As cls_RMS_Transfers
    Dim typRMS_Transfers As New cls_RMS_Transfers
    Try
      Dim sWhere As String = ""
      sWhere = sWhere & " WHERE RecordID = " & CStr(lRecordID)
      sWhere = sWhere & " AND (Status = " & CStr(eRMS_TransferStatus.Incomplete_Pick_Putaway)
      sWhere = sWhere & "   OR Status = " & CStr(eRMS_TransferStatus.Incomplete_Transfer) & ")"
      typRMS_Transfers = GetRMS_Transfers(sWhere, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                           ex,
                                           MsgBoxStyle.Critical)
    End Try
    Return typRMS_Transfers
  End Function
#End Region

End Class
