' Reads, writes and builds the SQL for pre-delivery header rows in TMS_CNPreDelivery, and starts
' confirmation requests to a sender/receiver by e-mail or SMS. The GetSQL_ functions only build
' statement text by joining strings. The Get, Insert and Update functions run that text through
' typConnection.dbcConnector and turn result sets into cls_TMS_CNPreDelivery objects through
' Populate_TMS_CNPreDelivery. EmailConfirmationRequest for a consignment list builds a header with
' one line per consignment, inserts it and sends the e-mail inside one transaction.
' UpdateInstructions prepends pre-delivery text to order and consignment instructions, based on
' two client preferences cached in shared fields. Errors go to chlHandler.Err_Handler rather than
' being thrown, so callers learn of failure from a False, empty or default return.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Windows.Forms

''' <summary>
''' Has only shared members; it keeps no per-instance state, and its only state is the two
''' preference caches below.
''' </summary>
Public Class clsCNPreDelivery

    ''' <summary>
    ''' Cached COPY_PREDEL_INSTRUCTIONS preference: -1 means not yet read, 1 means yes and 0 means
    ''' no. Being shared, it is read once and then kept for the life of the process.
    ''' </summary>
    Private Shared _ynCopyInstructions As YesNoType = -1
    ''' <summary>
    ''' Cached COPY_PRE_DELIVERY_LINES preference, using the same -1/1/0 states as
    ''' _ynCopyInstructions.
    ''' </summary>
    Private Shared _ynCopyPreDelLines As YesNoType = -1

    ''' <summary>
    ''' Populate the contents of the dataset into a strongly typed class of type "cls_TMS_CNPreDelivery"
    ''' </summary>
    ''' <param name="dtsDataset">
    ''' Dataset containing information from want you want to populate the class with
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : Dataset</para>
    ''' <para>Variable name  : dtsDataset</para>
    ''' </value>
    ''' <param name="iRow">
    ''' Row in which you want to populate the strongly typed class with
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : Integer</para>
    ''' <para>Variable name  : iRow</para>
    ''' </value>
    ''' <param name="typConnection">
    ''' connection object containing connection variables and objects
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : IConnectionVars</para>
    ''' <para>Variable name  : typConnection</para>
    ''' </value>
    ''' <returns>Strongly typed class with contents of dataset</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function Populate_TMS_CNPreDelivery(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_CNPreDelivery

        ' Returned as is, with default fields, when the dataset is empty or an error occurs, so
        ' callers can test ID = 0 to spot "not found".
        Dim typTMS_CNPreDelivery As New cls_TMS_CNPreDelivery
        Dim dtrRow As DataRow
        Try

            ' DatasetIsEmpty gives three results: empty exits quietly, not empty goes on to read
            ' the row, and anything else is reported as an error from the connector.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.TrueType
                    Exit Try
                Case TrueFalseErrorType.FalseType
                    'NOTHING
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Try
            End Select
            ' An iRow beyond the row count throws here; the Catch reports it and returns the
            ' still-empty object.
            dtrRow = dtsDataset.Tables(0).Rows(iRow)
            'Only set the value if value is not null

            typTMS_CNPreDelivery.ID = dtrRow.Item("ID")
            If Not (IsDBNull(dtrRow.Item("DateCreated"))) Then
                typTMS_CNPreDelivery.DateCreated = dtrRow.Item("DateCreated")
            End If
            typTMS_CNPreDelivery.CreatedByID = dtrRow.Item("CreatedByID")

            If Not (IsDBNull(dtrRow.Item("LastUpdated"))) Then
                typTMS_CNPreDelivery.LastUpdated = dtrRow.Item("LastUpdated")
            End If
            typTMS_CNPreDelivery.UpdatedByID = dtrRow.Item("UpdatedByID")

            ' ToString turns a DBNull BookedWith into an empty string, so this column needs no
            ' null check.
            typTMS_CNPreDelivery.BookedWith = dtrRow.Item("BookedWith").ToString
            typTMS_CNPreDelivery.ConfirmationResultID = dtrRow.Item("ConfirmationResultID")

            If Not (IsDBNull(dtrRow.Item("BookinDate"))) Then
                typTMS_CNPreDelivery.BookinDate = dtrRow.Item("BookinDate")
            End If
            typTMS_CNPreDelivery.SenderReceiverID = dtrRow.Item("SenderReceiverID")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_CNPreDelivery

    End Function

    ''' <summary>
    ''' This will update one record in the database based on the values in the passed populated
    ''' strongly typed class determined by the primary key.
    ''' </summary>
    ''' <param name="typTMS_CNPreDelivery">
    ''' populated strongly typed class containing the data (need primary key)
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : cls_TMS_CNPreDelivery</para>
    ''' <para>Variable name  : typTMS_CNPreDelivery</para>
    ''' </value>
    ''' <param name="typConnection">
    ''' connection object containing connection variables and objects
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : IConnectionVars</para>
    ''' <para>Variable name  : typConnection</para>
    ''' </value>
    ''' <returns>True/False</returns>
    ''' <remarks>
    ''' The update automatically updates the LastUpdated and UpdatedByID fields accordingly
    ''' </remarks>
    Public Shared Function UpdateTMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As IConnectionVars) As Boolean

        ' The function name works as the result variable. It stays False unless the execute and
        ' the commit both succeed.
        UpdateTMS_CNPreDelivery = False
        Try
            Dim strSQL As String = ""
            ' This method always opens its own transaction, unlike InsertTMS_CNPreDelivery, which
            ' can join one the caller opened.
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_TMS_CNPreDelivery(typTMS_CNPreDelivery, typConnection)
            UpdateTMS_CNPreDelivery = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' Commit runs only after a successful execute. A failed commit also falls into the
            ' rollback branch below.
            If UpdateTMS_CNPreDelivery Then UpdateTMS_CNPreDelivery = typConnection.dbcConnector.CommitTransaction
            If Not UpdateTMS_CNPreDelivery Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Insert a tms_cnpredelivery in the database.
    ''' </summary>
    ''' <param name="typTMS_CNPreDelivery">
    ''' Populated strongly typed class containing the data (does not need primary key)
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : cls_TMS_CNPreDelivery</para>
    ''' <para>Variable name  : typTMS_CNPreDelivery</para>
    ''' </value>
    ''' <param name="typConnection">
    ''' connection object containing connection variables and objects
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : IConnectionVars</para>
    ''' <para>Variable name  : typConnection</para>
    ''' </value>
    ''' <param name="bWithinTxn">
    ''' Determines if the save is a single Txn or as part of a bigger transaction
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : boolean</para>
    ''' <para>Variable name  : bWithinTxn</para>
    ''' </value>
    ''' <returns>True/False</returns>
    ''' <remarks>
    ''' The insert automatically updates the DateCreated, CreatedByID,
    ''' LastUpdated and UpdatedByID fields accordingly
    ''' </remarks>
    Public Shared Function InsertTMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            Dim lstConsAffected As List(Of String) = New List(Of String)
            ' Runs before any transaction is opened. If the user answers No, the method returns
            ' False with nothing written. The list holds at most ten consignment numbers plus
            ' "...", one per line in the prompt.
            If AreConsignmentsAlreadyConfirmed(typConnection, typTMS_CNPreDelivery, lstConsAffected) Then
                If typConnection.chlHandler.MLMsg_Handler("clsCNPreDelivery_1", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, {String.Join(vbCrLf, lstConsAffected)}) = MsgBoxResult.No Then Return False
            End If

            ' With bWithinTxn True, the caller owns begin, commit and rollback. This method then
            ' only executes and returns its result.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_TMS_CNPreDelivery(typTMS_CNPreDelivery, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bResult Then
                ' Identity is read right after the insert, so the header's new ID is set on the
                ' object before its lines are inserted.
                typTMS_CNPreDelivery.ID = typConnection.dbcConnector.Identity
                ' The lines are written in the same transaction as the header, so a line failure
                ' rolls back the header too when this method owns the transaction.
                bResult = clsCNPreDeliveryLine.InsertPreDeliveryLines(typTMS_CNPreDelivery, typConnection)
            End If
            ' Commit, rollback and the error report happen only when the transaction was opened
            ' here. Inside a caller's transaction, a False result is simply passed back.
            If Not bWithinTxn Then
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' Clears the connector's stored error after reporting it, so a later failure
                    ' does not show this same error again.
                    typConnection.dbcConnector.ClearErrorException
                End If
            End If
        Catch ex As Exception
            ' Rolls back only a transaction this method opened. Inside a caller's transaction, the
            ' exception is reported and the caller decides what to roll back.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Retrieve the SQL string which will insert one record in the database, based on the values
    ''' in the passed populated strongly typed class.
    ''' </summary>
    ''' <param name="typTMS_CNPreDelivery">
    ''' Populated strongly typed class containing the data (does not need primary key)
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : cls_TMS_CNPreDelivery</para>
    ''' <para>Variable name  : typTMS_CNPreDelivery</para>
    ''' </value>
    ''' <param name="typConnection">
    ''' connection object containing connection variables and objects
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : IConnectionVars</para>
    ''' <para>Variable name  : typConnection</para>
    ''' </value>
    ''' <returns>SQL string</returns>
    ''' <remarks>
    ''' The insert automatically uses the connection's user for the DateCreated, CreatedByID,
    ''' LastUpdated and UpdatedByID fields accordingly
    ''' </remarks>
    Public Shared Function GetSQL_Insert_TMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As IConnectionVars) As String

        ' Starts empty, so a failure before the string is built returns "" as well as the Catch
        ' does.
        GetSQL_Insert_TMS_CNPreDelivery = ""
        Try
            With typTMS_CNPreDelivery
                ' ID is not in the column list. InsertTMS_CNPreDelivery reads the new value back
                ' from the connector's Identity after running this statement.
                GetSQL_Insert_TMS_CNPreDelivery = " INSERT INTO [TMS_CNPreDelivery] "
                GetSQL_Insert_TMS_CNPreDelivery &= " ( "
                GetSQL_Insert_TMS_CNPreDelivery &= "  [DateCreated] "
                GetSQL_Insert_TMS_CNPreDelivery &= ", [CreatedByID] "
                GetSQL_Insert_TMS_CNPreDelivery &= ", [LastUpdated] "
                GetSQL_Insert_TMS_CNPreDelivery &= ", [UpdatedByID] "
                GetSQL_Insert_TMS_CNPreDelivery &= ", [BookedWith] "
                GetSQL_Insert_TMS_CNPreDelivery &= ", [ConfirmationResultID] "
                GetSQL_Insert_TMS_CNPreDelivery &= ", [BookinDate] "
                GetSQL_Insert_TMS_CNPreDelivery &= ", [SenderReceiverID] "
                GetSQL_Insert_TMS_CNPreDelivery &= " ) "
                GetSQL_Insert_TMS_CNPreDelivery &= " VALUES "
                GetSQL_Insert_TMS_CNPreDelivery &= " ( "
                ' The VALUES list must stay in the same order as the eight columns above. Both
                ' timestamps come from the database server's GetDate(), and both user IDs come
                ' from the connection's current user.
                GetSQL_Insert_TMS_CNPreDelivery &= "  GetDate() "
                GetSQL_Insert_TMS_CNPreDelivery &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_CNPreDelivery &= ", getdate() "
                GetSQL_Insert_TMS_CNPreDelivery &= ", " & typConnection.chlHandler.UserID
                ' The string and date fields go through Str2SQL and Date2SQL for their SQL form.
                ' The numeric IDs are joined in as their plain text.
                GetSQL_Insert_TMS_CNPreDelivery &= ", " & typConnection.dbcConnector.Str2SQL(.BookedWith)
                GetSQL_Insert_TMS_CNPreDelivery &= ", " & .ConfirmationResultID
                GetSQL_Insert_TMS_CNPreDelivery &= ", " & typConnection.dbcConnector.Date2SQL(.BookinDate)
                GetSQL_Insert_TMS_CNPreDelivery &= ", " & .SenderReceiverID
                GetSQL_Insert_TMS_CNPreDelivery &= " ) "

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_TMS_CNPreDelivery = ""
        End Try

    End Function

    ''' <summary>
    ''' Retrieve the SQL string which will update one record in the database, based on the values in the passed
    ''' populated strongly typed class determined by the primary key.
    ''' </summary>
    ''' <param name="typTMS_CNPreDelivery">
    ''' populated strongly typed class containing the data (need primary key)
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : cls_TMS_CNPreDelivery</para>
    ''' <para>Variable name  : typTMS_CNPreDelivery</para>
    ''' </value>
    ''' <param name="typConnection">
    ''' connection object containing connection variables and objects
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : IConnectionVars</para>
    ''' <para>Variable name  : typConnection</para>
    ''' </value>
    ''' <returns>SQL string</returns>
    ''' <remarks>
    ''' The update automatically uses the connection's user for the LastUpdated and UpdatedByID fields accordingly
    ''' </remarks>
    Public Shared Function GetSQL_Update_TMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As IConnectionVars) As String

        GetSQL_Update_TMS_CNPreDelivery = ""
        Try
            With typTMS_CNPreDelivery
                ' Only LastUpdated, UpdatedByID and the four data columns are set. DateCreated and
                ' CreatedByID keep their insert-time values.
                GetSQL_Update_TMS_CNPreDelivery = " UPDATE [TMS_CNPreDelivery] "
                GetSQL_Update_TMS_CNPreDelivery &= " SET "
                GetSQL_Update_TMS_CNPreDelivery &= "  [LastUpdated] = getdate() "
                GetSQL_Update_TMS_CNPreDelivery &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_TMS_CNPreDelivery &= ", [BookedWith] = " & typConnection.dbcConnector.Str2SQL(.BookedWith)
                GetSQL_Update_TMS_CNPreDelivery &= ", [ConfirmationResultID] = " & .ConfirmationResultID
                GetSQL_Update_TMS_CNPreDelivery &= ", [BookinDate] = " & typConnection.dbcConnector.Date2SQL(.BookinDate)
                GetSQL_Update_TMS_CNPreDelivery &= ", [SenderReceiverID] = " & .SenderReceiverID
                GetSQL_Update_TMS_CNPreDelivery &= " WHERE "
                GetSQL_Update_TMS_CNPreDelivery &= " [ID] "
                GetSQL_Update_TMS_CNPreDelivery &= " = "
                ' Matches on the object's ID. An object never loaded or inserted has ID 0 and
                ' updates no existing row.
                GetSQL_Update_TMS_CNPreDelivery &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_TMS_CNPreDelivery = ""
        End Try

    End Function

    ''' <summary>
    ''' Retrieve the SQL string which will delete one record in the database, based on the values in the passed
    ''' populated strongly typed class determined by the primary key.
    ''' </summary>
    ''' <param name="typTMS_CNPreDelivery">
    ''' populated strongly typed class containing the data (need primary key)
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : cls_TMS_CNPreDelivery</para>
    ''' <para>Variable name  : typTMS_CNPreDelivery</para>
    ''' </value>
    ''' <param name="typConnection">
    ''' connection object containing connection variables and objects
    ''' </param>
    ''' <value>
    ''' <para>Datatype       : IConnectionVars</para>
    ''' <para>Variable name  : typConnection</para>
    ''' </value>
    ''' <returns>SQL string</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetSQL_Delete_TMS_CNPreDelivery(ByVal typTMS_CNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As IConnectionVars) As String

        GetSQL_Delete_TMS_CNPreDelivery = ""
        Try
            ' Deletes only the header row by ID; this statement does not touch the pre-delivery
            ' lines.
            GetSQL_Delete_TMS_CNPreDelivery = " DELETE [TMS_CNPreDelivery] "
            GetSQL_Delete_TMS_CNPreDelivery &= " WHERE "
            GetSQL_Delete_TMS_CNPreDelivery &= " [ID] = " & typTMS_CNPreDelivery.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_TMS_CNPreDelivery = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds a SELECT of every column that Populate_TMS_CNPreDelivery reads. sCondition is added
    ''' word for word, so it must carry its own WHERE and leading space, for example " WHERE [ID] =
    ''' 7". An empty condition selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNPreDelivery(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_TMS_CNPreDelivery = ""
        Try
            GetSQL_TMS_CNPreDelivery = " SELECT "
            GetSQL_TMS_CNPreDelivery &= "  [ID] "
            GetSQL_TMS_CNPreDelivery &= ", [DateCreated] "
            GetSQL_TMS_CNPreDelivery &= ", [CreatedByID] "
            GetSQL_TMS_CNPreDelivery &= ", [LastUpdated] "
            GetSQL_TMS_CNPreDelivery &= ", [UpdatedByID] "
            GetSQL_TMS_CNPreDelivery &= ", [BookedWith] "
            GetSQL_TMS_CNPreDelivery &= ", [ConfirmationResultID] "
            GetSQL_TMS_CNPreDelivery &= ", [BookinDate] "
            GetSQL_TMS_CNPreDelivery &= ", [SenderReceiverID] "
            GetSQL_TMS_CNPreDelivery &= " FROM [TMS_CNPreDelivery] "
            GetSQL_TMS_CNPreDelivery &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_TMS_CNPreDelivery = ""
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and hands it to the string overload. For ID 15 the clause
    ''' becomes " WHERE [ID] = 15".
    ''' </summary>
    Public Shared Function GetTMS_CNPreDelivery(ByVal lTMS_CNPreDeliveryID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_CNPreDelivery
        Dim typTMS_CNPreDelivery As New cls_TMS_CNPreDelivery
        Try
            typTMS_CNPreDelivery = GetTMS_CNPreDelivery(" WHERE [ID] = " & lTMS_CNPreDeliveryID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNPreDelivery

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and fills the object from the first row only. If
    ''' nothing matches, it returns a default object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_CNPreDelivery(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_CNPreDelivery

        Dim typTMS_CNPreDelivery As New cls_TMS_CNPreDelivery
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_CNPreDelivery(typConnection, sSearchClause)
            ' Row 0 is passed explicitly. When the clause matches several rows, all but the first
            ' are ignored.
            typTMS_CNPreDelivery = Populate_TMS_CNPreDelivery(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNPreDelivery

    End Function

    ''' <summary>
    ''' Returns True only when at least one of the pre-delivery's consignments is already marked
    ''' PreDeliveryCompleted with a book-in date later than today. It returns False when none match,
    ''' and also when the query fails.
    ''' </summary>
    Private Shared Function AreConsignmentsAlreadyConfirmed(ByVal typConnection As IConnectionVars, ByVal typCNPreDelivery As cls_TMS_CNPreDelivery, ByVal lstConsignmentsAffected As List(Of String))
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sConsignments As String = ""
            ' The caller's list is cleared so that it holds only this check's matches. The callers
            ' in this class always pass a list they have just created.
            If lstConsignmentsAffected Is Nothing Then
                lstConsignmentsAffected = New List(Of String)
            Else
                lstConsignmentsAffected.Clear()
            End If

            ' Joins the line consignment IDs into a comma-separated list for the IN clause; lines
            ' with IDs 4, 9 and 12 give "4,9,12".
            For Each typCNPreDeliveryLine As cls_TMS_CNPreDeliveryLine In typCNPreDelivery.CNPreDeliveryLines
                If sConsignments <> "" Then sConsignments &= ","
                sConsignments &= typCNPreDeliveryLine.ConsignmentID
            Next

            sSQL = "SELECT Consignment_Number FROM TMS_Consignment "
            ' The date is compared with today's date with the time removed, so a book-in dated
            ' today does not count as already confirmed; only later dates do.
            sSQL &= "WHERE PreDeliveryCompleted = 1 AND PreDeliveryBookinDate > CAST(GetDate() AS Date) "
            sSQL &= "AND ID IN (" & sConsignments & ")"

            Dim dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.TrueType
                    Exit Try
                Case TrueFalseErrorType.FalseType
                    'We want to capture the consignments to let the user know the affected consignments
                    For Each dtrRow As DataRow In dtsDataSet.Tables(0).Rows
                        ' Stops the list at ten real numbers. If 14 rows match, the list holds the
                        ' first ten numbers plus "...", 11 entries. With exactly ten rows, no
                        ' "..." is added.
                        If lstConsignmentsAffected.Count = 10 Then
                            lstConsignmentsAffected.Add("...")
                            Exit For
                        End If
                        lstConsignmentsAffected.Add(dtrRow.Item("Consignment_Number"))
                    Next
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Try
            End Select

            ' Reached only on the not-empty branch, since the empty and error branches leave the
            ' Try early.
            bResult = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Creates and saves a pre-delivery for the given consignments, then e-mails the confirmation
    ''' request in the same transaction. A sender/receiver ID of 0 returns False with no message.
    ''' </summary>
    Public Shared Function EmailConfirmationRequest(ByVal typConnection As IConnectionVars, ByVal lstConsignmentID As List(Of Long), ByVal lSenderReceiverID As Long, ByVal bInfoMessagesOnly As Boolean) As Boolean
        Dim bResult As Boolean = False
        Try
            If lSenderReceiverID = 0 Then Exit Try

            Dim typCNPreDelivery As New cls_TMS_CNPreDelivery
            Dim typCNPreDeliveryLine As cls_TMS_CNPreDeliveryLine
            ' Loaded first so that its Name can go into the "no default e-mail" message.
            Dim typSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(lSenderReceiverID, typConnection)
            Dim lstDefaultEmails As List(Of cls_Email) = New List(Of cls_Email)
            ' bInfoMessagesOnly only changes the icon of the user messages: Information when True,
            ' Exclamation when False. Every path shows the same messages.
            Dim msgType As MsgBoxStyle = MsgBoxStyle.Information
            Dim lstConsAffected As List(Of String) = New List(Of String)
            If bInfoMessagesOnly = False Then msgType = MsgBoxStyle.Exclamation

            lstDefaultEmails = clsEmail.GetDefaultEmails(ReferenceType.SenderReceiver, lSenderReceiverID, typConnection)

            If lstDefaultEmails Is Nothing OrElse lstDefaultEmails.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_40", msgType, {typSenderReceiver.Name})
                Exit Try
            End If

            ' The new header's confirmation result comes from the PREDELIVERY_CONFIRM_RESULT
            ' parameter entry, read through clsParamVar.GetID.
            typCNPreDelivery.ConfirmationResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 10, ReturnTypes.NumField1, False)
            typCNPreDelivery.SenderReceiverID = lSenderReceiverID
            typCNPreDelivery.CNPreDeliveryLines = New List(Of cls_TMS_CNPreDeliveryLine)

            ' Each consignment ID becomes one pre-delivery line. Apart from ConsignmentID, each
            ' line keeps its default values.
            For Each lConsignmentID As Long In lstConsignmentID
                typCNPreDeliveryLine = New cls_TMS_CNPreDeliveryLine
                typCNPreDeliveryLine.ConsignmentID = lConsignmentID
                typCNPreDelivery.CNPreDeliveryLines.Add(typCNPreDeliveryLine)
            Next

            ' Unlike InsertTMS_CNPreDelivery, this path does not ask the user. It lists the
            ' affected consignments and refuses outright, before any transaction is opened.
            If clsCNPreDelivery.AreConsignmentsAlreadyConfirmed(typConnection, typCNPreDelivery, lstConsAffected) Then
                typConnection.chlHandler.MLMsg_Handler("clsCNPreDelivery_2", MsgBoxStyle.Exclamation, {String.Join(vbCrLf, lstConsAffected)})
                Return False
            End If

            ' The insert is called with bWithinTxn True, so the header, its lines and the e-mail
            ' request succeed or fail together under this one commit or rollback.
            bResult = typConnection.dbcConnector.BeginTransaction
            If bResult Then bResult = clsCNPreDelivery.InsertTMS_CNPreDelivery(typCNPreDelivery, typConnection, True)
            If bResult Then bResult = clsCNPreDelivery.EmailConfirmationRequest(typConnection, typCNPreDelivery, bInfoMessagesOnly)
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Rolls back whatever the insert or the e-mail step had written before the exception.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Sends the e-mail for a saved pre-delivery. It returns False without writing anything when
    ''' the ID is 0, when no PreDeliveryConfirmation e-mail template exists, or when the
    ''' sender/receiver has no default e-mail addresses.
    ''' </summary>
    Public Shared Function EmailConfirmationRequest(ByVal typConnection As IConnectionVars, ByVal typPreDelivery As cls_TMS_CNPreDelivery, ByVal bInfoMessagesOnly As Boolean) As Boolean
        Dim bResult As Boolean = False
        Try
            'We don't need to continue when the Pre-Delivery has not been saved
            If typPreDelivery.ID = 0 Then Exit Try

            Dim lstDefaultEmails As List(Of cls_Email)
            Dim msgType As MsgBoxStyle = MsgBoxStyle.Information
            If bInfoMessagesOnly = False Then msgType = MsgBoxStyle.Exclamation

            ' Checks for the template before the addresses, so a missing template is reported even
            ' for a sender/receiver that has no addresses.
            If Not clsEmailDocumentTemplate.IsExist_EmailTemplate(EnumEmailAndExportType.PreDeliveryConfirmation, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_19", msgType)
                Exit Try
            End If

            lstDefaultEmails = clsEmail.GetDefaultEmails(ReferenceType.SenderReceiver, typPreDelivery.SenderReceiverID, typConnection)
            If lstDefaultEmails Is Nothing OrElse lstDefaultEmails.Count = 0 Then
                Dim typSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typPreDelivery.SenderReceiverID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_40", msgType, {typSenderReceiver.Name})
                Exit Try
            End If

            ' The Using block disposes the log object even when the send throws. The result of
            ' EmailPConsignPreDelivery becomes this method's result.
            Using typLog As New clsEmailLog.ConsignPreDelivery(typConnection)
                bResult = typLog.EmailPConsignPreDelivery(typPreDelivery, True)
            End Using

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Creates an SMS log entry for a saved pre-delivery. It stops with False, after a message
    ''' where one applies, when the ID is 0, when no SMS template matches, or when the
    ''' sender/receiver has no telephone of the template's type.
    ''' </summary>
    Public Shared Function SMSConfirmationRequest(ByVal typConnection As IConnectionVars, ByVal typPreDelivery As cls_TMS_CNPreDelivery, ByVal bInfoMessagesOnly As Boolean) As Boolean
        Dim bResult As Boolean = False
        Try
            'We don't need to continue when the Pre-Delivery has not been saved
            If typPreDelivery.ID = 0 Then Exit Try

            Dim lstTelephone As List(Of cls_Telephone)
            Dim msgType As MsgBoxStyle = MsgBoxStyle.Information
            If bInfoMessagesOnly = False Then msgType = MsgBoxStyle.Exclamation
            Dim typSMSTemplate As cls_SMSTemplate
            ' The template is found through the EXPORT_MAILING_TYPE parameter entry: its ID is
            ' matched against TemplateForID.
            Dim lForID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", 34, ReturnTypes.NumField1, False)

            typSMSTemplate = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lForID, typConnection)
            ' GetSMSTemplate returns an object with ID 0 when no row matches, which is taken here
            ' to mean no template.
            If typSMSTemplate.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_52", msgType)
                Exit Try
            End If

            ' Only telephone numbers of the template's ReceiverTelephoneTypeID count; other
            ' numbers on the sender/receiver are ignored.
            lstTelephone = clsTelephone.GetTelephoneByType(typConnection, ReferenceType.SenderReceiver, typPreDelivery.SenderReceiverID, typSMSTemplate.ReceiverTelephoneTypeID)
            If lstTelephone Is Nothing OrElse lstTelephone.Count = 0 Then
                Dim typSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typPreDelivery.SenderReceiverID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_53", msgType, {typSenderReceiver.Name})
                Exit Try
            End If

            ' Writes a log entry for the PreDeliveryConfirmation type keyed by the pre-delivery
            ' ID; sending the SMS itself is left to CreateSMSLog.
            bResult = clsSMSLog.CreateSMSLog(EnumEmailAndExportType.PreDeliveryConfirmation, typPreDelivery.ID, typConnection, 0, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Prepends pre-delivery text to the instructions of the line's consignment and of its linked
    ''' customer order and stock order. It calls ExecTransaction but neither begins nor commits a
    ''' transaction itself. It returns True without touching the database when both preferences are
    ''' off.
    ''' </summary>
    Public Shared Function UpdateInstructions(ByVal typLine As cls_TMS_CNPreDeliveryLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sNote As String = ""

            ' The preference is read from the database only on the first call. Later calls, for
            ' any line, reuse the cached 1 or 0.
            If _ynCopyInstructions = -1 Then
                If clsClientPreferences.GetClientPrefDefaultID("COPY_PREDEL_INSTRUCTIONS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    _ynCopyInstructions = 1
                Else
                    _ynCopyInstructions = 0
                End If
            End If

            If _ynCopyPreDelLines = -1 Then
                If clsClientPreferences.GetClientPrefDefaultID("COPY_PRE_DELIVERY_LINES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    _ynCopyPreDelLines = 1
                Else
                    _ynCopyPreDelLines = 0
                End If
            End If

            ' Both preferences off leaves nothing to prepend, so no SQL is run and the result is
            ' success.
            If _ynCopyInstructions = 0 And _ynCopyPreDelLines = 0 Then Return True

            If _ynCopyPreDelLines = 1 Then
                ' Does not send the pre-delivery text itself. It adds a call to the database
                ' function GetPreDeliveryForConsignment, which is worked out on the server when
                ' the UPDATE runs. For pre-delivery 5 and consignment 42 this gives "
                ' dbo.GetPreDeliveryForConsignment(5,42)".
                sNote = " dbo.GetPreDeliveryForConsignment(" & typLine.CNPreDeliveryID & "," & typLine.ConsignmentID & ")"
            End If
            ' The line notes get a CRLF and are joined onto the function call with " + ". With
            ' both preferences on and notes present, sNote is the function call + the Str2SQL form
            ' of the notes.
            If _ynCopyInstructions = 1 And typLine.Notes <> "" Then
                If sNote <> "" Then sNote &= " + "
                sNote &= typConnection.dbcConnector.Str2SQL(typLine.Notes & vbCrLf)
            End If
            ' Reached when the only preference on is copying instructions and the line has no
            ' notes. The note becomes the SQL form of an empty string, so the UPDATEs below still
            ' get valid SQL.
            If sNote = "" Then sNote = typConnection.dbcConnector.Str2SQL(sNote)

            sSQL &= " UPDATE CustomerOrder " & vbCrLf
            sSQL &= "   SET Instructions = " & vbCrLf
            ' When the existing instructions are an empty string, the CASE stores only the note.
            ' Otherwise it puts the note before the existing text. The cast to NVarchar(Max)
            ' allows '' comparison and concatenation on the stored column.
            sSQL &= "       CASE WHEN CAST (CustomerOrder.Instructions AS NVarchar(Max)) = '' THEN " & vbCrLf
            sSQL &= "           " & sNote & vbCrLf
            sSQL &= "       ELSE " & vbCrLf
            sSQL &= "           " & sNote & " + CAST (CustomerOrder.Instructions AS NVarchar(Max)) " & vbCrLf
            sSQL &= "       END " & vbCrLf
            ' The customer order is reached through the consignment's CustomerOrderID. A
            ' consignment with no linked customer order updates no row here.
            sSQL &= " FROM TMS_Consignment INNER JOIN CustomerOrder ON TMS_Consignment.CustomerOrderID = CustomerOrder.ID " & vbCrLf
            sSQL &= " WHERE TMS_Consignment.ID = " & typLine.ConsignmentID & vbCrLf

            ' The three UPDATEs run as one batch in a single ExecTransaction call, each putting
            ' the same note at the front of its instructions.
            sSQL &= " UPDATE TMS_Consignment " & vbCrLf
            sSQL &= "   SET Instructions = " & vbCrLf
            sSQL &= "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbCrLf
            sSQL &= "           " & sNote & vbCrLf
            sSQL &= "       ELSE " & vbCrLf
            sSQL &= "           " & sNote & " + CAST (Instructions AS NVarchar(Max)) " & vbCrLf
            sSQL &= "       END " & vbCrLf
            sSQL &= " WHERE ID = " & typLine.ConsignmentID & vbCrLf

            sSQL &= " UPDATE StockOrder " & vbCrLf
            sSQL &= "   SET Instructions = " & vbCrLf
            sSQL &= "       CASE WHEN CAST (StockOrder.Instructions AS NVarchar(Max)) = '' THEN " & vbCrLf
            sSQL &= "           " & sNote & vbCrLf
            sSQL &= "       ELSE " & vbCrLf
            sSQL &= "           " & sNote & " + CAST (StockOrder.Instructions AS NVarchar(Max)) " & vbCrLf
            sSQL &= "       END " & vbCrLf
            ' Like the customer order, the stock order is reached through the consignment's
            ' StockOrderID join.
            sSQL &= " FROM TMS_Consignment INNER JOIN StockOrder ON TMS_Consignment.StockOrderID = StockOrder.ID " & vbCrLf
            sSQL &= " WHERE TMS_Consignment.ID = " & typLine.ConsignmentID & vbCrLf

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Set again here so that a failure of ExecTransaction or of the preference lookups
            ' always gives False.
            bResult = False
        End Try

        Return bResult
    End Function

End Class
