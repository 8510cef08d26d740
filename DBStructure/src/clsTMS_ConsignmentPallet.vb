' Moves pallet rows for a consignment between the TMS_ConsignmentPallet table and
' cls_TMS_ConsignmentPallet objects by building SQL text and running it through
' typConnection.dbcConnector, reporting every failure through
' typConnection.chlHandler.Err_Handler. Reads go from GetTMS_ConsignmentPallet to
' GetSQL_TMS_ConsignmentPallet, then GetDataSet, then Populate_TMS_ConsignmentPallet. Writes go
' from Insert/Update to the matching GetSQL_* builder and then ExecSQL, while
' SaveConsignmentPallet replaces a consignment's whole pallet set in one transactional batch.
' ProcessPDAConsignmentPalletQueue, the one instance member, copies queued PDA pallet rows into
' the table one transaction per row, switches the handler's UserID while it works and restores it
' at the end. Every method catches exceptions in its body and returns a fallback value (an empty
' object, False, an empty DataSet or a LogCriticalError statement) instead of throwing.
Imports System.Threading
Imports LANTAVIA.Interfaces
Imports CommonLibrary.clsDBFunctions
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports System.Reflection
Imports LANTAVIA.Entities
Imports System.Net.Mail
Imports System.Web.HttpUtility

Public Class clsTMS_ConsignmentPallet

    ''' <summary>
    ''' Raised only from the Finally block of ProcessPDAConsignmentPalletQueue, so listeners are
    ''' told the run ended whether it finished, returned early after a failed step or threw.
    ''' </summary>
    Public Event ProcessingComplete As EventHandler

#Region "Populate"
    ''' <summary>
    ''' Fills a new object from row lRow (default 0) of the dataset's first table, reading the
    ''' column names that GetSQL_TMS_ConsignmentPallet selects. An empty dataset, an error result or
    ''' an exception all return the new object with its default field values. An lRow past the last
    ''' row throws inside the Try and is reported.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentPallet(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ConsignmentPallet
        Dim typTMS_ConsignmentPallet As New cls_TMS_ConsignmentPallet
        Try

            Dim dtbDataBuilder As DataTable
            Dim rowData As DataRow
            ' DatasetIsEmpty gives three outcomes, so an error from the connector is kept apart
            ' from a plain empty result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorInProcedure
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    ' All fields set to nothing, should be already but just be sure

                Case TrueFalseErrorType.False
                    dtbDataBuilder = dtsDataset.Tables(0)
                    rowData = dtbDataBuilder.Rows(lRow)
                    ' Fields are set in order, so a DBNull in a numeric column makes CLng or CDbl
                    ' throw there and leaves the fields already assigned set and the later ones at
                    ' their defaults.
                    typTMS_ConsignmentPallet.ID = CLng(rowData("ID"))
                    typTMS_ConsignmentPallet.ConsignmentID = CLng(rowData("ConsignmentID"))
                    typTMS_ConsignmentPallet.PalletCompanyID = CLng(rowData("PalletCompanyID"))
                    typTMS_ConsignmentPallet.QtyIn = CDbl(rowData("QtyIn"))
                    typTMS_ConsignmentPallet.QtyOut = CDbl(rowData("QtyOut"))
                    ' ToString rather than CStr turns a DBNull transfer number into an empty
                    ' string instead of throwing.
                    typTMS_ConsignmentPallet.PalletTransferNo = rowData("PalletTransferNo").ToString
                    typTMS_ConsignmentPallet.QtyExchange = CDbl(rowData("QtyExchange"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_ConsignmentPallet
    End Function

#End Region

#Region "Update"
    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_TMS_ConsignmentPallet against the row whose ID
    ''' matches the object's ID. Returns False if ExecSQL fails, after reporting the connector's
    ''' stored exception, or if an exception is thrown.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_ConsignmentPallet(typTMS_ConsignmentPallet, typConnection)

            bOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bOK Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

#End Region

#Region "Insert"
    ''' <summary>
    ''' Runs the INSERT built by GetSQL_Insert_TMS_ConsignmentPallet. The column list leaves out ID,
    ''' so the new row's ID is set by the database and the object's ID is not updated.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_ConsignmentPallet(typTMS_ConsignmentPallet, typConnection)

            bOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bOK Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

#End Region

#Region "SQL"

    ''' <summary>
    ''' Quantities are written with the invariant culture so the decimal separator is always a dot.
    ''' For example, QtyIn 2.5 becomes "2.5" rather than "2,5", which under a comma locale would be
    ''' read as two values and break the column count. Long IDs are concatenated directly and the
    ''' transfer number is passed through Str2SQL. On an exception the text becomes an EXEC
    ''' LogCriticalError call naming this method, so a caller that runs the result logs the error
    ''' instead of running a partial statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typTMS_ConsignmentPallet


                sSQL = " INSERT INTO [TMS_ConsignmentPallet] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ConsignmentID] "
                sSQL = sSQL & ", [PalletCompanyID] "
                sSQL = sSQL & ", [QtyIn] "
                sSQL = sSQL & ", [QtyOut] "
                sSQL = sSQL & ", [PalletTransferNo] "
                sSQL = sSQL & ", [QtyExchange] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .ConsignmentID
                sSQL = sSQL & ", " & .PalletCompanyID
                sSQL = sSQL & ", " & .QtyIn.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .QtyOut.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PalletTransferNo)
                sSQL = sSQL & ", " & .QtyExchange.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on ID; for ID 42 the statement ends " WHERE [ID] = 42". Every column
    ''' except ID is overwritten with the object's values.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typTMS_ConsignmentPallet

                ' An empty PalletTransferNo is rejected: the error is reported and an empty string
                ' is returned in place of a statement.
                If .PalletTransferNo = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[PalletTransferNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [TMS_ConsignmentPallet] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ConsignmentID] = " & .ConsignmentID
                sSQL = sSQL & ", [PalletCompanyID] = " & .PalletCompanyID
                sSQL = sSQL & ", [QtyIn] = " & .QtyIn.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [QtyOut] = " & .QtyOut.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [PalletTransferNo] = " & typConnection.dbcConnector.Str2SQL(.PalletTransferNo)
                sSQL = sSQL & ", [QtyExchange] = " & .QtyExchange.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & CStr(.ID)
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: the returned text logs the failure instead of
            ' updating anything.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the one row whose ID matches the object's ID; no other fields of the
    ''' object are read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentPallet(ByVal typTMS_ConsignmentPallet As cls_TMS_ConsignmentPallet, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [TMS_ConsignmentPallet] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTMS_ConsignmentPallet.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes every pallet row of one consignment. SaveConsignmentPallet uses it to clear the old
    ''' set before inserting the new one.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [TMS_ConsignmentPallet] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ConsignmentID] = " & lConsignmentID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended straight after the FROM clause, so it must begin with a space and its
    ''' own keyword, such as " WHERE [ID] = 5". An empty condition selects every row. The column
    ''' list matches the names Populate_TMS_ConsignmentPallet and InitialiseConsignmentPalletDataset
    ''' use.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentPallet(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ConsignmentID] "
            sSQL = sSQL & ", [PalletCompanyID] "
            sSQL = sSQL & ", [QtyIn] "
            sSQL = sSQL & ", [QtyOut] "
            sSQL = sSQL & ", [PalletTransferNo] "
            sSQL = sSQL & ", [QtyExchange] "
            sSQL = sSQL & " FROM [TMS_ConsignmentPallet] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Replaces a consignment's pallets rather than merging them: one newline-joined batch deletes
    ''' all existing rows for the consignment and then inserts each item in PalletDetail, and
    ''' ExecTransaction runs the batch. An empty PalletDetail leaves only the delete, which removes
    ''' every pallet of the consignment. A False from ExecTransaction is returned without a report
    ''' here.
    ''' </summary>
    Public Shared Function SaveConsignmentPallet(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            Dim sSQL As String = ""

            ' The delete must come first in the batch, or it would also remove the rows being
            ' inserted for the same ConsignmentID.
            sSQL = GetSQL_Delete_TMS_ConsignmentPalletByConsignmentID(typConsignment.ID, typConnection) & vbNewLine
            For Each ITEM As cls_TMS_ConsignmentPallet In typConsignment.PalletDetail
                ' Each item's ConsignmentID is overwritten on the caller's object, so items added
                ' before the consignment had its final ID are linked correctly. The items' own IDs
                ' are ignored, and the inserted rows get new ones.
                ITEM.ConsignmentID = typConsignment.ID
                sSQL = sSQL & GetSQL_Insert_TMS_ConsignmentPallet(ITEM, typConnection) & vbNewLine
            Next

            ' Transactional execute
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause; because that clause is a String, the call resolves to the
    ''' String overload below. Returns an object with default fields when no row matches.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentPallet(ByVal lTMS_ConsignmentPalletID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentPallet
        Dim typTMS_ConsignmentPallet As New cls_TMS_ConsignmentPallet
        Try

            typTMS_ConsignmentPallet = GetTMS_ConsignmentPallet(" WHERE [ID] = " & lTMS_ConsignmentPalletID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_ConsignmentPallet
    End Function

    ''' <summary>
    ''' Only row 0 is read, so if sSearchClause matches several rows the first one returned by the
    ''' database is used and the rest are ignored.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentPallet(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentPallet
        Dim typTMS_ConsignmentPallet As New cls_TMS_ConsignmentPallet
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentPallet(sSearchClause, typConnection)
            typTMS_ConsignmentPallet = Populate_TMS_ConsignmentPallet(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_ConsignmentPallet
    End Function

    ''' <summary>
    ''' Returns all pallet rows of the consignment as a DataSet rather than objects.
    ''' </summary>
    Public Shared Function GetConsignmentPallets(ByVal typTMS_Consignment As cls_TMS_Consignment,
                                   ByVal typConnection As IConnectionVars) As DataSet
        Dim dtsTMS_Consignment As DataSet

        Dim sSQL As String = ""
        Try
            sSQL = GetSQL_TMS_ConsignmentPallet(" WHERE ConsignmentID = " & typTMS_Consignment.ID, typConnection)
            dtsTMS_Consignment = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only an error result swaps in the empty schema from
            ' InitialiseConsignmentPalletDataset. A valid but empty result keeps the dataset from
            ' the query and still goes through SetDefault.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTMS_Consignment) = TrueFalseErrorType.ErrorInProcedure Then
                dtsTMS_Consignment = InitialiseConsignmentPalletDataset(typConnection)
            Else
                gcmlFunction.SetDefault(dtsTMS_Consignment, "")
            End If

            Return dtsTMS_Consignment
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' On an exception the caller gets a DataSet with no tables at all, unlike the error
            ' branch above, which returns a table with no rows.
            Return New DataSet
        End Try
    End Function

    ''' <summary>
    ''' Builds a zero-row table with the same seven columns and types (Long IDs, Double quantities,
    ''' String transfer number) that GetSQL_TMS_ConsignmentPallet returns, so callers can bind to it
    ''' like a real query result.
    ''' </summary>
    Friend Shared Function InitialiseConsignmentPalletDataset(ByVal typConnection As IConnectionVars) As DataSet
        Try
            Dim dtsMyDataset As New DataSet
            ' Must be a "Table" otherwise it breaks
            dtsMyDataset.Tables.Add(New DataTable("Table"))

            dtsMyDataset.Tables(0).Columns.Add(New DataColumn("ID", GetType(Long)))
            dtsMyDataset.Tables(0).Columns.Add(New DataColumn("ConsignmentID", GetType(Long)))
            dtsMyDataset.Tables(0).Columns.Add(New DataColumn("PalletCompanyID", GetType(Long)))
            dtsMyDataset.Tables(0).Columns.Add(New DataColumn("QtyIn", GetType(Double)))
            dtsMyDataset.Tables(0).Columns.Add(New DataColumn("QtyOut", GetType(Double)))
            dtsMyDataset.Tables(0).Columns.Add(New DataColumn("PalletTransferNo", GetType(String)))
            dtsMyDataset.Tables(0).Columns.Add(New DataColumn("QtyExchange", GetType(Double)))
            Return dtsMyDataset
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return New DataSet
        End Try

    End Function
#End Region
#Region "Process"

    ''' <summary>
    ''' Loads the whole PDA_ConsignmentPalletQueue once and handles each row in its own transaction:
    ''' lock the queue row, insert or update the matching TMS_ConsignmentPallet row, delete the
    ''' queue rows with that PDAUID, then commit. If beginning the transaction or any SQL step
    ''' fails, the whole run stops and the remaining queue rows stay for a later call. A failed
    ''' commit is rolled back and reported, and the loop moves on to the next row.
    ''' </summary>
    Public Sub ProcessPDAConsignmentPalletQueue(ByVal typConnection As IConnectionVars)
        Dim bOK As Boolean = False
        Dim lCurrentUserID As Long = 0
        Dim bUserStored As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dtsQ As DataSet
            ' The user is saved before any row can change it. bUserStored makes the Finally block
            ' restore it only if this line was reached, for example not when typConnection is
            ' Nothing.
            lCurrentUserID = typConnection.chlHandler.UserID  ' store current user
            bUserStored = True
            Dim sLastUserID As String = 0
            Dim lConsignmentID As Long = 0
            Dim lPalletCompanyID As Long = 0
            Dim sPalletTransferNo As String = ""
            ' Clears any earlier connector error so the check after a failed commit only reports
            ' errors from this run.
            typConnection.dbcConnector.ClearErrorException()

            sSQL = "SELECT * FROM PDA_ConsignmentPalletQueue" & vbNewLine
            dtsQ = typConnection.dbcConnector.GetDataSet(sSQL)


            ' An ErrorInProcedure result matches no case, so the loop is skipped, nothing is
            ' reported here and only the Finally block runs.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsQ)
                Case TrueFalseErrorType.True
                    bOK = True
                Case TrueFalseErrorType.False
                    Dim sPDAUID As String = ""

                    For Each rowData As DataRow In dtsQ.Tables(0).Rows
                        sPDAUID = rowData("PDAUID")
                        sPalletTransferNo = rowData("PalletTransferNo")
                        sLastUserID = rowData("LastUserID")
                        lConsignmentID = rowData("ConsignmentID")
                        lPalletCompanyID = rowData("PalletCompanyID")
                        ' sLastUserID is a String compared with a number, so it is converted
                        ' before the test. "17" sets UserID to 17, while "0" leaves in place
                        ' whatever user the previous row set, or the saved user for the first row.
                        If sLastUserID > 0 Then typConnection.chlHandler.UserID = CInt(sLastUserID)

                        ' get lock

                        bOK = typConnection.dbcConnector.BeginTransaction()
                        ' Returning here skips any rollback, since no transaction was opened; the
                        ' Finally block still restores the user and raises the event.
                        If Not bOK Then Return

                        ' The no-op update makes this transaction hold a write lock on the queue
                        ' row before its data is copied and deleted.
                        sSQL = "UPDATE PDA_ConsignmentPalletQueue SET PDAUID = PDAUID where id = " & rowData("ID")
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bOK Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Return
                        End If

                        ' Upserts on the key ConsignmentID + PalletCompanyID + PalletTransferNo.
                        ' For example, a queue row for consignment 10, company 3 and transfer "T1"
                        ' overwrites only QtyIn, QtyOut and QtyExchange if a 10/3/"T1" row already
                        ' exists; otherwise the insert copies every queue row with that PDAUID.
                        ' The insert has no column list, so the nine selected columns must line up
                        ' with the table's insertable columns in order.
                        sSQL = "IF NOT EXISTS (SELECT ID FROM TMS_ConsignmentPallet WHERE ConsignmentID = " & lConsignmentID.ToString & vbNewLine & " AND PalletCompanyID = " & lPalletCompanyID.ToString & vbNewLine &
                            " AND PalletTransferNo =" & typConnection.dbcConnector.Str2SQL(sPalletTransferNo) & ") " & vbNewLine &
                            "BEGIN " & vbNewLine &
                            " INSERT INTO TMS_ConsignmentPallet " & vbNewLine &
                            " SELECT ConsignmentID, PalletCompanyID, QtyIn, QtyOut, PalletTransferNo, QtyExchange, IsManuallyCompleted, PODID, IsOnPOD " & vbNewLine &
                            " FROM PDA_ConsignmentPalletQueue WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID) & vbNewLine &
                            "END " & vbNewLine &
                            " ELSE " & vbNewLine &
                            " BEGIN " & vbNewLine &
                            " UPDATE TMS_ConsignmentPallet SET " & vbNewLine &
                            " QtyIn = PDA_ConsignmentPalletQueue.QtyIn " & vbNewLine &
                            " ,QtyOut = PDA_ConsignmentPalletQueue.QtyOut " & vbNewLine &
                            " ,QtyExchange = PDA_ConsignmentPalletQueue.QtyExchange " & vbNewLine &
                            " FROM PDA_ConsignmentPalletQueue " & vbNewLine &
                            " WHERE PDA_ConsignmentPalletQueue.PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID) & vbNewLine &
                            " AND TMS_ConsignmentPallet.ConsignmentID = PDA_ConsignmentPalletQueue.ConsignmentID " & vbNewLine &
                            " AND TMS_ConsignmentPallet.PalletCompanyID = PDA_ConsignmentPalletQueue.PalletCompanyID " & vbNewLine &
                            " AND TMS_ConsignmentPallet.PalletTransferNo = PDA_ConsignmentPalletQueue.PalletTransferNo " & vbNewLine &
                            " END " & vbNewLine

                        ' Each step runs inside the transaction opened above, so a failure rolls
                        ' back the lock, the upsert and the delete together.
                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bOK Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Return
                        End If

                        ' Deletes by PDAUID, so every queue row sharing that PDAUID is removed,
                        ' not only the row the loop is on.
                        sSQL = "DELETE FROM PDA_ConsignmentPalletQueue WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID)

                        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bOK Then
                            typConnection.dbcConnector.RollbackTransaction()
                            Return
                        End If

                        ' bOK is always True here, because each failed step above has already
                        ' returned.
                        If bOK Then

                            bOK = typConnection.dbcConnector.CommitTransaction()

                        End If
                        ' A failed commit is rolled back and reported only if the connector stored
                        ' an exception. The loop then goes on to the next queue row instead of
                        ' returning.
                        If Not bOK Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                            End If

                        End If

                    Next
            End Select

        Catch ex As Exception

            ' When the normal handler cannot be reached, the error is written to the Windows
            ' Application event log instead. The message records the method name, the application
            ' folder and whether typConnection itself was Nothing.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then ' In case the handler and/or the connection is nothing
                Dim sLog As String = ""
                sLog = MethodBase.GetCurrentMethod().Name & vbNewLine &
                    My.Application.Info.DirectoryPath & vbNewLine &
                    " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    sLog = sLog & " is not nothing "
                Else
                    sLog = sLog & " is nothing "
                End If
                sLog = sLog & String.Format(", error received is: {0}{1}", Environment.NewLine, ex.ToString())

                ' "." is the local machine; the "LANTAVIA" source is registered under the
                ' Application log the first time it is needed.
                If Not EventLog.SourceExists("LANTAVIA", ".") Then EventLog.CreateEventSource(New EventSourceCreationData("LANTAVIA", "Application"))

                Dim mMyLog As EventLog = New EventLog("Application", ".", "LANTAVIA")
                mMyLog.WriteEntry(sLog, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End If

        Finally
            ' Restores the user saved before the loop, undoing any per-row switch to a queue row's
            ' LastUserID.
            If bUserStored Then typConnection.chlHandler.UserID = CInt(lCurrentUserID)
            RaiseEvent ProcessingComplete(Me, New System.EventArgs)
        End Try

    End Sub

#End Region

End Class
