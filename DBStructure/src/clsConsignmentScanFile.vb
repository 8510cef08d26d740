' Reads and writes ConsignmentScanFile rows through cls_ConsignmentScanFile objects, following the
' same builder, executor and loader pattern, with the same error reporting through
' typConnection.chlHandler. Filename is the only field checked before writing. LastUpdated is
' never taken from the object. Both the insert and the update set it with the database server's
' getdate(), and reading copies it only when the column is not DBNull. The Get overloads build a
' SELECT, fetch a DataSet and populate the object from its first row.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Public Class clsConsignmentScanFile

    ''' <summary>
    ''' Copies row lRow of the first table into a new object only on the NoError result. Otherwise
    ''' the object keeps its defaults, and on Err the connector's stored exception is reported.
    ''' </summary>
    Public Shared Function Populate_ConsignmentScanFile(ByVal dtsDataset As DataSet,
                                                                  ByVal typConnection As IConnectionVars,
                                                                  Optional ByVal lRow As Int64 = 0) As cls_ConsignmentScanFile

        Dim typConsignmentScanFile As New cls_ConsignmentScanFile

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case LANTAVIA.Enums.TrueFalseErrorType.NoError

                    With dtsDataset.Tables(0).Rows(lRow)

                        ' ID and ManifestID are converted implicitly, so a DBNull in either throws
                        ' into the Catch with the object only partly filled.
                        typConsignmentScanFile.ID = .Item("ID")
                        typConsignmentScanFile.ManifestID = .Item("ManifestID")
                        ' ToString maps a DBNull Filename to an empty string.
                        typConsignmentScanFile.Filename = .Item("Filename").ToString
                        ' The DBNull check lets a null LastUpdated leave the property at its
                        ' default instead of throwing.
                        If Not IsDBNull(.Item("LastUpdated")) Then typConsignmentScanFile.LastUpdated = .Item("LastUpdated")

                    End With

                ' No row data is copied in this branch.
                Case LANTAVIA.Enums.TrueFalseErrorType.Found

                Case LANTAVIA.Enums.TrueFalseErrorType.Err

                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

        ' Returned after failures as well, so the result is never Nothing.
        Return typConsignmentScanFile

    End Function

    ''' <summary>
    ''' Starts as False so that exceptions return False. GetSQL_Update supplies an empty string when
    ''' Filename is empty, and that empty string still reaches ExecSQL.
    ''' </summary>
    Public Shared Function UpdateConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As IConnectionVars) As Boolean

        UpdateConsignmentScanFile = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_ConsignmentScanFile(typConsignmentScanFile, typConnection)

            UpdateConsignmentScanFile = typConnection.dbcConnector.ExecSQL(sSQL)

            If UpdateConsignmentScanFile = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' The database sets LastUpdated and the new ID, but neither is copied back into the passed
    ''' object.
    ''' </summary>
    Public Shared Function InsertConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As IConnectionVars) As Boolean

        InsertConsignmentScanFile = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_ConsignmentScanFile(typConsignmentScanFile, typConnection)

            InsertConsignmentScanFile = typConnection.dbcConnector.ExecSQL(sSQL)

            If InsertConsignmentScanFile = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT for ManifestID, Filename and LastUpdated. For example, ManifestID 12 gives
    ''' VALUES "  12, " followed by the Str2SQL form of Filename and ", getdate() ".
    ''' </summary>
    Public Shared Function GetSQL_Insert_ConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_ConsignmentScanFile = ""

        Try

            With typConsignmentScanFile

                ' An empty Filename is reported, and an empty string is returned in place of SQL.
                If .Filename = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), "[Filename] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Insert_ConsignmentScanFile
                End If

                GetSQL_Insert_ConsignmentScanFile += " INSERT INTO [ConsignmentScanFile] "
                GetSQL_Insert_ConsignmentScanFile += " ( "
                GetSQL_Insert_ConsignmentScanFile += "  [ManifestID] "
                GetSQL_Insert_ConsignmentScanFile += ", [Filename] "
                GetSQL_Insert_ConsignmentScanFile += ", [LastUpdated] "
                GetSQL_Insert_ConsignmentScanFile += " ) "
                GetSQL_Insert_ConsignmentScanFile += " VALUES "
                GetSQL_Insert_ConsignmentScanFile += " ( "
                GetSQL_Insert_ConsignmentScanFile += "  " & .ManifestID
                GetSQL_Insert_ConsignmentScanFile += ", " & typConnection.dbcConnector.Str2SQL(.Filename)
                ' The timestamp comes from the database server's clock, not from the object or the
                ' client.
                GetSQL_Insert_ConsignmentScanFile += ", getdate() "
                GetSQL_Insert_ConsignmentScanFile += " ) "

            End With

        Catch exp As Exception

            ' On exception the result becomes a LogCriticalError call naming this method,
            ' replacing the partly built INSERT.
            GetSQL_Insert_ConsignmentScanFile = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name() & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Rewrites ManifestID and Filename for the row matching ID, and sets LastUpdated afresh.
    ''' </summary>
    Public Shared Function GetSQL_Update_ConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As IConnectionVars) As String

        GetSQL_Update_ConsignmentScanFile = ""

        Try

            With typConsignmentScanFile

                ' Same Filename rule as the insert builder.
                If .Filename = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), "[Filename] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Update_ConsignmentScanFile
                End If

                GetSQL_Update_ConsignmentScanFile += " UPDATE [ConsignmentScanFile] "
                GetSQL_Update_ConsignmentScanFile += " SET "
                GetSQL_Update_ConsignmentScanFile += "  [ManifestID] = " & .ManifestID
                GetSQL_Update_ConsignmentScanFile += ", [Filename] = " & typConnection.dbcConnector.Str2SQL(.Filename)
                ' Every update stamps the server time, even when no other value has changed.
                GetSQL_Update_ConsignmentScanFile += ", [LastUpdated] = getdate() "
                GetSQL_Update_ConsignmentScanFile += " WHERE "
                GetSQL_Update_ConsignmentScanFile += " [ID] "
                GetSQL_Update_ConsignmentScanFile += " = "
                ' With ID 42 the statement ends " WHERE  [ID]  = 42".
                GetSQL_Update_ConsignmentScanFile &= .ID

            End With

        Catch exp As Exception

            GetSQL_Update_ConsignmentScanFile = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name() & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds the DELETE text only. Nothing in this class executes it, and no field is checked, so
    ''' a default ID produces "[ID] = 0".
    ''' </summary>
    Public Shared Function GetSQL_Delete_ConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As IConnectionVars) As String

        GetSQL_Delete_ConsignmentScanFile = ""

        Try

            GetSQL_Delete_ConsignmentScanFile += " DELETE [ConsignmentScanFile] "
            GetSQL_Delete_ConsignmentScanFile += " WHERE "
            GetSQL_Delete_ConsignmentScanFile += " [ID] = " & typConsignmentScanFile.ID

        Catch exp As Exception

            GetSQL_Delete_ConsignmentScanFile = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name() & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' sCondition goes straight after FROM and needs its own leading space and keyword. An empty
    ''' condition returns all rows.
    ''' </summary>
    Public Shared Function GetSQL_ConsignmentScanFile(ByVal sCondition As String,
                                               ByVal typConnection As IConnectionVars) As String

        GetSQL_ConsignmentScanFile = ""

        Try

            GetSQL_ConsignmentScanFile += " SELECT "
            GetSQL_ConsignmentScanFile += "  [ID] "
            GetSQL_ConsignmentScanFile += ", [ManifestID] "
            GetSQL_ConsignmentScanFile += ", [Filename] "
            GetSQL_ConsignmentScanFile += ", [LastUpdated] "
            GetSQL_ConsignmentScanFile += " FROM [ConsignmentScanFile] "
            GetSQL_ConsignmentScanFile += sCondition

        Catch exp As Exception

            GetSQL_ConsignmentScanFile = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name() & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Formats the ID into " WHERE [ID] = n" and defers to the clause overload.
    ''' </summary>
    Public Shared Function GetConsignmentScanFile(ByVal lConsignmentScanFileID As Long,
                                           ByVal typConnection As IConnectionVars) As cls_ConsignmentScanFile

        GetConsignmentScanFile = New cls_ConsignmentScanFile

        Try

            GetConsignmentScanFile = GetConsignmentScanFile(" WHERE [ID] = " & lConsignmentScanFileID, typConnection)

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Reads only the first returned row, so any further matches for the clause are ignored.
    ''' </summary>
    Public Shared Function GetConsignmentScanFile(ByVal sSearchClause As String,
                                           ByVal typConnection As IConnectionVars) As cls_ConsignmentScanFile

        GetConsignmentScanFile = New cls_ConsignmentScanFile

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_ConsignmentScanFile(sSearchClause, typConnection)

            GetConsignmentScanFile = Populate_ConsignmentScanFile(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
