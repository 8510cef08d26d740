' Maps rows of the TMS_CNBarcodeScanFileLines table to cls_TMS_CNBarcodeScanFileLines objects and
' back by building SQL text and running it through the connector carried in the IConnectionVars
' argument. The GetSQL_ builders only produce strings. Insert and Update run those strings through
' ExecSQL, and each Get overload builds a SELECT, fetches a DataSet and hands row 0 to Populate.
' GetSQL_InsertLines stamps every child line with its parent file's ID and joins their INSERT
' statements into one batch. Failures are passed to chlHandler.Err_Handler rather than thrown, so
' callers get a default object, False, or an empty or logging string.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

''' <summary>
''' All members are Shared and keep no state between calls; every call receives the connection and
''' error handler through typConnection.
''' </summary>
Public Class clsCNBarcodeScanFileLines

    ''' <summary>
    ''' Copies row lRow (default 0) of the first table into a new object. Only the NoError result
    ''' from DatasetIsEmpty fills it. On Found nothing is copied, and on Err the connector's stored
    ''' exception is reported. In every case a non-Nothing object is returned, left at default
    ''' values when nothing was read.
    ''' </summary>
    Public Shared Function Populate_TMS_CNBarcodeScanFileLines(ByVal dtsDataset As DataSet,
                                                                  ByVal typConnection As IConnectionVars,
                                                                  Optional ByVal lRow As Int64 = 0) As cls_TMS_CNBarcodeScanFileLines

        Dim typTMS_CNBarcodeScanFileLines As New cls_TMS_CNBarcodeScanFileLines

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case LANTAVIA.Enums.TrueFalseErrorType.NoError

                    With dtsDataset.Tables(0).Rows(lRow)

                        ' These values are assigned straight from Item by implicit conversion, so
                        ' a DBNull here throws into the Catch and leaves the object filled only up
                        ' to that column.
                        typTMS_CNBarcodeScanFileLines.ID = .Item("ID")
                        typTMS_CNBarcodeScanFileLines.CNBarcodeScanFileID = .Item("CNBarcodeScanFileID")
                        typTMS_CNBarcodeScanFileLines.TrackingID = .Item("TrackingID")
                        typTMS_CNBarcodeScanFileLines.CNItemDetailID = .Item("CNItemDetailID")
                        ' ToString turns a DBNull Barcode into an empty string instead of
                        ' throwing.
                        typTMS_CNBarcodeScanFileLines.Barcode = .Item("Barcode").ToString
                        typTMS_CNBarcodeScanFileLines.Scanned = .Item("Scanned")

                    End With

                ' Nothing is copied, so the caller receives an object whose properties, ID
                ' included, keep their defaults.
                Case LANTAVIA.Enums.TrueFalseErrorType.Found

                Case LANTAVIA.Enums.TrueFalseErrorType.Err

                    ' There is no caught exception in this branch, so the failure details are
                    ' taken from the connector's last recorded error.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

        ' Reached after errors too, because the Catch does not return.
        Return typTMS_CNBarcodeScanFileLines

    End Function

    ''' <summary>
    ''' The function name doubles as the result and starts as False, so any exception path returns
    ''' False. The SQL comes from GetSQL_Update, which returns an empty string when Barcode is
    ''' empty, and that empty string is still passed to ExecSQL.
    ''' </summary>
    Public Shared Function UpdateTMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As IConnectionVars) As Boolean

        UpdateTMS_CNBarcodeScanFileLines = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_TMS_CNBarcodeScanFileLines(typTMS_CNBarcodeScanFileLines, typConnection)

            UpdateTMS_CNBarcodeScanFileLines = typConnection.dbcConnector.ExecSQL(sSQL)

            ' When ExecSQL reports failure, the connector's stored exception is sent to the
            ' handler, and the caller also receives False.
            If UpdateTMS_CNBarcodeScanFileLines = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Works like the update wrapper. The new row's ID is not read back, so the passed object's ID
    ''' is left unchanged after a successful insert.
    ''' </summary>
    Public Shared Function InsertTMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As IConnectionVars) As Boolean

        InsertTMS_CNBarcodeScanFileLines = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_TMS_CNBarcodeScanFileLines(typTMS_CNBarcodeScanFileLines, typConnection)

            InsertTMS_CNBarcodeScanFileLines = typConnection.dbcConnector.ExecSQL(sSQL)

            If InsertTMS_CNBarcodeScanFileLines = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT that lists every column except ID. For example, CNBarcodeScanFileID 5,
    ''' TrackingID 7 and CNItemDetailID 9 give a VALUES list beginning "  5, 7, 9, ", followed by
    ''' the Str2SQL form of Barcode and then Scanned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_TMS_CNBarcodeScanFileLines = ""

        Try

            With typTMS_CNBarcodeScanFileLines

                ' Barcode is the only field checked. On an empty Barcode the method returns an
                ' empty string, which GetSQL_InsertLines appends as nothing, so that line simply
                ' drops out of the batch.
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Insert_TMS_CNBarcodeScanFileLines
                End If

                GetSQL_Insert_TMS_CNBarcodeScanFileLines += " INSERT INTO [TMS_CNBarcodeScanFileLines] "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += " ( "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += "  [CNBarcodeScanFileID] "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += ", [TrackingID] "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += ", [CNItemDetailID] "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += ", [Barcode] "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += ", [Scanned] "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += " ) "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += " VALUES "
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += " ( "
                ' The numeric values are concatenated as they are. Only Barcode passes through
                ' Str2SQL to become a SQL string literal.
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += "  " & .CNBarcodeScanFileID
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += ", " & .TrackingID
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += ", " & .CNItemDetailID
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += ", " & .Scanned
                GetSQL_Insert_TMS_CNBarcodeScanFileLines += " ) "

            End With

        Catch exp As Exception

            ' Replaces any half-built text with a call to LogCriticalError naming this method, so
            ' whoever runs the result executes that call instead of a broken INSERT.
            GetSQL_Insert_TMS_CNBarcodeScanFileLines = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name() & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID for the row whose ID matches the
    ''' object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As IConnectionVars) As String

        GetSQL_Update_TMS_CNBarcodeScanFileLines = ""

        Try

            With typTMS_CNBarcodeScanFileLines

                ' Same empty-Barcode rule as the insert builder. The empty string returned here is
                ' what UpdateTMS_CNBarcodeScanFileLines then hands to ExecSQL.
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Update_TMS_CNBarcodeScanFileLines
                End If

                GetSQL_Update_TMS_CNBarcodeScanFileLines += " UPDATE [TMS_CNBarcodeScanFileLines] "
                GetSQL_Update_TMS_CNBarcodeScanFileLines += " SET "
                GetSQL_Update_TMS_CNBarcodeScanFileLines += "  [CNBarcodeScanFileID] = " & .CNBarcodeScanFileID
                GetSQL_Update_TMS_CNBarcodeScanFileLines += ", [TrackingID] = " & .TrackingID
                GetSQL_Update_TMS_CNBarcodeScanFileLines += ", [CNItemDetailID] = " & .CNItemDetailID
                GetSQL_Update_TMS_CNBarcodeScanFileLines += ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                GetSQL_Update_TMS_CNBarcodeScanFileLines += ", [Scanned] = " & .Scanned
                GetSQL_Update_TMS_CNBarcodeScanFileLines += " WHERE "
                GetSQL_Update_TMS_CNBarcodeScanFileLines += " [ID] "
                GetSQL_Update_TMS_CNBarcodeScanFileLines += " = "
                ' With ID 42 the statement ends " WHERE  [ID]  = 42".
                GetSQL_Update_TMS_CNBarcodeScanFileLines &= .ID

            End With

        Catch exp As Exception

            GetSQL_Update_TMS_CNBarcodeScanFileLines = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name() & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' No field is checked, so an object left at default values yields "[ID] = 0". No wrapper in
    ''' this class executes the result, so callers must run it themselves.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As IConnectionVars) As String

        GetSQL_Delete_TMS_CNBarcodeScanFileLines = ""

        Try

            GetSQL_Delete_TMS_CNBarcodeScanFileLines += " DELETE [TMS_CNBarcodeScanFileLines] "
            GetSQL_Delete_TMS_CNBarcodeScanFileLines += " WHERE "
            GetSQL_Delete_TMS_CNBarcodeScanFileLines += " [ID] = " & typTMS_CNBarcodeScanFileLines.ID

        Catch exp As Exception

            GetSQL_Delete_TMS_CNBarcodeScanFileLines = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name() & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must carry its own leading
    ''' space and keyword, such as " WHERE ...". An empty condition selects every row. The selected
    ''' column names are the ones Populate reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNBarcodeScanFileLines(ByVal sCondition As String,
                                               ByVal typConnection As IConnectionVars) As String

        GetSQL_TMS_CNBarcodeScanFileLines = ""

        Try

            GetSQL_TMS_CNBarcodeScanFileLines += " SELECT "
            GetSQL_TMS_CNBarcodeScanFileLines += "  [ID] "
            GetSQL_TMS_CNBarcodeScanFileLines += ", [CNBarcodeScanFileID] "
            GetSQL_TMS_CNBarcodeScanFileLines += ", [TrackingID] "
            GetSQL_TMS_CNBarcodeScanFileLines += ", [CNItemDetailID] "
            GetSQL_TMS_CNBarcodeScanFileLines += ", [Barcode] "
            GetSQL_TMS_CNBarcodeScanFileLines += ", [Scanned] "
            GetSQL_TMS_CNBarcodeScanFileLines += " FROM [TMS_CNBarcodeScanFileLines] "
            GetSQL_TMS_CNBarcodeScanFileLines += sCondition

        Catch exp As Exception

            GetSQL_TMS_CNBarcodeScanFileLines = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name() & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Concatenates one INSERT per child line of the parent file. The parent's ID must already be
    ''' set, because it is copied into each line. An empty collection, or lines with empty barcodes,
    ''' produce an empty string.
    ''' </summary>
    Public Shared Function GetSQL_InsertLines(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile, ByVal typConnection As IConnectionVars) As String

        GetSQL_InsertLines = ""

        Try

            With typCNBarcodeScanFile

                For i As Integer = 0 To .CNBarcodeScanFileLines.Count - 1
                    ' This writes into the caller's line objects, so they keep the parent ID even
                    ' if the batch is never executed.
                    .CNBarcodeScanFileLines(i).CNBarcodeScanFileID = .ID
                    ' No separator is added between statements. Each INSERT starts with a space
                    ' and ends with " ) ", which keeps consecutive statements apart.
                    GetSQL_InsertLines += GetSQL_Insert_TMS_CNBarcodeScanFileLines(.CNBarcodeScanFileLines(i), typConnection)
                Next

            End With

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)
            ' Any exception discards the statements built so far and returns "", unlike the
            ' single-row builders, which return the LogCriticalError call.
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Turns the ID into a clause and defers to the string overload. For example, 42 becomes "
    ''' WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetTMS_CNBarcodeScanFileLines(ByVal lTMS_CNBarcodeScanFileLinesID As Long,
                                           ByVal typConnection As IConnectionVars) As cls_TMS_CNBarcodeScanFileLines

        GetTMS_CNBarcodeScanFileLines = New cls_TMS_CNBarcodeScanFileLines

        Try

            GetTMS_CNBarcodeScanFileLines = GetTMS_CNBarcodeScanFileLines(" WHERE [ID] = " & lTMS_CNBarcodeScanFileLinesID, typConnection)

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Only row 0 of the result is read. When the clause matches several rows, the rest are
    ''' ignored, and which row comes first depends on the clause.
    ''' </summary>
    Public Shared Function GetTMS_CNBarcodeScanFileLines(ByVal sSearchClause As String,
                                           ByVal typConnection As IConnectionVars) As cls_TMS_CNBarcodeScanFileLines

        GetTMS_CNBarcodeScanFileLines = New cls_TMS_CNBarcodeScanFileLines

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_CNBarcodeScanFileLines(sSearchClause, typConnection)

            GetTMS_CNBarcodeScanFileLines = Populate_TMS_CNBarcodeScanFileLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch exp As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), exp, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
