' Maps VALLATRO_BatchCardLoadSeq rows to and from cls_VALLATRO_BatchCardLoadSeq records by
' building SQL text and running it through typConnection.dbcConnector. Reads flow from
' GetVALLATRO_BatchCardLoadSeq to GetSQL_VALLATRO_BatchCardLoadSeq, then GetDataSet, then the
' DataSet Populate overload, which hands table 0's view to the DataView overload. Writes flow from
' Update or Insert to the matching GetSQL_ builder, then ExecSQL. The two Save methods spread a
' change in used or picked quantity across the sequence rows of one BatchCardPartsUsedID,
' rewriting each row they touch. Each rewritten row gets Quantity recomputed as SeqPickedQty minus
' SeqUsedQty, and ThisLoadComplete set to Yes when that is zero or less.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Shared data access for VALLATRO_BatchCardLoadSeq rows. Every method reports failures through
''' typConnection.chlHandler and returns a default (a blank record, False or a logging statement)
''' instead of throwing.
''' </summary>
Public Class clsBatchCardLoadSeq
    ''' <summary>
    ''' Builds a record from row lRow of the view. The record is created before the Try, so if any
    ''' column read raises, the fields already set are kept and the partly filled record is
    ''' returned. The four ID-style columns are parsed from their text with Val rather than cast
    ''' directly. The nullable date columns are assigned only when not DBNull, so a null date leaves
    ''' the record's own default in place.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCardLoadSeq(dtvDataView As DataView, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_VALLATRO_BatchCardLoadSeq
        Dim typCriteria As New LANTAVIA.Entities.cls_VALLATRO_BatchCardLoadSeq
        Dim rwwRowView As DataRowView
        Try
            ' An lRow at or beyond the view's Count raises here and lands in the Catch, so the
            ' caller gets an unfilled record rather than an exception.
            rwwRowView = dtvDataView(lRow)
            typCriteria.ID = Val(rwwRowView.Item("ID").ToString)
            typCriteria.SplitOriginalID = Val(rwwRowView.Item("SplitOriginalID").ToString)
            typCriteria.SeqPickedQty = rwwRowView.Item("SeqPickedQty")
            typCriteria.SeqUsedQty = rwwRowView.Item("SeqUsedQty")
            ' The stored column value is cast straight to the YesNoType enum, so the database must
            ' hold the enum's numeric codes.
            typCriteria.DoNotLoad = CType(rwwRowView.Item("DoNotLoad"), YesNoType)
            typCriteria.ReadyToLoad = CType(rwwRowView.Item("ReadyToLoad"), YesNoType)
            typCriteria.BatchCardPartsUsedID = rwwRowView.Item("BatchCardPartsUsedID")
            typCriteria.Sequence = rwwRowView.Item("Sequence")
            typCriteria.Quantity = rwwRowView.Item("Quantity")
            If Not IsDBNull(rwwRowView.Item("StartTime")) Then typCriteria.StartTime = rwwRowView.Item("StartTime")
            If Not IsDBNull(rwwRowView.Item("EndTime")) Then typCriteria.EndTime = rwwRowView.Item("EndTime")
            typCriteria.BatchHasBeenSplit = CType(rwwRowView.Item("BatchHasBeenSplit"), YesNoType)
            typCriteria.ThisLoadComplete = CType(rwwRowView.Item("ThisLoadComplete"), YesNoType)
            typCriteria.LoadFullyUsed = CType(rwwRowView.Item("LoadFullyUsed"), YesNoType)
            typCriteria.UsedForOutputQty = rwwRowView.Item("UsedForOutputQty")
            typCriteria.OutputQty = rwwRowView.Item("OutputQty")
            typCriteria.OutputUOMID = rwwRowView.Item("OutputUOMID")
            If Not IsDBNull(rwwRowView.Item("EnteredDate")) Then typCriteria.EnteredDate = rwwRowView.Item("EnteredDate")
            typCriteria.EnteredByID = Val(rwwRowView.Item("EnteredByID").ToString)
            If Not IsDBNull(rwwRowView.Item("LastUpdated")) Then typCriteria.LastUpdated = rwwRowView.Item("LastUpdated")
            typCriteria.LastUserID = Val(rwwRowView.Item("LastUserID").ToString)

            If dtvDataView.Table.Columns.Contains("OrigSeqUsedQty") Then
                ' OrigSeqUsedQty is not in the column list built by GetSQL_VALLATRO_BatchCardLoadSeq.
                ' It is only filled when the view comes from a query that selects it, and the
                ' Contains check keeps other views from failing.
                If Not IsDBNull(rwwRowView.Item("OrigSeqUsedQty")) Then typCriteria._OrigSeqUsedQty = rwwRowView.Item("OrigSeqUsedQty")
            End If

            rwwRowView = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typCriteria

    End Function

    ''' <summary>
    ''' Checks the dataset first with the connector's three-state DatasetIsEmpty. Only the False
    ''' (has rows) result reads row lRow of table 0's DefaultView. Both the empty result and the
    ''' error result return the blank record created above; only the error is logged.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCardLoadSeq(dtsDataset As DataSet, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_VALLATRO_BatchCardLoadSeq
        Dim typCriteria As New LANTAVIA.Entities.cls_VALLATRO_BatchCardLoadSeq
        Dim tefEmpty As TrueFalseErrorType
        Try
            tefEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tefEmpty = TrueFalseErrorType.ERROR Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            ElseIf tefEmpty = LANTAVIA.Enums.TrueFalseErrorType.True Then
                'no rows to populate criteria
            Else
                'populate this structure from the dataset passed in 
                typCriteria = Populate_VALLATRO_BatchCardLoadSeq(dtsDataset.Tables(0).DefaultView, typConnection, lRow)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typCriteria

    End Function

    ''' <summary>
    ''' Executes whatever text the update builder returns. When that builder fails, it returns its
    ''' LogCriticalError statement, and that statement is what ExecSQL runs here. A False result
    ''' from ExecSQL is logged with the connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateVALLATRO_BatchCardLoadSeq(typVALLATRO_BatchCardLoadSeq As cls_VALLATRO_BatchCardLoadSeq, typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_VALLATRO_BatchCardLoadSeq(typVALLATRO_BatchCardLoadSeq, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Same flow as the update, using the insert builder. ID is not part of the insert and nothing
    ''' is read back, so the passed record's ID is not changed by this call.
    ''' </summary>
    Public Shared Function InsertVALLATRO_BatchCardLoadSeq(ByVal typVALLATRO_BatchCardLoadSeq As cls_VALLATRO_BatchCardLoadSeq, typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_VALLATRO_BatchCardLoadSeq(typVALLATRO_BatchCardLoadSeq, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Column names and VALUES entries are appended in matching order and pair up purely by
    ''' position. Adding or moving a column means editing both lists at the same place.
    ''' </summary>
    Public Shared Function GetSQL_Insert_VALLATRO_BatchCardLoadSeq(ByVal typVALLATRO_BatchCardLoadSeq As cls_VALLATRO_BatchCardLoadSeq, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Dim typCriteria As LANTAVIA.Entities.cls_VALLATRO_BatchCardLoadSeq

        Try

            typCriteria = typVALLATRO_BatchCardLoadSeq

            sSQL = " INSERT INTO [VALLATRO_BatchCardLoadSeq] "
            sSQL = sSQL & " ( "
            sSQL = sSQL & "  [BatchCardPartsUsedID] "
            sSQL = sSQL & ", [SplitOriginalID] "
            sSQL = sSQL & ", [SeqPickedQty] "
            sSQL = sSQL & ", [SeqUsedQty] "
            sSQL = sSQL & ", [DoNotLoad] "
            sSQL = sSQL & ", [ReadyToLoad] "
            sSQL = sSQL & ", [Sequence] "
            sSQL = sSQL & ", [Quantity] "
            sSQL = sSQL & ", [StartTime] "
            sSQL = sSQL & ", [EndTime] "
            sSQL = sSQL & ", [BatchHasBeenSplit] "
            sSQL = sSQL & ", [ThisLoadComplete] "
            sSQL = sSQL & ", [LoadFullyUsed] "
            sSQL = sSQL & ", [UsedForOutputQty] "
            sSQL = sSQL & ", [OutputQty] "
            sSQL = sSQL & ", [OutputUOMID] "
            sSQL = sSQL & ", [EnteredDate] "
            sSQL = sSQL & ", [EnteredByID] "

            sSQL = sSQL & ", [LastUpdated] "

            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & " ) "
            'added ReadyToLoad field
            sSQL = sSQL & " VALUES "
            sSQL = sSQL & " ( "
            ' Numbers and YesNoType values are concatenated unquoted; an enum concatenated with &
            ' contributes its underlying numeric value. Dates go through Date2SQL instead.
            sSQL = sSQL & "  " & typCriteria.BatchCardPartsUsedID & ""
            sSQL = sSQL & ", " & typCriteria.SplitOriginalID & ""
            sSQL = sSQL & ", " & typCriteria.SeqPickedQty & ""
            sSQL = sSQL & ", " & typCriteria.SeqUsedQty & ""
            sSQL = sSQL & ", " & typCriteria.DoNotLoad & ""
            sSQL = sSQL & ", " & typCriteria.ReadyToLoad & ""
            sSQL = sSQL & ", " & typCriteria.Sequence & ""
            sSQL = sSQL & ", " & typCriteria.Quantity & ""
            sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(typCriteria.StartTime)
            sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(typCriteria.EndTime)
            sSQL = sSQL & ", " & typCriteria.BatchHasBeenSplit & ""
            sSQL = sSQL & ", " & typCriteria.ThisLoadComplete & ""
            sSQL = sSQL & ", " & typCriteria.LoadFullyUsed & ""
            sSQL = sSQL & ", " & typCriteria.UsedForOutputQty & ""
            sSQL = sSQL & ", " & typCriteria.OutputQty & ""
            sSQL = sSQL & ", " & typCriteria.OutputUOMID & ""
            sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(typCriteria.EnteredDate)
            sSQL = sSQL & ", " & typCriteria.EnteredByID & ""

            ' LastUpdated takes the server's getdate() rather than the record's LastUpdated value,
            ' so that property is ignored on insert.
            sSQL = sSQL & ", getdate() "

            sSQL = sSQL & ", " & typCriteria.LastUserID & ""
            sSQL = sSQL & " ) "

            typCriteria = Nothing

        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError naming this method, so a
            ' caller that executes the result runs that call instead of a half-built insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every column except ID for the row whose ID matches the record. _OrigSeqUsedQty is
    ''' not written. As on insert, LastUpdated is set from the server clock, not from the record.
    ''' </summary>
    Public Shared Function GetSQL_Update_VALLATRO_BatchCardLoadSeq(ByVal typVALLATRO_BatchCardLoadSeq As cls_VALLATRO_BatchCardLoadSeq, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Dim typCriteria As LANTAVIA.Entities.cls_VALLATRO_BatchCardLoadSeq

        Try

            typCriteria = typVALLATRO_BatchCardLoadSeq

            sSQL = " UPDATE [VALLATRO_BatchCardLoadSeq] "
            sSQL = sSQL & " SET "
            sSQL = sSQL & "  [BatchCardPartsUsedID] = " & typCriteria.BatchCardPartsUsedID & ""
            sSQL = sSQL & ", [Sequence] = " & typCriteria.Sequence & ""
            sSQL = sSQL & ", [Quantity] = " & typCriteria.Quantity & ""
            sSQL = sSQL & ", [SplitOriginalID] = " & typCriteria.SplitOriginalID & ""
            sSQL = sSQL & ", [SeqPickedQty] = " & typCriteria.SeqPickedQty & ""
            sSQL = sSQL & ", [SeqUsedQty] = " & typCriteria.SeqUsedQty & ""
            sSQL = sSQL & ", [DoNotLoad] = " & typCriteria.DoNotLoad & ""
            sSQL = sSQL & ", [ReadyToLoad] = " & typCriteria.ReadyToLoad & ""
            sSQL = sSQL & ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(typCriteria.StartTime)
            sSQL = sSQL & ", [EndTime] = " & typConnection.dbcConnector.Date2SQL(typCriteria.EndTime)
            sSQL = sSQL & ", [BatchHasBeenSplit] = " & typCriteria.BatchHasBeenSplit & ""
            sSQL = sSQL & ", [ThisLoadComplete] = " & typCriteria.ThisLoadComplete & ""
            sSQL = sSQL & ", [LoadFullyUsed] = " & typCriteria.LoadFullyUsed & ""
            sSQL = sSQL & ", [UsedForOutputQty] = " & typCriteria.UsedForOutputQty & ""
            sSQL = sSQL & ", [OutputQty] = " & typCriteria.OutputQty & ""
            sSQL = sSQL & ", [OutputUOMID] = " & typCriteria.OutputUOMID & ""
            sSQL = sSQL & ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(typCriteria.EnteredDate)
            sSQL = sSQL & ", [EnteredByID] = " & typCriteria.EnteredByID & ""

            sSQL = sSQL & ", [LastUpdated] = getdate() "

            sSQL = sSQL & ", [LastUserID] = " & typCriteria.LastUserID & ""
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] "
            sSQL = sSQL & " = "
            ' ID is appended as a bare number, so a record whose ID was never loaded targets
            ' whatever row has that default ID value.
            sSQL = sSQL & typCriteria.ID
            typCriteria = Nothing

        Catch ex As Exception
            ' The same LogCriticalError fallback as the insert builder;
            ' UpdateVALLATRO_BatchCardLoadSeq will execute it.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Only builds the delete text keyed on the record's ID; no method here executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_VALLATRO_BatchCardLoadSeq(ByVal typVALLATRO_BatchCardLoadSeq As cls_VALLATRO_BatchCardLoadSeq, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [VALLATRO_BatchCardLoadSeq] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typVALLATRO_BatchCardLoadSeq.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause with no separator, so it must begin with
    ''' a space, as in " WHERE [ID] = 12 ORDER BY Sequence", and may carry both WHERE and ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_VALLATRO_BatchCardLoadSeq(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            ' These are the columns the DataView Populate overload reads unconditionally; a column
            ' added there without being added here makes every populate raise.
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [BatchCardPartsUsedID] "
            sSQL = sSQL & ", [SplitOriginalID] "
            sSQL = sSQL & ", [SeqPickedQty] "
            sSQL = sSQL & ", [SeqUsedQty] "
            sSQL = sSQL & ", [DoNotLoad] "
            sSQL = sSQL & ", [ReadyToLoad] "
            sSQL = sSQL & ", [Sequence] "
            sSQL = sSQL & ", [Quantity] "
            sSQL = sSQL & ", [StartTime] "
            sSQL = sSQL & ", [EndTime] "
            sSQL = sSQL & ", [BatchHasBeenSplit] "
            sSQL = sSQL & ", [ThisLoadComplete] "
            sSQL = sSQL & ", [LoadFullyUsed] "
            sSQL = sSQL & ", [UsedForOutputQty] "
            sSQL = sSQL & ", [OutputQty] "
            sSQL = sSQL & ", [OutputUOMID] "
            sSQL = sSQL & ", [EnteredDate] "
            sSQL = sSQL & ", [EnteredByID] "

            sSQL = sSQL & ", [LastUpdated] "

            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & " FROM [VALLATRO_BatchCardLoadSeq] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the search-clause overload.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchCardLoadSeq(lVALLATRO_BatchCardLoadSeqID As Long, typConnection As IConnectionVars) As cls_VALLATRO_BatchCardLoadSeq
        Dim typVALLATRO_BatchCardLoadSeq As New cls_VALLATRO_BatchCardLoadSeq

        Try

            typVALLATRO_BatchCardLoadSeq = GetVALLATRO_BatchCardLoadSeq(" WHERE [ID] = " & lVALLATRO_BatchCardLoadSeqID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try


        Return typVALLATRO_BatchCardLoadSeq

    End Function

    ''' <summary>
    ''' Only row 0 is populated, so a clause matching several rows returns just the first in the
    ''' query's order. No match returns a blank record.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchCardLoadSeq(sSearchClause As String, typConnection As IConnectionVars) As cls_VALLATRO_BatchCardLoadSeq
        Dim tempVALLATRO_BatchCardLoadSeq As New cls_VALLATRO_BatchCardLoadSeq
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_VALLATRO_BatchCardLoadSeq(typConnection, sSearchClause)
            tempVALLATRO_BatchCardLoadSeq = Populate_VALLATRO_BatchCardLoadSeq(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return tempVALLATRO_BatchCardLoadSeq

    End Function
    ''' <summary>
    ''' Applies the parts-used record's UsedQty, treated as a change amount, across its sequence
    ''' rows. A positive amount fills rows in ascending SplitOriginalID, Sequence order. A negative
    ''' amount hands used quantity back starting from the highest SplitOriginalID and Sequence.
    ''' bSaved is overwritten with True after the Select, so the result is True unless the dataset
    ''' check errors or an exception is raised; per-row update results do not reach the caller.
    ''' </summary>
    Public Shared Function SavePartsUsedIntoSequence(ByVal typBatchCardPartsUsed As cls_VALLATRO_BatchCardPartsUsed, typConnection As IConnectionVars) As Boolean
        Dim bSaved As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dtsSeqence As DataSet
            Dim typLoadSeq As LANTAVIA.Entities.cls_VALLATRO_BatchCardLoadSeq
            Dim dUsedQty As Decimal

            'get load sequence for the current batch
            'reverse sequence if negative to get larger load sequence
            Dim sCondition As String = ""
            sCondition = " WHERE BatchCardPartsUsedID = " & typBatchCardPartsUsed.ID
            ' A UsedQty of zero takes the descending branch, but the loop then exits on its first
            ' pass, so no row is written.
            If typBatchCardPartsUsed.UsedQty > 0 Then
                sCondition = sCondition & " ORDER BY SplitOriginalID, Sequence"
            Else
                sCondition = sCondition & " ORDER BY SplitOriginalID DESC, Sequence DESC"
            End If

            sSQL = clsBatchCardLoadSeq.GetSQL_VALLATRO_BatchCardLoadSeq(typConnection, sCondition)
            dtsSeqence = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSeqence)
                Case LANTAVIA.Enums.TrueFalseErrorType.ERROR
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ' Jumps past the line that sets True, so a dataset error returns False.
                    GoTo Leave
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'if qty is +ve use first load record which will be earliest load
                    'if qty is -ve use last load record which will be latest load
                    dUsedQty = typBatchCardPartsUsed.UsedQty
                    For lRow As Integer = 0 To dtsSeqence.Tables(0).DefaultView.Count - 1
                        ' Stops once the whole change has been distributed. Any remainder left
                        ' when the rows run out is not applied anywhere.
                        If dUsedQty = 0 Then Exit For

                        typLoadSeq = New LANTAVIA.Entities.cls_VALLATRO_BatchCardLoadSeq
                        typLoadSeq = clsBatchCardLoadSeq.Populate_VALLATRO_BatchCardLoadSeq(dtsSeqence, typConnection, lRow)

                        ' Negative change, worked example with dUsedQty -5. A row with SeqUsedQty
                        ' 3 is emptied (3 is less than 5) and dUsedQty becomes -2. The next row
                        ' with SeqUsedQty 4 becomes 2, and dUsedQty becomes 0. Every row touched
                        ' here is marked not fully used.
                        If typBatchCardPartsUsed.UsedQty < 0 Then
                            If typLoadSeq.SeqUsedQty < Math.Abs(dUsedQty) Then
                                dUsedQty += typLoadSeq.SeqUsedQty
                                typLoadSeq.SeqUsedQty = 0
                            Else
                                typLoadSeq.SeqUsedQty += dUsedQty
                                dUsedQty = 0
                            End If
                            typLoadSeq.LoadFullyUsed = LANTAVIA.Enums.YesNoType.No
                        Else
                            ' A DoNotLoad row ends the positive allocation outright. Later rows
                            ' are left untouched and the rest of the amount is not applied.
                            If typLoadSeq.DoNotLoad = YesNoType.Yes Or dUsedQty <= 0 Then
                                Exit For
                            End If

                            ' With a single sequence row, the whole amount goes onto it even when
                            ' it exceeds that row's Quantity, so the recomputed Quantity can end
                            ' up negative.
                            If dtsSeqence.Tables(0).DefaultView.Count = 1 Then
                                'only one sequence, allow it even if -ve balance
                                typLoadSeq.SeqUsedQty += dUsedQty
                                dUsedQty = 0
                            ElseIf dUsedQty > typLoadSeq.Quantity Then
                                If typLoadSeq.Quantity > 0 Then
                                    typLoadSeq.SeqUsedQty += typLoadSeq.Quantity
                                    dUsedQty = dUsedQty - typLoadSeq.Quantity
                                End If
                            Else
                                typLoadSeq.SeqUsedQty += dUsedQty
                                dUsedQty = 0
                            End If
                            ' Only a debug message; processing carries on.
                            If dUsedQty < 0 Then
                                clsCommonFunctions.DebugWriteline("Splits gone -ve")
                            End If
                        End If

                        'always write sequence record
                        typLoadSeq.Quantity = typLoadSeq.SeqPickedQty - typLoadSeq.SeqUsedQty
                        ' Quantity is recomputed from picked minus used, not from the amounts
                        ' subtracted above, so it always agrees with those two fields. For
                        ' example, picked 10 and used 10 gives 0, which marks the load complete.
                        If typLoadSeq.Quantity <= 0 Then
                            typLoadSeq.ThisLoadComplete = YesNoType.Yes
                        Else
                            typLoadSeq.ThisLoadComplete = YesNoType.No
                        End If
                        ' Each row is written with its own statement. A failed write is logged
                        ' inside the update method, and the loop still continues to the next row.
                        bSaved = clsBatchCardLoadSeq.UpdateVALLATRO_BatchCardLoadSeq(typLoadSeq, typConnection)
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    ' An empty sequence set is only reported to the debug output, and the method
                    ' still returns True.
                    clsCommonFunctions.DebugWriteline("Should not be empty!")
            End Select

            bSaved = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
Leave:
        Return bSaved

    End Function
    ''' <summary>
    ''' Applies the change in PickedQty to the sequence rows, always visiting them from the highest
    ''' SplitOriginalID and Sequence downward. Returns True with no work when there are no rows, and
    ''' False on a dataset error or exception. Otherwise it returns the result of the last row
    ''' update it made.
    ''' </summary>
    Public Shared Function SavePickedQtyAlterIntoSequence(ByVal typBatchPartsUsed As cls_VALLATRO_BatchCardPartsUsed, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsSeqence As DataSet
            Dim typLoadSeq As LANTAVIA.Entities.cls_VALLATRO_BatchCardLoadSeq
            Dim dPickedQty As Decimal
            Dim bReturn As Boolean

            'get load sequence for the current batch
            'reverse sequence to get largest splitoriginal
            dPickedQty = typBatchPartsUsed.PickedQty

            sSQL = clsBatchCardLoadSeq.GetSQL_VALLATRO_BatchCardLoadSeq(typConnection, " WHERE BatchCardPartsUsedID = " & typBatchPartsUsed.ID & " ORDER BY SplitOriginalID DESC, Sequence DESC")
            dtsSeqence = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSeqence)
                Case LANTAVIA.Enums.TrueFalseErrorType.ERROR
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'only look for highest split original there may be several sequences

                    For lSeq As Integer = 0 To dtsSeqence.Tables(0).Rows.Count - 1
                        typLoadSeq = New LANTAVIA.Entities.cls_VALLATRO_BatchCardLoadSeq
                        typLoadSeq = clsBatchCardLoadSeq.Populate_VALLATRO_BatchCardLoadSeq(dtsSeqence, typConnection, lSeq)

                        ' A positive change, or any change when there is only one row, goes
                        ' entirely onto the first row visited. For example, +5 raises that row's
                        ' SeqPickedQty by 5 and ends the loop.
                        If dtsSeqence.Tables(0).Rows.Count = 1 Or dPickedQty > 0 Then
                            typLoadSeq.SeqPickedQty += dPickedQty
                            dPickedQty = 0
                        Else
                            ' Negative change across several rows, worked example with dPickedQty
                            ' -8. A row with picked 6, used 2 and Quantity 4 has 8 greater than 6,
                            ' so it is cut back to picked 2, and dPickedQty rises by its Quantity
                            ' to -4. The next row with picked 10 and used 3 takes the rest and
                            ' drops to picked 6.
                            If Math.Abs(dPickedQty) > typLoadSeq.SeqPickedQty Then
                                dPickedQty += typLoadSeq.Quantity
                                typLoadSeq.SeqPickedQty = typLoadSeq.SeqUsedQty
                            Else
                                ' When the cut fits within SeqPickedQty but exceeds the remaining
                                ' Quantity, picked falls below used. For example, -5 on picked 6
                                ' and used 2 gives picked 1, so Quantity becomes -1 and the load
                                ' is marked complete.
                                typLoadSeq.SeqPickedQty = typLoadSeq.SeqPickedQty + dPickedQty
                                dPickedQty = 0
                            End If
                        End If
                        typLoadSeq.Quantity = typLoadSeq.SeqPickedQty - typLoadSeq.SeqUsedQty
                        If typLoadSeq.Quantity <= 0 Then
                            typLoadSeq.ThisLoadComplete = YesNoType.Yes
                        Else
                            typLoadSeq.ThisLoadComplete = YesNoType.No
                        End If
                        bReturn = UpdateVALLATRO_BatchCardLoadSeq(typLoadSeq, typConnection)
                        ' Stops once the change is fully applied or on the first failed write. If
                        ' the rows run out with some change left over, that remainder is dropped
                        ' and the last update's result is returned.
                        If dPickedQty = 0 Or bReturn = False Then
                            Exit For
                        End If
                    Next
                    Return bReturn
            End Select
        Catch ex As Exception
            ' Rows already rewritten before the exception keep their new values; only the return
            ' value reports the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function


End Class
