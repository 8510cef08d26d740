''' <summary>
''' Reads, writes and deletes rows of TMS_ManifestActivity by building SQL text and passing it to
''' the connection's dbcConnector. It also links each new activity to its manifest by adding a
''' TMS_ManifestLine row. SaveManifestActivity is the main write path: it opens one transaction,
''' updates when ID is above zero and otherwise inserts, adds the manifest line for a new activity,
''' then commits or rolls back the whole set. Insert and update can also run alone, managing their
''' own transaction when bWithinTxn is False. Reads pass a WHERE clause through
''' GetSQL_TMS_ManifestActivity and GetDataSet into Populate_TMS_ManifestActivity. Caught exceptions
''' go to chlHandler.Err_Handler, and the function keeps its initial value.
''' </summary>
Public Class clsManifestActivity
    Public Shared Function DeleteManifestActivity(ByVal lManifestActivity As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        DeleteManifestActivity = False

        Try

            ' An ID below 1 means the activity was never saved, so there is nothing to delete. The
            ' call reports success without touching the database.
            If lManifestActivity < 1 Then
                Return True
            End If
            Dim sSQL As String = ""
            ' Both deletes go out as one newline-separated batch, so CompleteTransaction removes
            ' the activity and the manifest lines that point to it together.
            sSQL = "DELETE FROM TMS_ManifestActivity WHERE ID = " & lManifestActivity & ControlChars.NewLine
            sSQL += "DELETE FROM TMS_ManifestLine WHERE ManifestActivityID = " & lManifestActivity & ControlChars.NewLine

            ' CompleteTransaction's result becomes the return value; an exception leaves the
            ' initial False.
            DeleteManifestActivity = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the write, the manifest line for a new activity and the commit all
    ''' succeed, all within one transaction on typConnection.
    ''' </summary>
    Public Shared Function SaveManifestActivity(ByVal typManifestActivity As LANTAVIA.Entities.cls_TMS_ManifestActivity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        SaveManifestActivity = False

        Try
            Dim bResult As Boolean = typConnection.dbcConnector.BeginTransaction
            ' The incoming ID is kept before an insert overwrites it, so it can be restored if the
            ' transaction is rolled back.
            Dim lManifestActivityID As Long = typManifestActivity.ID

            ' If the transaction cannot begin, the function leaves with False, and there is
            ' nothing to roll back.
            If bResult = False Then
                Exit Function
            End If

            ' Passing True tells the insert and update helpers not to begin, commit or roll back
            ' themselves, leaving all of that to this method.
            If typManifestActivity.ID > 0 Then
                bResult = UpdateTMS_ManifestActivity(typManifestActivity, typConnection, True)
            Else
                bResult = InsertTMS_ManifestActivity(typManifestActivity, typConnection, True)

                ' The insert must run first. It writes the new identity into
                ' typManifestActivity.ID, and the manifest line built next copies that value as
                ' its ManifestActivityID.
                If bResult Then
                    bResult = InsertManifestActivityIntoManifestTracking(typManifestActivity, typConnection)
                End If
            End If

            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            ' Also catches a failed commit, so any failed step rolls back everything done in this
            ' transaction, and a new activity gets back the ID it came with, as its row is gone.
            If bResult = False Then
                typManifestActivity.ID = lManifestActivityID
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exception:=typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
            End If

            SaveManifestActivity = bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a manifest line of type ManifestActivity in memory only, with no database work. It
    ''' copies the activity's _ManifestID, _OrderPosition and ID, and starts LineStatusID at 0.
    ''' </summary>
    Private Shared Function GetManifestLineFromManifestActivity(ByVal typManifestActivity As LANTAVIA.Entities.cls_TMS_ManifestActivity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_ManifestLine
        GetManifestLineFromManifestActivity = New LANTAVIA.Entities.cls_TMS_ManifestLine

        Try
            GetManifestLineFromManifestActivity.ManifestID = typManifestActivity._ManifestID
            GetManifestLineFromManifestActivity.LineStatusID = 0
            GetManifestLineFromManifestActivity.ManifestType = e_ManifestType.ManifestActivity
            GetManifestLineFromManifestActivity.OrderPosition = typManifestActivity._OrderPosition
            GetManifestLineFromManifestActivity.ManifestActivityID = typManifestActivity.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and never begins or commits one itself. Returns the
    ''' result of the line insert alone.
    ''' </summary>
    Private Shared Function InsertManifestActivityIntoManifestTracking(ByVal typManifestActivity As LANTAVIA.Entities.cls_TMS_ManifestActivity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertManifestActivityIntoManifestTracking = False
        Try
            Dim sSQL As String = ""

            Dim typManifestLine As LANTAVIA.Entities.cls_TMS_ManifestLine = GetManifestLineFromManifestActivity(typManifestActivity, typConnection)

            sSQL = clsManifestLine.GetSQL_Insert_TMS_ManifestLine(typManifestLine, typConnection)

            InsertManifestActivityIntoManifestTracking = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertManifestActivityIntoManifestTracking Then
                ' Identity is read straight after ExecTransaction, before any other statement runs
                ' on this connector. The new line ID is then passed to CheckOrderPosition together
                ' with the line's order position and manifest.
                typManifestLine.ID = typConnection.dbcConnector.Identity()

                clsTMS_Manifest.CheckOrderPosition(typManifestLine.OrderPosition, typManifestLine.ID, typManifestLine.ManifestID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps one row of the first table in the data set onto a new activity; lRow selects the row
    ''' and defaults to the first. If DatasetIsEmpty reports an error, or any result other than
    ''' False, the activity comes back with its default values.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestActivity(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_TMS_ManifestActivity
        Populate_TMS_ManifestActivity = New LANTAVIA.Entities.cls_TMS_ManifestActivity

        Try
            Dim emDatasetIsEmpy As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' A failed emptiness check is reported as critical, and the blank activity is
            ' returned.
            If emDatasetIsEmpy = LANTAVIA.Enums.TrueFalseErrorType.Error_Occured Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exception:=typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
                Exit Function
            End If

            ' Only False, meaning the data set has rows, leads to the mapping; any other result
            ' skips it.
            If emDatasetIsEmpy = LANTAVIA.Enums.TrueFalseErrorType.False Then
                Dim dR As DataRow

                ' An lRow at or past the row count throws here and is caught below, so the blank
                ' activity is returned.
                dR = dtsDataset.Tables(0).Rows(lRow)

                Populate_TMS_ManifestActivity.ID = dR.Item("ID")
                Populate_TMS_ManifestActivity.TypeID = dR.Item("TypeID")
                ' ToString turns a DBNull Description or Notes into an empty string instead of
                ' failing.
                Populate_TMS_ManifestActivity.Description = dR.Item("Description").ToString
                Populate_TMS_ManifestActivity.Notes = dR.Item("Notes").ToString
                ' LastUpdated is the only column checked for DBNull; when it is null, the property
                ' keeps its default.
                If Not IsDBNull(dR.Item("LastUpdated")) Then
                    Populate_TMS_ManifestActivity.LastUpdated = dR.Item("LastUpdated")
                End If
                ' The remaining columns are assigned directly. A DBNull in any of them throws,
                ' which stops the mapping at that column and leaves the later fields at their
                ' defaults.
                Populate_TMS_ManifestActivity.LastUpdatedBy = dR.Item("LastUpdatedBy")
                Populate_TMS_ManifestActivity.DurationDay = dR.Item("DurationDay")
                Populate_TMS_ManifestActivity.DurationHour = dR.Item("DurationHour")
                Populate_TMS_ManifestActivity.DurationMinute = dR.Item("DurationMinute")

                dR = Nothing
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' With bWithinTxn False, the method owns a whole transaction: begin, execute, commit, and roll
    ''' back and report on any failure. With True it only executes, and the caller must commit or
    ''' roll back.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestActivity(ByVal typTMS_ManifestActivity As LANTAVIA.Entities.cls_TMS_ManifestActivity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        UpdateTMS_ManifestActivity = False
        Try
            Dim sSQL As String = ""

            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction() = False Then Exit Function
            End If

            sSQL = GetSQL_Update_TMS_ManifestActivity(typTMS_ManifestActivity, typConnection)
            UpdateTMS_ManifestActivity = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bWithinTxn = False Then
                ' The commit is tried only after a successful execute, and a failed commit also
                ' falls into the rollback just below.
                If UpdateTMS_ManifestActivity Then UpdateTMS_ManifestActivity = typConnection.dbcConnector.CommitTransaction()
                If UpdateTMS_ManifestActivity = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exception:=typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Handles transactions the same way as UpdateTMS_ManifestActivity, but for the INSERT. ByRef
    ''' lets the caller's variable see the new ID set below.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestActivity(ByRef typTMS_ManifestActivity As LANTAVIA.Entities.cls_TMS_ManifestActivity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        InsertTMS_ManifestActivity = False
        Try
            Dim sSQL As String = ""

            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction() = False Then Exit Function
            End If

            sSQL = GetSQL_Insert_TMS_ManifestActivity(typTMS_ManifestActivity, typConnection)
            InsertTMS_ManifestActivity = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Identity is read before any commit, while still inside the transaction that created
            ' the row. The ID is assigned whatever the execute returned, which is why
            ' SaveManifestActivity keeps the old ID to restore.
            typTMS_ManifestActivity.ID = typConnection.dbcConnector.Identity()

            If bWithinTxn = False Then
                If InsertTMS_ManifestActivity Then InsertTMS_ManifestActivity = typConnection.dbcConnector.CommitTransaction()
                If InsertTMS_ManifestActivity = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exception:=typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists every column except ID. LastUpdated comes from the server's getdate() and
    ''' LastUpdatedBy from the handler's UserID, so the entity's own values for those two fields are
    ''' not used.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestActivity(ByVal typTMS_ManifestActivity As LANTAVIA.Entities.cls_TMS_ManifestActivity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_TMS_ManifestActivity = ""
        Try
            With typTMS_ManifestActivity
                GetSQL_Insert_TMS_ManifestActivity = " INSERT INTO [TMS_ManifestActivity] "
                GetSQL_Insert_TMS_ManifestActivity &= " ( "
                GetSQL_Insert_TMS_ManifestActivity &= "  [TypeID] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [Description] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [Notes] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [LastUpdated] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [LastUpdatedBy] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [DurationDay] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [DurationHour] "
                GetSQL_Insert_TMS_ManifestActivity &= ", [DurationMinute] "
                GetSQL_Insert_TMS_ManifestActivity &= " ) "
                GetSQL_Insert_TMS_ManifestActivity &= " VALUES "
                GetSQL_Insert_TMS_ManifestActivity &= " ( "
                GetSQL_Insert_TMS_ManifestActivity &= "  " & .TypeID
                ' Text fields go through Str2SQL before being added; numeric fields are
                ' concatenated as they are.
                GetSQL_Insert_TMS_ManifestActivity &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_TMS_ManifestActivity &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_TMS_ManifestActivity &= ", getdate() "
                GetSQL_Insert_TMS_ManifestActivity &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_ManifestActivity &= ", " & .DurationDay
                GetSQL_Insert_TMS_ManifestActivity &= ", " & .DurationHour
                GetSQL_Insert_TMS_ManifestActivity &= ", " & .DurationMinute
                GetSQL_Insert_TMS_ManifestActivity &= " ) "
            End With

        Catch ex As Exception
            ' On an exception, the returned text becomes a call to LogCriticalError with this
            ' method's name, replacing the partly built statement.
            GetSQL_Insert_TMS_ManifestActivity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Sets every column except ID on the row whose ID matches the entity; for example, ID 42 ends
    ''' the text with "WHERE [ID] = 42". As with the insert, LastUpdated and LastUpdatedBy come from
    ''' getdate() and UserID.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestActivity(ByVal typTMS_ManifestActivity As LANTAVIA.Entities.cls_TMS_ManifestActivity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_TMS_ManifestActivity = ""
        Try
            With typTMS_ManifestActivity
                GetSQL_Update_TMS_ManifestActivity = " UPDATE [TMS_ManifestActivity] "
                GetSQL_Update_TMS_ManifestActivity &= " SET "
                GetSQL_Update_TMS_ManifestActivity &= "  [TypeID] = " & .TypeID
                GetSQL_Update_TMS_ManifestActivity &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_TMS_ManifestActivity &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_TMS_ManifestActivity &= ", [LastUpdated] = getdate() "
                GetSQL_Update_TMS_ManifestActivity &= ", [LastUpdatedBy] = " & typConnection.chlHandler.UserID
                GetSQL_Update_TMS_ManifestActivity &= ", [DurationDay] = " & .DurationDay
                GetSQL_Update_TMS_ManifestActivity &= ", [DurationHour] = " & .DurationHour
                GetSQL_Update_TMS_ManifestActivity &= ", [DurationMinute] = " & .DurationMinute
                GetSQL_Update_TMS_ManifestActivity &= " WHERE "
                GetSQL_Update_TMS_ManifestActivity &= " [ID] "
                GetSQL_Update_TMS_ManifestActivity &= " = "
                GetSQL_Update_TMS_ManifestActivity &= .ID
            End With

        Catch ex As Exception
            GetSQL_Update_TMS_ManifestActivity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the activity row. Unlike DeleteManifestActivity, it leaves the TMS_ManifestLine
    ''' rows that point to it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestActivity(ByVal typTMS_ManifestActivity As LANTAVIA.Entities.cls_TMS_ManifestActivity, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_TMS_ManifestActivity = ""
        Try
            GetSQL_Delete_TMS_ManifestActivity = " DELETE [TMS_ManifestActivity] "
            GetSQL_Delete_TMS_ManifestActivity &= " WHERE "
            GetSQL_Delete_TMS_ManifestActivity &= " [ID] = " & typTMS_ManifestActivity.ID
        Catch ex As Exception
            GetSQL_Delete_TMS_ManifestActivity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Selects every column that Populate_TMS_ManifestActivity reads. sCondition is appended as
    ''' given, so it must bring its own leading WHERE, or be empty to select all rows.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestActivity(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_TMS_ManifestActivity = ""
        Try
            GetSQL_TMS_ManifestActivity = " SELECT "
            GetSQL_TMS_ManifestActivity &= "  [ID] "
            GetSQL_TMS_ManifestActivity &= ", [TypeID] "
            GetSQL_TMS_ManifestActivity &= ", [Description] "
            GetSQL_TMS_ManifestActivity &= ", [Notes] "
            GetSQL_TMS_ManifestActivity &= ", [LastUpdated] "
            GetSQL_TMS_ManifestActivity &= ", [LastUpdatedBy] "
            GetSQL_TMS_ManifestActivity &= ", [DurationDay] "
            GetSQL_TMS_ManifestActivity &= ", [DurationHour] "
            GetSQL_TMS_ManifestActivity &= ", [DurationMinute] "
            GetSQL_TMS_ManifestActivity &= " FROM [TMS_ManifestActivity] "
            GetSQL_TMS_ManifestActivity &= sCondition
        Catch ex As Exception
            GetSQL_TMS_ManifestActivity = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a clause and calls the String overload; ID 7 gives " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetTMS_ManifestActivity(ByVal lTMS_ManifestActivityID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_ManifestActivity
        GetTMS_ManifestActivity = New LANTAVIA.Entities.cls_TMS_ManifestActivity
        Try
            GetTMS_ManifestActivity = GetTMS_ManifestActivity(" WHERE [ID] = " & lTMS_ManifestActivityID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped. If nothing matches, a blank activity with
    ''' default values comes back.
    ''' </summary>
    Public Shared Function GetTMS_ManifestActivity(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_ManifestActivity
        GetTMS_ManifestActivity = New LANTAVIA.Entities.cls_TMS_ManifestActivity
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ManifestActivity(sSearchClause, typConnection)
            GetTMS_ManifestActivity = Populate_TMS_ManifestActivity(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads a single scalar from the database function GetConsignmentManifestTotalDuration by
    ''' converting the first column of the first row to Integer. It returns 0 if the query or the
    ''' conversion throws.
    ''' </summary>
    Public Shared Function GetConsignmentManifestTotalDurationInMinutes(lManifestID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        GetConsignmentManifestTotalDurationInMinutes = 0

        Try
            Dim sSQL As String = "SELECT dbo.GetConsignmentManifestTotalDuration(" + lManifestID.ToString + ")"
            GetConsignmentManifestTotalDurationInMinutes = CInt(typConnection.dbcConnector.GetDataView(sSQL)(0).Item(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Formats the total as hours, a colon and two-digit minutes. A manifest ID of 0 skips the
    ''' query and returns "0:00".
    ''' </summary>
    Public Shared Function FunctionGetConsignmentManifestTotalDurationInHoursAndMinutes(ByVal lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        FunctionGetConsignmentManifestTotalDurationInHoursAndMinutes = "0:00"
        Try
            If lManifestID = 0 Then Exit Function

            Dim iMinutes As Integer = GetConsignmentManifestTotalDurationInMinutes(lManifestID, typConnection)

            ' For 135 minutes, 135 Mod 60 = 15 and Floor(135 / 60) = 2, giving "2:15". 65 gives 5
            ' and 1, padded to "1:05". Hours are not capped, so 1500 gives "25:00".
            Dim iRemainingMinutes As Integer = Math.Floor((iMinutes Mod 60))
            Dim iHours As Integer = Math.Floor(iMinutes / 60)

            Dim sRemainingMinutes As String = iRemainingMinutes.ToString
            Dim sHours As String = iHours.ToString

            ' For a non-negative total the minutes are 0 to 59, so one leading zero is enough to
            ' make two digits.
            If sRemainingMinutes.Length < 2 Then sRemainingMinutes = "0" & sRemainingMinutes

            FunctionGetConsignmentManifestTotalDurationInHoursAndMinutes = sHours & ":" & sRemainingMinutes

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

End Class
