' Reads, compares and writes manufacturing routing headers in MFG_RoutingDetail, each tied to a
' BOM, by building SQL text and running it through the connection's connector. Reads go from
' GetSQL_MFG_RoutingDetail through GetMFG_RoutingDetail into Populate_MFG_RoutingDetail, which
' maps the first row; the BOM, job usage and operation lines are then added through clsBOM and
' clsRoutingOperation. Insert and update first settle DefaultEntry, sometimes by asking the user,
' and put a reset of the BOM's other default flags ahead of the header statement. They then save
' the child operations, all in one transaction unless the caller passes bWithinTxn. Failures are
' reported through the connection's handler rather than raised, so callers get back an empty
' entity, 0 or False.
Imports System.Text
Imports System.Text.RegularExpressions
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary.clsCommonFunctions

''' <summary>
''' Apart from GetDetails, which serves the AdvancedTextBox lookup interface, every member is
''' Shared, so the class needs no instance state for data access.
''' </summary>
Public Class clsRoutingDetail
  Implements AdvancedTextBox.iGetDetails
  ''' <summary>
  ''' Maps row lRow of the first table onto a new entity by column name, so the columns must match
  ''' the SELECT list built by GetSQL_MFG_RoutingDetail. For an empty dataset or a reported error it
  ''' returns the freshly constructed entity untouched, which leaves ID and BOMID at their defaults.
  ''' </summary>
  Public Shared Function Populate_MFG_RoutingDetail(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_RoutingDetail
    Dim typReturnValue As New cls_MFG_RoutingDetail
    Try
      With typConnection.dbcConnector
        Dim chlHandler As Handler = CType(typConnection.chlHandler, Handler)
        'Check for Empty Dataset
        Select Case .DatasetIsEmpty(dtsDataset)
          Case TrueFalseErrorType.Error_Occured
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
          Case TrueFalseErrorType.True_Renamed
            'Do Nothing
          Case TrueFalseErrorType.False_Renamed
            ' lRow defaults to the first row; an index past the row count throws and is reported
            ' by the Catch below.
            With dtsDataset.Tables(0).Rows(lRow)
              typReturnValue.ID = CLng(.Item("ID"))
              typReturnValue.BOMID = CLng(.Item("BOMID"))
              ' Yes/no flags are stored as integers and cast back to YesNoType here, and they are
              ' written out again with CInt in the SQL builders.
              typReturnValue.DefaultEntry = CType(CInt(.Item("DefaultEntry")), YesNoType)
              typReturnValue.IssueNo = CInt(.Item("IssueNo"))
              typReturnValue.BatchSize = CDbl(.Item("BatchSize"))
              typReturnValue.WarehouseID = CLng(.Item("WarehouseID"))
              typReturnValue.FGWarehouseID = CLng(.Item("FGWarehouseID"))
              typReturnValue.BudgetHours = CDbl(.Item("BudgetHours"))
              typReturnValue.BudgetAmount = CDbl(.Item("BudgetAmount"))
              typReturnValue.DebitMaterial = CType(CInt(.Item("DebitMaterial")), YesNoType)
              typReturnValue.CreditFinishedGoods = CType(CInt(.Item("CreditFinishedGoods")), YesNoType)
              typReturnValue.Notes = .Item("Notes").ToString
              ' Only LastUpdated is null-checked; a DBNull in any other converted column makes the
              ' conversion throw, and the caller then receives a partly filled entity.
              If Not IsDBNull(.Item("LastUpdated")) Then
                typReturnValue.LastUpdated = CDate(.Item("LastUpdated"))
              End If
              typReturnValue.Active = CType(CInt(.Item("Active")), YesNoType)
              typReturnValue.WorkCentreID = CLng(.Item("WorkCentreID"))
              ' Operation lines are not read here; the array starts empty so GetMFG_RoutingDetail
              ' can grow it one element at a time.
              typReturnValue.OperationLines = {}
            End With
        End Select
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return typReturnValue
  End Function
  ''' <summary>
  ''' Compares an edited routing with its original, first the header fields and then the operation
  ''' lines by position. An edited numeric or text value counts only when it is set (non-zero or
  ''' non-blank) and differs, so zero or blank means "not supplied". ProductID, OperationDesc and
  ''' Quantity are the exceptions and are compared outright. With bChangeOriginal, each differing
  ''' value is copied onto the original and the scan continues, which merges the edits into it.
  ''' Returns True if an exception is reported.
  ''' </summary>
  Public Shared Function IsBOMRoutingChanged(ByVal typRoutingDetail As LANTAVIA.Entities.cls_MFG_RoutingDetail _
                                    , ByVal typRoutingDetailOrig As LANTAVIA.Entities.cls_MFG_RoutingDetail _
                                    , ByVal iCompareNumberOfOPs As Integer _
                                    , ByVal bChangeOriginal As Boolean _
                                    , ByVal typConnection As IConnectionVars) As Boolean
    Dim bChanged As Boolean = False
    Dim typOriginalOp As cls_MFG_RoutingOperation
    Try
      With typRoutingDetail
        ' The non-short-circuit And is harmless here because both sides are plain comparisons.
        If .WarehouseID > 0 And .WarehouseID <> typRoutingDetailOrig.WarehouseID Then
          If bChangeOriginal Then
            typRoutingDetailOrig.WarehouseID = .WarehouseID
          End If
          bChanged = True
        End If
        If .FGWarehouseID > 0 And .FGWarehouseID <> typRoutingDetailOrig.FGWarehouseID Then
          If bChangeOriginal Then
            typRoutingDetailOrig.FGWarehouseID = .FGWarehouseID
          End If
          bChanged = True
        End If
        If .WorkCentreID > 0 And .WorkCentreID <> typRoutingDetailOrig.WorkCentreID Then
          If bChangeOriginal Then
            typRoutingDetailOrig.WorkCentreID = .WorkCentreID
          End If
          bChanged = True
        End If
        If Not .BatchSize = 0 And .BatchSize <> typRoutingDetailOrig.BatchSize Then
          If bChangeOriginal Then
            typRoutingDetailOrig.BatchSize = .BatchSize
          End If
          bChanged = True
        End If
        If Not .BudgetHours = 0 And .BudgetHours <> typRoutingDetailOrig.BudgetHours Then
          If bChangeOriginal Then
            typRoutingDetailOrig.BudgetHours = .BudgetHours
          End If
          bChanged = True
        End If
        ' For the flag fields, CInt(flag) is combined bitwise with the comparison, whose True is
        ' all bits set, so the result is non-zero only when the edited flag is non-zero and
        ' differs from the original.
        If CInt(.DebitMaterial) And .DebitMaterial <> typRoutingDetailOrig.DebitMaterial Then
          If bChangeOriginal Then
            typRoutingDetailOrig.DebitMaterial = .DebitMaterial
          End If
          bChanged = True
        End If
        If CInt(.CreditFinishedGoods) And .CreditFinishedGoods <> typRoutingDetailOrig.CreditFinishedGoods Then
          If bChangeOriginal Then
            typRoutingDetailOrig.CreditFinishedGoods = .CreditFinishedGoods
          End If
          bChanged = True
        End If

      End With

      ' When iCompareNumberOfOPs is 0, only the header decides the result and the operation lines
      ' are never read.
      If iCompareNumberOfOPs = 0 Then Return bChanged

      ' When iCompareNumberOfOPs is 1, a different number of lines returns the header result
      ' without counting the size difference as a change. Only equal-length lists go on to be
      ' compared line by line.
      If iCompareNumberOfOPs = 1 Then
        If typRoutingDetail.OperationLines.Count <> typRoutingDetailOrig.OperationLines.Count Then Return bChanged
      End If

      ' For any other value of iCompareNumberOfOPs, a difference in line count already counts as a
      ' change, but the loop still compares the lines the two lists share.
      If typRoutingDetail.OperationLines.Count <> typRoutingDetailOrig.OperationLines.Count Then
        bChanged = True
      End If
      ' Starts at -1 so the increment at the top of the loop makes the first line index 0.
      Dim iOperationLineNumber As Integer = -1
      For Each typOperationLine As cls_MFG_RoutingOperation In typRoutingDetail.OperationLines

        iOperationLineNumber += 1
        ' The edited list is longer than the original, so there is no line to pair with; this
        ' counts as a change and ends the scan.
        If typRoutingDetailOrig.OperationLines.Count - 1 < iOperationLineNumber Then
          bChanged = True
          Exit For
        End If
        ' Lines are paired by array position, not by ID, so reordering lines shows up as field
        ' changes.
        typOriginalOp = typRoutingDetailOrig.OperationLines(iOperationLineNumber)
        With typOperationLine
          If .WorkCentreID > 0 And .WorkCentreID <> typOriginalOp.WorkCentreID Then
            If bChangeOriginal Then
              typOriginalOp.WorkCentreID = .WorkCentreID
            End If
            bChanged = True
          End If
          If Not .SetupHours = 0 And .SetupHours <> typOriginalOp.SetupHours Then
            If bChangeOriginal Then
              typOriginalOp.SetupHours = .SetupHours
            End If
            bChanged = True
          End If

          If Not .FabricationHours = 0 And .FabricationHours <> typOriginalOp.FabricationHours Then
            If bChangeOriginal Then
              typOriginalOp.FabricationHours = .FabricationHours
            End If
            bChanged = True
          End If

          If .OperationTypeID > 0 And .OperationTypeID <> typOriginalOp.OperationTypeID Then
            If bChangeOriginal Then
              typOriginalOp.OperationTypeID = .OperationTypeID
            End If
            bChanged = True
          End If
          If .ProductID <> typOriginalOp.ProductID Then
            If bChangeOriginal Then
              typOriginalOp.ProductID = .ProductID
            End If
            bChanged = True
          End If
          If .OperationDesc <> typOriginalOp.OperationDesc Then
            If bChangeOriginal Then
              typOriginalOp.OperationDesc = .OperationDesc
            End If
            bChanged = True
          End If

          If .Quantity <> typOriginalOp.Quantity Then
            If bChangeOriginal Then
              typOriginalOp.Quantity = .Quantity
            End If
            bChanged = True
          End If
          If .UnitCount > 0 And .UnitCount <> typOriginalOp.UnitCount Then
            If bChangeOriginal Then
              typOriginalOp.UnitCount = .UnitCount
            End If
            bChanged = True
          End If

          ' Trim is applied only to the emptiness test; the comparison itself uses the untrimmed
          ' text, so trailing spaces alone can register as a difference.
          If (.DrawingReference.Trim <> "" And .DrawingReference <> typOriginalOp.DrawingReference) Then
            If bChangeOriginal Then
              typOriginalOp.DrawingReference = .DrawingReference
            End If
            bChanged = True
          End If
          If (.MoveTo.Trim <> "" And .MoveTo <> typOriginalOp.MoveTo) Then
            If bChangeOriginal Then
              typOriginalOp.MoveTo = .MoveTo
            End If
            bChanged = True
          End If

        End With
        ' Without merging there is nothing more to learn once a change is known, so the scan stops
        ' after the first line. A header change already detected also returns here after that
        ' line.
        If Not bChangeOriginal And bChanged Then Return True
        ' Stops after the line whose index equals iCompareNumberOfOPs. For example, 2 compares
        ' indices 0, 1 and 2, and 1 compares the first two lines.
        If iOperationLineNumber >= iCompareNumberOfOPs Then Exit For
      Next
      Return bChanged
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    ' Reached only after an exception, so an error is reported as "changed".
    Return True
  End Function
  ''' <summary>
  ''' Saves an existing routing header and its operations. When the routing is marked default or
  ''' active, it first checks other routings of the same BOM (excluding this ID) to settle
  ''' DefaultEntry, which may mean warning or asking the user. Returns False if any step fails. The
  ''' function name is preset to False, so leaving the Try early also returns False.
  ''' </summary>
  Public Shared Function UpdateMFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As IConnectionVars,
                                                    Optional ByVal bWithinTxn As Boolean = False) As Boolean
    UpdateMFG_RoutingDetail = False  'Update unsuccessful
    Dim bolUpdateMFG_RoutingDetail As Boolean = False
    Try
      Dim sSQL As String = ""
      'firstly make checks to see if this is now either a default or active bom,
      'if yes then check if active one already exists just now.
      'If so, must ask if switch to new one, else final message is to say update not active.

      If (typMFG_RoutingDetail.DefaultEntry = YesNoType.Y_Yes) Or
         (typMFG_RoutingDetail.Active = YesNoType.Y_Yes) Then
        ' Looks for a competing routing. An active routing searches for another default; a default
        ' but inactive routing searches for another active one.
        sSQL = "SELECT TOP 1 ID FROM MFG_RoutingDetail WHERE BOMID = " & typMFG_RoutingDetail.BOMID
        'Now check if any other active one exists, if so Msg and USER says replace this one.
        If typMFG_RoutingDetail.Active = 1 Then
          sSQL &= " AND DefaultEntry = " & YesNoType.Y_Yes
        Else
          sSQL &= " AND Active = " & YesNoType.Y_Yes
        End If
        sSQL &= " AND ID <> " & typMFG_RoutingDetail.ID
        Dim dtsDefultCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefultCheck)
          Case TrueFalseErrorType.Error_Occured
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
            Return False
          Case TrueFalseErrorType.True_Renamed
            ' No competitor was found, so this routing becomes the default. This also applies when
            ' it was only made active.
            typMFG_RoutingDetail.DefaultEntry = YesNoType.Y_Yes
          Case TrueFalseErrorType.False_Renamed
            'two conditions here
            '1. have just made this default, and all other inactive
            '2. have just made this active, and there is a default already in Active
            If typMFG_RoutingDetail.Active = YesNoType.N_No Then
              typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_2", MsgBoxStyle.Exclamation) 'There is already an active BOM/Routing for this product, the one you are updating must be made active also.
              Return False
            End If
            Dim bReplacedefault As MsgBoxResult = typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_1", MsgBoxStyle.YesNo + MsgBoxStyle.Question)  'You have set a different bom-routing as the default already, do you want to replace the default?
            If bReplacedefault = MsgBoxResult.Yes Then
              typMFG_RoutingDetail.DefaultEntry = YesNoType.Y_Yes
            Else
              typMFG_RoutingDetail.DefaultEntry = YesNoType.N_No
            End If
        End Select
      End If

      'If so, first make all existing ones That are DEFAULT non-default, then insert this one
      sSQL = ""
      If typMFG_RoutingDetail.DefaultEntry = YesNoType.Y_Yes Then
        ' The reset clears DefaultEntry on every routing of the BOM, this one included. The UPDATE
        ' that follows in the same batch writes this row's flag back, so the two statements must
        ' stay in this order.
        sSQL = "UPDATE MFG_RoutingDetail SET DefaultEntry = 0 WHERE BOMID = " & CStr(typMFG_RoutingDetail.BOMID) & vbNewLine
      End If
      sSQL &= GetSQL_Update_MFG_RoutingDetail(typMFG_RoutingDetail, typConnection)
      ' Preset to True so that, inside a caller's transaction, execution goes straight on to
      ' running the SQL.
      bolUpdateMFG_RoutingDetail = True
      If Not bWithinTxn Then
        ' Outside a caller's transaction this method opens its own, and it must then commit or
        ' roll back below.
        bolUpdateMFG_RoutingDetail = typConnection.dbcConnector.BeginTransaction
        ' Exit Try skips the assignment to the function name, so the result stays False.
        If Not bolUpdateMFG_RoutingDetail Then Exit Try
      End If
      If bolUpdateMFG_RoutingDetail Then
        ' The header batch runs first. Only if it succeeds are the operation lines saved, on the
        ' same connection.
        bolUpdateMFG_RoutingDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
        If bolUpdateMFG_RoutingDetail Then
          'NOW SAVE CHILD RECORDS
          bolUpdateMFG_RoutingDetail = clsRoutingOperation.SaveRoutingOperations(typMFG_RoutingDetail, typConnection)
        End If
      End If
      ' Inside a caller's transaction, the caller decides on commit or rollback, and a failure is
      ' only returned as False.
      If Not bWithinTxn Then
        If bolUpdateMFG_RoutingDetail Then
          bolUpdateMFG_RoutingDetail = typConnection.dbcConnector.CommitTransaction
        End If
        If Not bolUpdateMFG_RoutingDetail Then
          typConnection.dbcConnector.RollbackTransaction
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbOKOnly + vbCritical)
        End If
      End If
      UpdateMFG_RoutingDetail = bolUpdateMFG_RoutingDetail
    Catch ex As Exception
      ' After an exception, only a transaction this method opened is rolled back.
      If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
  End Function
  ''' <summary>
  ''' Inserts a new routing header and its operations. The first routing of a BOM is forced to be
  ''' the default; for any later one the user is asked whether it should replace the current
  ''' default. The issue number is computed inside the same SQL batch: for example, a BOM with
  ''' issues 1, 2 and 3 gives 4, and a BOM with none gives 1. The new ID is set on the entity.
  ''' </summary>
  Public Shared Function InsertMFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As IConnectionVars,
                                                    Optional ByVal bWithinTxn As Boolean = False) As Boolean
    Dim bolInserted As Boolean = False
    Try
      Dim sSQL As String = ""

      ' Any existing routing for the BOM, of any status, means this insert is not the first one.
      sSQL = "SELECT TOP 1 ID FROM MFG_RoutingDetail WHERE BOMID = " & typMFG_RoutingDetail.BOMID
      Dim dtsDefultCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefultCheck)
        Case TrueFalseErrorType.Error_Occured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
          Return False
        Case TrueFalseErrorType.True_Renamed
          'First Entry For this BOM (therefore Must be Default Entry)
          typMFG_RoutingDetail.DefaultEntry = YesNoType.Y_Yes
        Case TrueFalseErrorType.False_Renamed
          'First Ask Default
          Dim bReplacedefault As MsgBoxResult = typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_1", MsgBoxStyle.YesNo + MsgBoxStyle.Question)  'You have set a different bom-routing as the default already, do you want to replace the default?
          If bReplacedefault = MsgBoxResult.Yes Then
            typMFG_RoutingDetail.DefaultEntry = YesNoType.Y_Yes
          Else
            typMFG_RoutingDetail.DefaultEntry = YesNoType.N_No
          End If

      End Select


      ' @IssueNo is declared at the start of the batch because both the SET and the INSERT built
      ' below refer to it.
      sSQL = "DECLARE @IssueNo AS Int " & vbNewLine

      'first make all existing ones non-default, then insert this one
      If typMFG_RoutingDetail.DefaultEntry = YesNoType.Y_Yes Then
        sSQL &= "UPDATE MFG_RoutingDetail SET DefaultEntry = 0 WHERE BOMID = " & CStr(typMFG_RoutingDetail.BOMID) & vbNewLine
      End If
      ' GetSQL_LargestIssue returns a scalar SELECT, so wrapping it in parentheses lets it be
      ' assigned as a subquery.
      sSQL &= "SET @IssueNo = (" & GetSQL_LargestIssue(typMFG_RoutingDetail, typConnection) & ")"
      sSQL &= GetSQL_Insert_MFG_RoutingDetail(typMFG_RoutingDetail, "@IssueNo", typConnection)
      If Not bWithinTxn Then
        typConnection.dbcConnector.BeginTransaction
      End If
      bolInserted = typConnection.dbcConnector.ExecSQL(sSQL)
      If bolInserted Then
        ' The ID is taken from the connector's Identity right after the batch and before
        ' SaveRoutingOperations, which receives the entity with this ID.
        typMFG_RoutingDetail.ID = typConnection.dbcConnector.Identity
        'NOW INSERT CHILD RECORD
        bolInserted = clsRoutingOperation.SaveRoutingOperations(typMFG_RoutingDetail, typConnection)
      End If
      ' _MakeOldInactive asks for the routing this one was based on (_OriginalID) to be switched
      ' off within the same transaction.
      If bolInserted And typMFG_RoutingDetail._MakeOldInactive Then
        bolInserted = MakeOldInactive(typMFG_RoutingDetail, typConnection)
      End If
      If Not bWithinTxn Then
        If bolInserted Then
          bolInserted = typConnection.dbcConnector.CommitTransaction
        End If
        If Not bolInserted Then
          typConnection.dbcConnector.RollbackTransaction()
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbOKOnly + vbCritical)
        End If
      End If
      Return bolInserted
    Catch ex As Exception
      If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return bolInserted
  End Function
  Public Shared Function GetSQL_Insert_MFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal sSQL_IssueNo As String, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typMFG_RoutingDetail

        strSQL = " INSERT INTO [MFG_RoutingDetail] "
        strSQL &= " ( "
        strSQL &= "  [BOMID] "
        strSQL &= ", [IssueNo] "
        strSQL &= ", [DefaultEntry] "
        strSQL &= ", [BatchSize] "
        strSQL &= ", [WarehouseID] "
        strSQL &= ", [FGWarehouseID] "
        strSQL &= ", [BudgetHours] "
        strSQL &= ", [BudgetAmount] "
        strSQL &= ", [DebitMaterial] "
        strSQL &= ", [CreditFinishedGoods] "
        strSQL &= ", [Notes] "
        strSQL &= ", [Active] "
        strSQL &= ", [WorkCentreID] "
        strSQL &= ", [LastUpdated] "
        strSQL &= " ) "
        strSQL &= " VALUES "
        strSQL &= " ( "

        'BOMID, IssueNo, DefaultEntry, BatchSize, WarehouseID, FGWarehouseID, BudgetHours, BudgetAmount, DebitMaterial, CreditFinishedGoods

        strSQL &= "  " & CStr(.BOMID)
        strSQL &= ", " & sSQL_IssueNo
        strSQL &= ", " & CInt(.DefaultEntry)
        ' Invariant formatting keeps '.' as the decimal separator in any thread culture, so a
        ' batch size of 2.5 is written as 2.5 and not 2,5, which would break the value list.
        strSQL &= ", " & .BatchSize.ToString(System.Globalization.CultureInfo.InvariantCulture)
        strSQL &= ", " & CStr(.WarehouseID)
        strSQL &= ", " & CStr(.FGWarehouseID)
        strSQL &= ", " & .BudgetHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
        strSQL &= ", " & .BudgetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
        strSQL &= ", " & CInt(.DebitMaterial)
        strSQL &= ", " & CInt(.CreditFinishedGoods)
        ' Notes is the only free-text value and goes through the connector's Str2SQL for quoting.
        strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
        strSQL &= ", " & CInt(.Active)
        strSQL &= ", " & CStr(.WorkCentreID)
        strSQL &= ", " & "getdate() "
        strSQL &= " ) "

      End With
    Catch ex As Exception
      ' On failure, the returned text is an EXEC LogCriticalError call naming this method, and
      ' that call is what the caller's batch then runs in place of the INSERT.
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Builds an UPDATE that rewrites every stored column from the entity, including BOMID and
  ''' IssueNo, for the row whose ID matches. LastUpdated is set to the server time.
  ''' </summary>
  Public Shared Function GetSQL_Update_MFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typMFG_RoutingDetail
        strSQL = " UPDATE [MFG_RoutingDetail] "
        strSQL &= " SET "
        strSQL &= "  [BOMID] = " & CStr(.BOMID)
        strSQL &= ", [IssueNo] = " & CStr(.IssueNo)
        strSQL &= ", [DefaultEntry] = " & CInt(.DefaultEntry)
        strSQL &= ", [BatchSize] = " & .BatchSize.ToString(System.Globalization.CultureInfo.InvariantCulture)
        strSQL &= ", [WarehouseID] = " & CStr(.WarehouseID)
        strSQL &= ", [FGWarehouseID] = " & CStr(.FGWarehouseID)
        strSQL &= ", [BudgetHours] = " & .BudgetHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
        strSQL &= ", [BudgetAmount] = " & .BudgetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
        strSQL &= ", [DebitMaterial] = " & CInt(.DebitMaterial)
        strSQL &= ", [CreditFinishedGoods] = " & CInt(.CreditFinishedGoods)
        strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
        strSQL &= ", [Active] = " & CInt(.Active)
        strSQL &= ", [WorkCentreID] = " & CStr(.WorkCentreID)
        strSQL &= ", [LastUpdated] = " & "getdate() "

        strSQL &= " WHERE "
        strSQL &= " [ID] "
        strSQL &= " = "
        strSQL &= CStr(.ID)

      End With
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Builds a DELETE of the single header row by ID. It touches only MFG_RoutingDetail.
  ''' </summary>
  Public Shared Function GetSQL_Delete_MFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      strSQL = " DELETE [MFG_RoutingDetail] "
      strSQL &= " WHERE "
      strSQL &= " [ID] = " & CStr(typMFG_RoutingDetail.ID)
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' sCondition is appended as raw SQL right after the FROM, so it must supply its own leading
  ''' space and WHERE, for example " WHERE [ID] = 5". The column order does not matter because
  ''' Populate_MFG_RoutingDetail reads by name.
  ''' </summary>
  Public Shared Function GetSQL_MFG_RoutingDetail(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim strSQL As String = ""
    Try
      strSQL = " SELECT "
      strSQL &= "  [ID] "
      strSQL &= ", [BOMID] "
      strSQL &= ", [DefaultEntry] "
      strSQL &= ", [IssueNo] "
      strSQL &= ", [BatchSize] "
      strSQL &= ", [WarehouseID] "
      strSQL &= ", [FGWarehouseID] "
      strSQL &= ", [BudgetHours] "
      strSQL &= ", [BudgetAmount] "
      strSQL &= ", [DebitMaterial] "
      strSQL &= ", [CreditFinishedGoods] "
      strSQL &= ", [Notes] "
      strSQL &= ", [LastUpdated] "
      strSQL &= ", [Active] "
      strSQL &= ", [WorkCentreID] "
      strSQL &= " FROM [MFG_RoutingDetail] "
      strSQL &= sCondition
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Yields the next issue number for the routing's BOM: 1 when the BOM has no routings (MAX is
  ''' NULL), otherwise the highest plus one. For example, issues 2 and 5 give 6. An aggregate
  ''' without GROUP BY always returns exactly one row.
  ''' </summary>
  Public Shared Function GetSQL_LargestIssue(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      strSQL = " SELECT CASE WHEN MAX(IssueNo) IS NULL THEN " & vbNewLine
      strSQL &= "   1 " & vbNewLine
      strSQL &= " ELSE " & vbNewLine
      strSQL &= "   MAX(IssueNo) + 1 " & vbNewLine
      strSQL &= " END AS IssueNo " & vbNewLine
      strSQL &= " FROM " & vbNewLine
      strSQL &= " MFG_RoutingDetail " & vbNewLine
      strSQL &= " WHERE BOMID = " & CStr(typMFG_RoutingDetail.BOMID) & vbNewLine
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return strSQL
  End Function
  Public Shared Function GetSQL_CopyRouting(ByVal lBOMID As Long, ByVal lRoutingID As Long, ByVal bCopyExistDefault As Boolean, ByVal typConnection As IConnectionVars) As String
    Dim strSQL As String = ""
    Try
      strSQL &= "INSERT INTO MFG_RoutingDetail("
      strSQL &= "  [BOMID] "
      strSQL &= ", [IssueNo] "
      strSQL &= ", [DefaultEntry] "
      strSQL &= ", [BatchSize] "
      strSQL &= ", [WarehouseID] "
      strSQL &= ", [FGWarehouseID] "
      strSQL &= ", [BudgetHours] "
      strSQL &= ", [BudgetAmount] "
      strSQL &= ", [DebitMaterial] "
      strSQL &= ", [CreditFinishedGoods] "
      strSQL &= ", [Notes] "
      strSQL &= ", [LastUpdated] "
      strSQL &= ", [Active] "
      strSQL &= ", [WorkCentreID] "
      strSQL &= " ) " & vbNewLine
      strSQL &= " SELECT "
      strSQL &= "  " & CStr(lBOMID)
      strSQL &= ", @IssueNo "
      ' True keeps the source row's DefaultEntry; False marks the copy as default.
      If bCopyExistDefault Then
        strSQL &= ", [DefaultEntry] "
      Else
        strSQL &= ", " & CInt(YesNoType.Y_Yes)
      End If
      strSQL &= ", [BatchSize] "
      strSQL &= ", [WarehouseID] "
      strSQL &= ", [FGWarehouseID] "
      strSQL &= ", [BudgetHours] "
      strSQL &= ", [BudgetAmount] "
      strSQL &= ", [DebitMaterial] "
      strSQL &= ", [CreditFinishedGoods] "
      strSQL &= ", [Notes] "
      strSQL &= ", " & "GetDate() "
      strSQL &= ", " & CInt(YesNoType.Y_Yes)
      strSQL &= ", [WorkCentreID] "
      strSQL &= " FROM MFG_RoutingDetail WHERE ID = " & CStr(lRoutingID) & vbNewLine
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return strSQL
  End Function

  ''' <summary>
  ''' Takes the same arguments in a different order and passes them to the overload below.
  ''' </summary>
  Public Overloads Shared Function GetSQL_GetProductDefaultRoutingID(ByVal lProductID As Int64, ByVal typConnection As IConnectionVars, Optional ByVal lBOMID As Long = 0) As String
    Dim strSQL As String = ""
    Try
      strSQL = GetSQL_GetProductDefaultRoutingID(typConnection, lProductID, lBOMID)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Joins to MFG_BOM so the product filter applies in both modes. With lBOMID 0, it finds the
  ''' routing that is the default of the product's default BOM. Otherwise it returns the routings of
  ''' that BOM, which can be several rows.
  ''' </summary>
  Public Overloads Shared Function GetSQL_GetProductDefaultRoutingID(ByVal typConnection As IConnectionVars, ByVal lProductID As Int64, Optional ByVal lBOMID As Long = 0) As String
    Dim strSQL As String = ""
    Try
      Dim sSQL As String = ""
      sSQL = "SELECT MFG_RoutingDetail.ID FROM MFG_RoutingDetail "
      sSQL &= " INNER JOIN MFG_BOM ON MFG_BOM.ID = MFG_RoutingDetail.BOMID "
      sSQL &= " WHERE MFG_BOM.ProductID = " & CStr(lProductID)
      If lBOMID = 0 Then
        sSQL &= " AND MFG_BOM.DefaultEntry = " & CInt(YesNoType.Y_Yes)
        sSQL &= " AND MFG_RoutingDetail.DefaultEntry = " & CInt(YesNoType.Y_Yes)
      Else
        sSQL &= " AND MFG_RoutingDetail.BOMID = " & CStr(lBOMID)
      End If
      strSQL = sSQL
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return strSQL
  End Function
  ''' <summary>
  ''' Takes the same arguments in a different order and passes them to the overload below.
  ''' </summary>
  Public Overloads Shared Function GetProductDefaultRoutingID(ByVal lProductID As Int64, ByVal typConnection As IConnectionVars, Optional ByVal lBOMID As Long = 0) As Int64
    Dim lReturnValue As Int64 = 0
    Try
      lReturnValue = GetProductDefaultRoutingID(typConnection, lProductID, lBOMID)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return lReturnValue
  End Function
  ''' <summary>
  ''' Runs the query above and returns the ID of the first row. It returns 0 when there is no row or
  ''' after a reported error. The SQL has no ORDER BY, so when several routings match, whichever row
  ''' comes first is used.
  ''' </summary>
  Public Overloads Shared Function GetProductDefaultRoutingID(ByVal typConnection As IConnectionVars, ByVal lProductID As Int64, Optional ByVal lBOMID As Long = 0) As Int64
    Dim lReturnValue As Int64 = 0
    Try
      Dim dbcConnector As IDatabaseInterface = typConnection.dbcConnector
      Dim chlHandler As Handler = CType(typConnection.chlHandler, Handler)
      Dim sSQL As String = GetSQL_GetProductDefaultRoutingID(typConnection, lProductID, lBOMID)
      Dim dtsTemp As DataSet
      With dbcConnector
        dtsTemp = .GetDataSet(sSQL)
        Select Case .DatasetIsEmpty(dtsTemp)
          Case TrueFalseErrorType.Error_Occured
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, .GetErrorException)
          Case TrueFalseErrorType.True_Renamed
            'Do Nothing
          Case TrueFalseErrorType.False_Renamed
            ' Val turns text that is not numeric into 0 instead of throwing.
            lReturnValue = CLng(Val(dtsTemp.Tables(0).Rows(0).Item("ID").ToString))
        End Select
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return lReturnValue
  End Function
  ''' <summary>
  ''' Takes the same arguments in a different order and passes them to the overload below.
  ''' </summary>
  Public Overloads Shared Function GetMFG_RoutingDetail(ByVal lMFG_RoutingDetailID As Int64, ByVal typConnection As IConnectionVars, _
                                      Optional ByVal bHeaderDetailsOnly As Boolean = False, _
                                      Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_RoutingDetail
    Dim typReturnValue As New cls_MFG_RoutingDetail
    Try
      typReturnValue = GetMFG_RoutingDetail(typConnection, lMFG_RoutingDetailID, bHeaderDetailsOnly, bApplyWastage)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return typReturnValue
  End Function
  ''' <summary>
  ''' Wraps the ID in a " WHERE [ID] = n" clause and hands it to the loader that takes a search
  ''' clause.
  ''' </summary>
  Public Overloads Shared Function GetMFG_RoutingDetail(ByVal typConnection As IConnectionVars, ByVal lMFG_RoutingDetailID As Int64, _
                                                        Optional ByVal bHeaderDetailsOnly As Boolean = False, _
                                                        Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_RoutingDetail
    Dim typReturnValue As New cls_MFG_RoutingDetail
    Try
      typReturnValue = GetMFG_RoutingDetail(typConnection, " WHERE [ID] = " & lMFG_RoutingDetailID, bHeaderDetailsOnly, bApplyWastage)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return typReturnValue
  End Function
  ''' <summary>
  ''' This overload always loads without applying wastage.
  ''' </summary>
  Public Overloads Shared Function GetMFG_RoutingDetail(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderDetailsOnly As Boolean = False) As cls_MFG_RoutingDetail
    Dim typReturnValue As New cls_MFG_RoutingDetail
    Try
      typReturnValue = GetMFG_RoutingDetail(typConnection, sSearchClause, bHeaderDetailsOnly, False)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return typReturnValue
  End Function
  ''' <summary>
  ''' Main loader. It selects with the raw search clause, maps the first row only, and then, unless
  ''' bHeaderDetailsOnly is set, attaches the BOM, the job-usage markers and the operation lines. An
  ''' empty result leaves ID and BOMID at their defaults, so the dependent steps skip themselves.
  ''' </summary>
  Public Overloads Shared Function GetMFG_RoutingDetail(ByVal typConnection As IConnectionVars, ByVal sSearchClause As String, Optional ByVal bHeaderDetailsOnly As Boolean = False, Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_RoutingDetail
    Dim typReturnValue As New cls_MFG_RoutingDetail
    Try
      Dim dbcConnector As IDatabaseInterface = typConnection.dbcConnector
      Dim chlHandler As Handler = CType(typConnection.chlHandler, Handler)
      Dim sSQL As String = ""
      sSQL = GetSQL_MFG_RoutingDetail(typConnection, sSearchClause)
      Dim dtsTemp As DataSet = dbcConnector.GetDataSet(sSQL)
      typReturnValue = Populate_MFG_RoutingDetail(dtsTemp, typConnection)
      With typReturnValue
        ' Reset here because Populate_MFG_RoutingDetail only assigns the array when a row is
        ' found, and the ReDim below needs a non-Nothing array.
        .OperationLines = {}
        If Not bHeaderDetailsOnly Then
          'BOM Details
          If .BOMID > 0 Then
            .BOMDetails = clsBOM.GetMFG_BOM("WHERE ID = " & typReturnValue.BOMID, False, typConnection, False, " ", bApplyWastage)

            'Check Usage in Job
            sSQL = "SELECT TOP 1 ID FROM MFG_Job WHERE RoutingID = " & CStr(typReturnValue.ID)
            dtsTemp = dbcConnector.GetDataSet(sSQL)
            Select Case dbcConnector.DatasetIsEmpty(dtsTemp)
              Case TrueFalseErrorType.Error_Occured
                chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, dbcConnector.GetErrorException)
              Case TrueFalseErrorType.True_Renamed
                'Not used
              Case TrueFalseErrorType.False_Renamed
                'Used in Job
                ._UsedInJob = True

                'Save the ORIGINAL ID, so that when (if) saved if we create a new ID
                'then anything POINTING to that ID can also update the newly created one.
                ._OriginalID = .ID
                ' The issue number is kept together with the ID so a later save can tell the
                ' loaded revision apart from the new one. InsertMFG_RoutingDetail uses _OriginalID
                ' through MakeOldInactive.
                ._OriginalIssueNo = .IssueNo
            End Select

          End If
          'Routing Operations
          If .ID > 0 Then
            Dim dtvOperationLines As DataView = clsRoutingOperation.GetRoutingOperationLines(typReturnValue.ID, typConnection, bApplyWastage)
            For iIDX As Integer = 0 To dtvOperationLines.Count - 1
              ' Grows the array by one while keeping its contents. For example, with Length 2 the
              ' new upper bound is 2, giving three slots, and the new line is written at index 2.
              ReDim Preserve .OperationLines(.OperationLines.Length)
              .OperationLines(.OperationLines.Length - 1) = clsRoutingOperation.Populate_MFG_RoutingOperation(dtvOperationLines, typConnection, iIDX)
            Next
          End If
        End If
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return typReturnValue
  End Function

  ''' <summary>
  ''' Picks one routing for a BOM, preferring active, then default, then the highest issue. For
  ''' example, rows (Active, Default, Issue) of (1,0,3), (1,1,2) and (0,1,5) select (1,1,2). It then
  ''' loads that routing, header only by default. With no match it returns an empty entity.
  ''' </summary>
  Public Shared Function GetMFG_RoutingDetailDefault(ByVal typConnection As IConnectionVars, ByVal lBOMID As Long, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bHeaderOnly As Boolean = True) As cls_MFG_RoutingDetail
    Dim typReturnValue As New cls_MFG_RoutingDetail
    Try
      With typConnection.dbcConnector
        Dim chlHandler As Handler = CType(typConnection.chlHandler, Handler)
        Dim sSQL As String = ""
        Dim dtsTemp As DataSet
        Dim lRoutingID As Long = 0
        sSQL = " SELECT TOP 1 MFG_RoutingDetail.ID "
        sSQL &= " FROM MFG_RoutingDetail "
        sSQL &= " WHERE BOMID = " & lBOMID
        If bActiveOnly Then
          sSQL &= " AND Active = 1 "
        End If
        sSQL &= " Order by Active DESC, DefaultEntry DESC, IssueNo DESC"
        dtsTemp = .GetDataSet(sSQL)
        Select Case .DatasetIsEmpty(dtsTemp)
          Case TrueFalseErrorType.Error_Occured
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, .GetErrorException)
          Case TrueFalseErrorType.True_Renamed
            'NO Routing for BOM, therefore exit with empty return-value
          Case TrueFalseErrorType.False_Renamed
            ' The ID arrives as an Object and is converted implicitly on assignment.
            lRoutingID = dtsTemp.Tables(0).Rows(0).Item("ID")
        End Select
        If lRoutingID > 0 Then
          typReturnValue = GetMFG_RoutingDetail(typConnection, lRoutingID, bHeaderOnly)
        End If
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return typReturnValue
  End Function
  ''' <summary>
  ''' Makes one routing the only default of its BOM. An inactive routing is refused with a message.
  ''' When the routing row is not found at all, it goes ahead anyway.
  ''' </summary>
  Public Shared Function MakeRoutingDefault(ByVal lRoutingID As Long, ByVal lBOMID As Long, ByVal typConnection As IConnectionVars) As Boolean
    Dim bReturnValue As Boolean
    Try
      Dim sSQL As String = ""

      sSQL = " SELECT Active FROM MFG_RoutingDetail WHERE ID = " & CStr(lRoutingID)
      Dim dtsCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCheck)
        Case TrueFalseErrorType.Error_Occured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
          Return False
        Case TrueFalseErrorType.True_Renamed
          'continue
        Case TrueFalseErrorType.False_Renamed
          If dtsCheck.Tables(0).Rows(0).Item("Active") = YesNoType.N_No Then
            typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_3", MsgBoxStyle.Exclamation) ' Cannot make default Routing that is In-Active
            Return False
          End If
      End Select
      ' The clear comes before the set in the same batch, so the chosen routing ends up as the
      ' only default even though the first statement also clears it.
      sSQL = "UPDATE MFG_RoutingDetail SET DefaultEntry = 0 WHERE BOMID = " & CStr(lBOMID) & vbNewLine
      sSQL &= " UPDATE MFG_RoutingDetail SET DefaultEntry = 1 WHERE ID = " & lRoutingID
      bReturnValue = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return bReturnValue
  End Function
  ''' <summary>
  ''' Sets or clears a routing's Active flag. Activating needs no checks. Deactivating a routing
  ''' that the caller says is the default (iDefaultEntry = 1) is allowed only when another routing
  ''' of the same BOM is still active; otherwise a message is shown and False is returned.
  ''' iDefaultEntry comes from the caller and is not read from the database.
  ''' </summary>
  Public Shared Function SetRoutingActiveFlag(ByVal lRoutingID As Long, ByVal lBOMID As Long, ByVal iDefaultEntry As Integer, ByVal bActive As Boolean, ByVal typConnection As IConnectionVars) As Boolean
    Dim bReturnValue As Boolean
    Try
      Dim sSQL As String = ""

      Dim eActiveFlag As YesNoType
      If bActive Then
        eActiveFlag = YesNoType.Y_Yes
      Else
        eActiveFlag = YesNoType.N_No
        If iDefaultEntry = 1 Then
          'Cannot make default Routing that is In-Active, unless there exists ANOTHER routing that is also active
          sSQL = "SELECT TOP 1 ID FROM MFG_RoutingDetail WHERE BOMID = " & CStr(lBOMID)
          sSQL &= " AND Active = " & YesNoType.Y_Yes
          sSQL &= " AND ID <> " & CStr(lRoutingID) 'Other Than this one
          Dim dtsDefultCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
          Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefultCheck)
            Case TrueFalseErrorType.Error_Occured
              typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
              Return False
            Case TrueFalseErrorType.True_Renamed 'i.e. There is no other Active Routing, so cannot deactivate
              typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_2", MsgBoxStyle.Exclamation) ' Cannot de-activate ONLY Routing that is also default.
              Return False
            Case TrueFalseErrorType.False_Renamed
              'OK to continue
          End Select
        End If
      End If
      sSQL &= " UPDATE MFG_RoutingDetail SET Active = " & CInt(eActiveFlag) & " WHERE ID = " & CStr(lRoutingID)
      bReturnValue = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return bReturnValue
  End Function
  ''' <summary>
  ''' Copies routings onto a newly saved BOM according to _ExistRoutingID. A value of 0 means there
  ''' is nothing to copy and counts as success. A value of -1 copies every active routing of the BOM
  ''' _OriginalID, keeping their default flags. Any other value copies that single routing as the
  ''' new default. Each copy is one batch: the next issue number, the header copy and the
  ''' operation-line copy.
  ''' </summary>
  Public Shared Function CopyRoutingDetails(ByVal typBOM As LANTAVIA.Entities.cls_MFG_BOM, ByVal typConnection As IConnectionVars) As Boolean
    Dim bReturnValue As Boolean
    Try

      Dim sSQL As String = ""

      Dim typRoutingDetail As New cls_MFG_RoutingDetail
      If typBOM._ExistRoutingID = 0 Then Return True
      ' This entity only carries the new BOMID, so GetSQL_LargestIssue numbers the copies within
      ' the new BOM.
      typRoutingDetail.BOMID = typBOM.ID
      clsCommonFunctions.DebugWriteline("clsRoutingDetail(531)new BomID=" & typBOM.ID & ", orig=" & typBOM._OriginalID)
      If typBOM._ExistRoutingID = -1 Then '(Copy From Item option sets this to -1, and relies on
        '                            this code to copy ALL routings (if any) and the operation lines)
        'Step 1. 
        'SELECT all routings for original-id
        sSQL = "SELECT ID FROM MFG_RoutingDetail WHERE BOMID = " & typBOM._OriginalID
        sSQL &= " AND MFG_RoutingDetail.Active = " & YesNoType.Y_Yes
        Dim dtsDefultCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
        If typConnection.dbcConnector.DatasetIsEmpty(dtsDefultCheck) = TrueFalseErrorType.Error_Occured Then Return False
        If typConnection.dbcConnector.DatasetIsEmpty(dtsDefultCheck) = TrueFalseErrorType.True_Renamed Then Return True

        'Step 2. 
        'for each routing, duplicate the routing and all child lines
        For iR As Integer = 0 To dtsDefultCheck.Tables(0).Rows.Count - 1

          ' Each batch computes its own issue number after the previous copy has run, so copying
          ' three routings into an empty BOM numbers them 1, 2 and 3.
          sSQL = " DECLARE @IssueNo AS Int "
          sSQL &= " DECLARE @RoutingID as bigint "
          sSQL &= " SET @IssueNo = (" & GetSQL_LargestIssue(typRoutingDetail, typConnection) & ")"

          sSQL &= GetSQL_CopyRouting(typBOM.ID, CLng(dtsDefultCheck.Tables(0).Rows(iR).Item("ID")), True, typConnection)

          sSQL &= clsRoutingOperation.GetSQL_CopyRoutingOperation(CLng(dtsDefultCheck.Tables(0).Rows(iR).Item("ID")), typConnection)
          bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
          If Not bReturnValue Then clsCommonFunctions.DebugWriteline("clsRoutingDetail(546)" & bReturnValue & " ssql:" & sSQL)
          ' The first failing copy ends the method with False; copies already executed are not
          ' undone here.
          If Not bReturnValue Then
            Return False
          End If
        Next

      Else
        'Original Copy from existing Item Routing
        sSQL = " DECLARE @IssueNo AS Int "
        sSQL &= " DECLARE @RoutingID as bigint "
        sSQL &= " SET @IssueNo = (" & GetSQL_LargestIssue(typRoutingDetail, typConnection) & ")"

        sSQL &= GetSQL_CopyRouting(typBOM.ID, typBOM._ExistRoutingID, False, typConnection)
        sSQL &= clsRoutingOperation.GetSQL_CopyRoutingOperation(typBOM._ExistRoutingID, typConnection)
        bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return bReturnValue
  End Function
  ''' <summary>
  ''' Runs the GetSQL_LargestIssue query and returns its value, which is the next free issue number
  ''' (highest plus one, or 1 for a BOM without routings). It returns 0 after a reported error.
  ''' </summary>
  Public Shared Function GetLargestIssue(ByVal typRouting As cls_MFG_RoutingDetail, ByVal typConnection As IConnectionVars) As Integer
    Dim iReturnValue As Integer
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_LargestIssue(typRouting, typConnection)
      Dim dtsRoutings As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRoutings)
        Case TrueFalseErrorType.Error_Occured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
          Return 0
        Case TrueFalseErrorType.True_Renamed
        Case TrueFalseErrorType.False_Renamed
          iReturnValue = dtsRoutings.Tables(0).Rows(0).Item("IssueNo")
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return iReturnValue
  End Function
  ''' <summary>
  ''' Switches off the routing that an edited copy was based on, identified by _OriginalID, using
  ''' ExecTransaction so that it runs within the caller's open transaction.
  ''' </summary>
  Public Shared Function MakeOldInactive(ByVal typRouting As cls_MFG_RoutingDetail, ByVal typConnection As IConnectionVars) As Boolean
    Dim bReturnValue As Boolean
    Try
      Dim sSQL As String = ""
      sSQL = " UPDATE MFG_RoutingDetail SET Active = " & CInt(YesNoType.N_No)
      sSQL &= " WHERE ID = " & CStr(typRouting._OriginalID)
      bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return bReturnValue
  End Function

  ''' <summary>
  ''' Lookup for the AdvancedTextBox, returning its results through the ByRef arguments. Searching
  ''' by ID matches the routing ID; searching by code matches the linked BOM's Name; searching by
  ''' description only matches a routing with ID 0. A hit sets sCode to the BOM name, clears
  ''' sDescription and sets lID.
  ''' </summary>
  Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String _
          , sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField _
          , chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
    Try
      Dim sSQL = ""
      If eSearch = AdvancedTextBox.eSearchField.sSearchCode Then
        ' An empty code cannot identify anything, so the search ends before any query runs.
        If sCode = "" Then Return False
      End If
      sSQL &= " SELECT "
      sSQL &= "    MFG_RoutingDetail.[ID] "
      sSQL &= "  , MFG_BOM.Name "
      sSQL &= " FROM "
      sSQL &= "   [MFG_RoutingDetail] "
      ' LEFT JOIN keeps routings whose BOM row is missing, so an ID search still finds them.
      sSQL &= "   LEFT JOIN [MFG_BOM] ON [MFG_BOM].[ID] = [MFG_RoutingDetail].[BOMID] "

      If eSearch = AdvancedTextBox.eSearchField.sSearchID Then 'By ID
        sSQL &= " WHERE MFG_RoutingDetail.[ID] = " & lID
      Else
        sSQL &= " WHERE "
        Select Case eSearch
          Case AdvancedTextBox.eSearchField.sSearchCode
            sSQL &= " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
          Case AdvancedTextBox.eSearchField.sSearchDesc
            sSQL &= " MFG_RoutingDetail.[ID] = 0 "
        End Select
      End If
      Dim dtsDetails As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)
        Case TrueFalseErrorType.Error_Occured
          chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException)
          Return False
        Case TrueFalseErrorType.True_Renamed
          'Data Set EMPTY
          Return False
        Case TrueFalseErrorType.False_Renamed
          ' Several BOMs can share a name, so more than one match is treated as not found instead
          ' of picking one.
          If dtsDetails.Tables(0).Rows.Count > 1 Then Return False

          sCode = dtsDetails.Tables(0).Rows(0).Item("Name")
          sDescription = ""
          lID = dtsDetails.Tables(0).Rows(0).Item("ID")
          Return True
      End Select
    Catch ex As Exception
      chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbExclamation)
    End Try
    Return False
  End Function
  ''' <summary>
  ''' Reports whether any routing in the whole table is active, regardless of BOM. It returns False
  ''' after a reported error.
  ''' </summary>
  Public Shared Function ActiveRoutingsExist(ByVal typConnection As clsConnectionVars) As Boolean
    Dim bReturnValue As Boolean
    Try
      Dim sSQL As String = ""
      sSQL = " Select Top 1 ID From MFG_RoutingDetail Where Active = 1 "
      Dim dsttemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dsttemp)
        Case TrueFalseErrorType.Error_Occured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
          Return False
        Case TrueFalseErrorType.True_Renamed
          Return False
        Case TrueFalseErrorType.False_Renamed
          If dsttemp.Tables(0).Rows.Count > 0 Then
            Return True
          Else
            Return False
          End If

      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try
    Return bReturnValue

  End Function
  ''' <summary>
  ''' Recalculates BudgetAmount for every active routing that has at least one operation on the
  ''' given work centre. The sum runs over all of that routing's operations, whichever work centre
  ''' each one uses. The result is whatever ExecSQL returns, and an exception leaves it at the
  ''' Boolean default, False.
  ''' </summary>
  Public Shared Function UpdateBudgetAmountsForWorkCentre(ByVal _typMFG_WorkCentre As cls_MFG_WorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""
      Dim sSBuilder As New StringBuilder
      sSBuilder.Append(" Declare @RoundingDigits as Integer ")
      sSBuilder.Append(" Set @RoundingDigits = ")
      ' The ROUTING_TIME preference sets the precision of the time figure: a NumField1 of 2 means
      ' 4 decimal places, and any other value (or NULL, read as 1) means 2.
      sSBuilder.Append(" 	Case When (Select IsNull(NumField1, 1) as RoutingTime from ClientPreferences RT_Pref ")
      sSBuilder.Append(" 				Inner Join Param RT_Param on RT_Param.ID = RT_Pref.DefaultID ")
      sSBuilder.Append(" 				Where RT_Pref.FieldName = 'ROUTING_TIME') = 2 ")
      sSBuilder.Append(" 	Then  4  Else  2  End ")
      sSBuilder.Append("  ")
      sSBuilder.Append(" Update MFG_RoutingDetail ")
      sSBuilder.Append(" Set BudgetAmount = RecalcBudgets.ReCalcBudgetAmount ")
      sSBuilder.Append(" , LastUpdated = GetDate() ")
      sSBuilder.Append(" From MFG_RoutingDetail ")
      sSBuilder.Append(" Inner Join ( Select ")
      sSBuilder.Append(" 				RO.RoutingDetailID, ")
      sSBuilder.Append(" 				Sum( ")
      ' For each operation, time = setup/60 + fabrication/60 × BatchSize, rounded to
      ' @RoundingDigits, and cost = time × DirectHour × (1 + OverheadPerc/100), rounded to 2
      ' places. For example, setup 30, fabrication 6, batch 10, rate 20 and overhead 10 give 0.5 +
      ' 1.0 = 1.5, then 1.5 × 20 × 1.1 = 33.00.
      sSBuilder.Append(" 					Round(Round(Round(RO.SetupHours, 2) / 60 + (Round(RO.FabricationHours, 6) / 60 * RD.BatchSize), @RoundingDigits) ")
      sSBuilder.Append(" 					* IsNull(WC.DirectHour, 0) * (1 + WC.OverheadPerc / 100), 2) ")
      sSBuilder.Append(" 					) as ReCalcBudgetAmount ")
      sSBuilder.Append(" 			From MFG_RoutingDetail RD ")
      sSBuilder.Append(" 			Inner Join MFG_RoutingOperation RO on RO.RoutingDetailID = RD.ID ")
      sSBuilder.Append(" 			Inner Join MFG_WorkCentre WC on WC.ID = RO.WorkCentreID ")
      ' DISTINCT keeps each affected routing to a single row, so matching it against RD.ID filters
      ' the operation rows without duplicating them in the sum.
      sSBuilder.Append(" 			Cross Apply (Select Distinct XRO.RoutingDetailID, XRD.[BatchSize] from MFG_RoutingOperation XRO ")
      sSBuilder.Append(" 						Inner Join MFG_RoutingDetail XRD on XRD.ID = XRO.RoutingDetailID ")
      sSBuilder.Append(String.Format(" 					where XRD.Active=1 and XRO.WorkCentreID = {0}) as AffectedRoutings ", _typMFG_WorkCentre.ID))
      sSBuilder.Append(" 			Where AffectedRoutings.RoutingDetailID = RD.ID ")
      sSBuilder.Append(" 			Group By RO.RoutingDetailID ")
      sSBuilder.Append(" 			) as RecalcBudgets on RecalcBudgets.RoutingDetailID = MFG_RoutingDetail.ID ")
      sSQL = sSBuilder.ToString
      UpdateBudgetAmountsForWorkCentre = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not UpdateBudgetAmountsForWorkCentre Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, vbOKOnly + vbCritical)
    End Try

  End Function
End Class
