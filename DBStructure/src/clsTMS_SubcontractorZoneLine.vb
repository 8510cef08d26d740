' Maps rows of the TMS_SubcontractorZoneLine table to and from cls_TMS_SubcontractorZoneLine
' objects through shared functions that build SQL text and hand it to typConnection.dbcConnector.
' Reads go through GetTMS_SubcontractorZoneLine or Populate_TMS_SubcontractorZoneLines. Each
' builds its SELECT with GetSQL_TMS_SubcontractorZoneLine, fetches it with GetDataSet, and copies
' each row into a new object with Populate_TMS_SubcontractorZoneLine. Writes build INSERT or
' UPDATE text with the GetSQL_ helpers and run it with ExecSQL. Each Catch routes errors to
' typConnection.chlHandler.Err_Handler with the method name instead of rethrowing, so callers get
' a default object, False or fallback SQL text rather than an exception.
Imports System.Data.SqlClient
Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsTMS_SubcontractorZoneLine


    ''' <summary>
    ''' Copies row lRow of the first table into a new object, so lRow must be a valid row index
    ''' there. The object is returned whatever the outcome: on vbFalse, vbError or an exception the
    ''' caller gets a default instance, never Nothing.
    ''' </summary>
    Public Shared Function Populate_TMS_SubcontractorZoneLine(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_SubcontractorZoneLine

        Dim dtrDatarow As DataRow
        Dim typTMS_SubcontractorZoneLine As New cls_TMS_SubcontractorZoneLine

        Try

            ' DatasetIsEmpty gives a three-way result, and only the vbTrue branch reads the row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case LANTAVIA.Enums.TrueFalseErrorType.vbTrue
                    'ID,SubcontractorZoneID,PostCodeID,DepotCode=1,InsertBy,InsertDate,UpdateBy,UpdateDate

                    dtrDatarow = dtsDataset.Tables(0).Rows(lRow)

                    ' These three fields are assigned straight from the row with implicit
                    ' conversion, so a null in any of them throws; the Catch below reports it and
                    ' the fields after it stay unset.
                    typTMS_SubcontractorZoneLine.ID = dtrDatarow("ID")
                    typTMS_SubcontractorZoneLine.SubcontractorZoneID = dtrDatarow("SubcontractorZoneID")
                    typTMS_SubcontractorZoneLine.PostCodeID = dtrDatarow("PostCodeID")

                    ' DepotCode goes through ToString, so a null there is turned into text instead
                    ' of failing a conversion.
                    typTMS_SubcontractorZoneLine.DepotCode = dtrDatarow("DepotCode").ToString

                    dtrDatarow = Nothing

                Case LANTAVIA.Enums.TrueFalseErrorType.vbFalse
                    'Select successful but retrieved no rows (EOF)

                Case LANTAVIA.Enums.TrueFalseErrorType.vbError

                ' The connector's stored exception is reported, since nothing was thrown here to
                ' catch.
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select

        Catch exMyException As Exception
            'General Windows Error
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

        Return typTMS_SubcontractorZoneLine

    End Function

    ''' <summary>
    ''' Reloads typSubZone.Lines with every row whose SubcontractorZoneID equals typSubZone.ID and
    ''' returns the same instance, changed in place.
    ''' </summary>
    Public Shared Function Populate_TMS_SubcontractorZoneLines(ByVal typSubZone As cls_TMS_SubcontractorZone, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_SubcontractorZone

        Dim typTMS_SubcontractorZoneLine As New cls_TMS_SubcontractorZoneLine

        Try

            Dim sSQL As String = ""
            ' Example: a zone with ID 3 gives " WHERE SubcontractorZoneID = 3", which
            ' GetSQL_TMS_SubcontractorZoneLine appends after its FROM clause.
            Dim sSearch As String = " WHERE SubcontractorZoneID = " & typSubZone.ID
            Dim dtsDataSet As DataSet
            Dim lIndex As Integer

            ' Cleared before querying so repeated calls do not duplicate lines; if the query then
            ' fails, the zone keeps an empty Lines list.
            typSubZone.Lines.Clear()

            sSQL = GetSQL_TMS_SubcontractorZoneLine(sSearch, typConnection)

            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            lIndex = 0
            ' lIndex follows the loop position so Populate_TMS_SubcontractorZoneLine reads
            ' Rows(lIndex) from the same dataset; three rows give indexes 0, 1 and 2, in the
            ' dataset's order.
            For Each dtrDatarow As DataRow In dtsDataSet.Tables(0).Rows
                typTMS_SubcontractorZoneLine = Populate_TMS_SubcontractorZoneLine(dtsDataSet, typConnection, lIndex)
                typSubZone.Lines.Add(typTMS_SubcontractorZoneLine)
                lIndex += 1
            Next

        Catch exMyException As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

        Return typSubZone

    End Function


    ''' <summary>
    ''' Returns the ExecSQL result; the initial False stands if building or running the statement
    ''' throws.
    ''' </summary>
    Public Shared Function UpdateTMS_SubcontractorZoneLine(ByVal typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        UpdateTMS_SubcontractorZoneLine = False

        Try

            Dim sSQLCommand As String = ""

            'generate sql command
            sSQLCommand = GetSQL_Update_TMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine, typConnection)
            UpdateTMS_SubcontractorZoneLine = typConnection.dbcConnector.ExecSQL(sSQLCommand)

            ' A False from ExecSQL carries no exception of its own, so the connector's stored one
            ' is reported.
            If Not (UpdateTMS_SubcontractorZoneLine) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch exMyException As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as UpdateTMS_SubcontractorZoneLine but with INSERT text, which does not write the
    ''' ID column.
    ''' </summary>
    Public Shared Function InsertTMS_SubcontractorZoneLine(ByVal typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        InsertTMS_SubcontractorZoneLine = False

        Try

            Dim sSQLCommand As String = ""

            'generate sql command
            sSQLCommand = GetSQL_Insert_TMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine, typConnection)
            InsertTMS_SubcontractorZoneLine = typConnection.dbcConnector.ExecSQL(sSQLCommand)

            If Not (InsertTMS_SubcontractorZoneLine) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch exMyException As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_Insert_TMS_SubcontractorZoneLine(ByVal typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Insert_TMS_SubcontractorZoneLine = ""

        Try

            With typTMS_SubcontractorZoneLine

                ' Example: SubcontractorZoneID 5 and PostCodeID 12 yield " INSERT INTO
                ' [TMS_SubcontractorZoneLine]  (   [SubcontractorZoneID] , [PostCodeID] ,
                ' [DepotCode]  )  VALUES  (   5, 12, " followed by the Str2SQL text for DepotCode
                ' and " ) ".
                GetSQL_Insert_TMS_SubcontractorZoneLine = " INSERT INTO [TMS_SubcontractorZoneLine] "
                GetSQL_Insert_TMS_SubcontractorZoneLine &= " ( "
                GetSQL_Insert_TMS_SubcontractorZoneLine &= "  [SubcontractorZoneID] "
                GetSQL_Insert_TMS_SubcontractorZoneLine &= ", [PostCodeID] "
                GetSQL_Insert_TMS_SubcontractorZoneLine &= ", [DepotCode] "
                GetSQL_Insert_TMS_SubcontractorZoneLine &= " ) "
                GetSQL_Insert_TMS_SubcontractorZoneLine &= " VALUES "
                GetSQL_Insert_TMS_SubcontractorZoneLine &= " ( "
                GetSQL_Insert_TMS_SubcontractorZoneLine &= "  " & .SubcontractorZoneID
                GetSQL_Insert_TMS_SubcontractorZoneLine &= ", " & .PostCodeID
                ' Only DepotCode goes through Str2SQL; the two ID values are concatenated as they
                ' are, without quoting.
                GetSQL_Insert_TMS_SubcontractorZoneLine &= ", " & typConnection.dbcConnector.Str2SQL(.DepotCode)
                GetSQL_Insert_TMS_SubcontractorZoneLine &= " ) "

            End With

        Catch exMyException As Exception 'column does not exit
            ' On failure the caller receives a call to LogCriticalError naming this method instead
            ' of a partial statement, so ExecSQL runs that rather than broken SQL.
            GetSQL_Insert_TMS_SubcontractorZoneLine = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites all three data columns of the row matching .ID; an ID of 7
    ''' ends the text with " WHERE  [ID]  = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_SubcontractorZoneLine(ByVal typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Update_TMS_SubcontractorZoneLine = ""

        Try

            With typTMS_SubcontractorZoneLine

                GetSQL_Update_TMS_SubcontractorZoneLine = " UPDATE [TMS_SubcontractorZoneLine] "
                GetSQL_Update_TMS_SubcontractorZoneLine &= " SET "
                GetSQL_Update_TMS_SubcontractorZoneLine &= "  [SubcontractorZoneID] = " & .SubcontractorZoneID
                GetSQL_Update_TMS_SubcontractorZoneLine &= ", [PostCodeID] = " & .PostCodeID
                GetSQL_Update_TMS_SubcontractorZoneLine &= ", [DepotCode] = " & typConnection.dbcConnector.Str2SQL(.DepotCode)
                GetSQL_Update_TMS_SubcontractorZoneLine &= " WHERE "
                GetSQL_Update_TMS_SubcontractorZoneLine &= " [ID] "
                GetSQL_Update_TMS_SubcontractorZoneLine &= " = "
                GetSQL_Update_TMS_SubcontractorZoneLine &= .ID

            End With

        Catch exMyException As Exception 'column does not exit
            ' Same fallback as the INSERT builder, so a failed build still yields executable text
            ' naming this method.
            GetSQL_Update_TMS_SubcontractorZoneLine = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by the object's ID alone; no other field of the object is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_SubcontractorZoneLine(ByVal typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Delete_TMS_SubcontractorZoneLine = ""

        Try

            GetSQL_Delete_TMS_SubcontractorZoneLine = " DELETE [TMS_SubcontractorZoneLine] "
            GetSQL_Delete_TMS_SubcontractorZoneLine &= " WHERE "
            GetSQL_Delete_TMS_SubcontractorZoneLine &= " [ID] = " & typTMS_SubcontractorZoneLine.ID

        Catch exMyException As Exception
            GetSQL_Delete_TMS_SubcontractorZoneLine = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This overload puts sSearchClause right after the WHERE it adds, so the clause must not start
    ''' with WHERE, unlike the condition GetSQL_TMS_SubcontractorZoneLine takes.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_SubcontractorZoneLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Delete_TMS_SubcontractorZoneLine = ""

        Try

            GetSQL_Delete_TMS_SubcontractorZoneLine = " DELETE [TMS_SubcontractorZoneLine] "
            GetSQL_Delete_TMS_SubcontractorZoneLine &= " WHERE "
            GetSQL_Delete_TMS_SubcontractorZoneLine &= sSearchClause

        Catch exMyException As Exception
            GetSQL_Delete_TMS_SubcontractorZoneLine = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the SELECT of the four mapped columns. sCondition is appended unchanged after FROM,
    ''' so it must carry its own WHERE, as every caller here passes " WHERE ...".
    ''' </summary>
    Public Shared Function GetSQL_TMS_SubcontractorZoneLine(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_TMS_SubcontractorZoneLine = ""

        Try

            Dim sSQLCommand As String = ""

            sSQLCommand = " SELECT "
            sSQLCommand &= "  TMS_SubcontractorZoneLine.[ID] "
            sSQLCommand &= ", TMS_SubcontractorZoneLine.[SubcontractorZoneID] "
            sSQLCommand &= ", TMS_SubcontractorZoneLine.[PostCodeID] "
            sSQLCommand &= ", TMS_SubcontractorZoneLine.[DepotCode] "
            sSQLCommand &= " FROM [TMS_SubcontractorZoneLine] "

            sSQLCommand &= sCondition

            Return sSQLCommand

        Catch exMyException As Exception 'column does not exit
            ' The success path returns early, so this assignment only takes effect after an
            ' exception.
            GetSQL_TMS_SubcontractorZoneLine = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Looks up one line by ID through the string overload; 42 becomes the condition " WHERE [ID] =
    ''' 42".
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorZoneLine(ByVal lTMS_SubcontractorZoneLineID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_SubcontractorZoneLine

        ' Fallback result, kept only when the call below throws.
        GetTMS_SubcontractorZoneLine = New cls_TMS_SubcontractorZoneLine

        Try

            Return GetTMS_SubcontractorZoneLine(" WHERE [ID] = " & lTMS_SubcontractorZoneLineID, typConnection)

        Catch exMyException As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetTMS_SubcontractorZoneLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_SubcontractorZoneLine

        GetTMS_SubcontractorZoneLine = New cls_TMS_SubcontractorZoneLine

        Try

            Dim sSQLCommand As String = ""

            sSQLCommand = GetSQL_TMS_SubcontractorZoneLine(sSearchClause, typConnection)
            ' Only row 0 is read, so when several rows match, the first in the dataset's order is
            ' returned; with no match, the default object built by
            ' Populate_TMS_SubcontractorZoneLine comes back.
            GetTMS_SubcontractorZoneLine = Populate_TMS_SubcontractorZoneLine(typConnection.dbcConnector.GetDataSet(sSQLCommand), typConnection, 0)

        Catch exMyException As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, exMyException, MsgBoxStyle.Critical)
        End Try

    End Function


End Class
