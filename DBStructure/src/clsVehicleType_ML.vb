' Builds and runs SQL for the per-language rows of a vehicle type. Each row is keyed by the
' vehicle type's ID and the handler's current language ID. The GetSQL builders return a statement
' string that callers run through dbcConnector. Update_TMS_VehicleType_ML is the save path: it
' calls IsExist_TMS_VehicleType_ML, which runs the SELECT builder with an ID and language
' condition, then picks the UPDATE or INSERT builder. If a builder throws, it returns an EXEC
' LogCriticalError statement naming the failing method in place of the intended SQL, so the caller
' still runs that string.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Public Class clsVehicleType_ML

#Region "SQL Statements"

    ''' <summary>
    ''' Text fields go through Str2SQL, while the ID is appended as a raw number. LanguageID is
    ''' taken from the handler's current language, not from the entity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_VehicleType_ML(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_VehicleType
                sSQL = " INSERT INTO [TMS_VehicleType_ML] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Code] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [VehicleTypeID] "
                sSQL = sSQL & ", [LanguageID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & .ID
                sSQL = sSQL & ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' The returned statement is replaced, not left empty. A caller that runs it therefore
            ' executes the LogCriticalError call with this method's name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites Code and Description for the current language only. VehicleTypeID is set to the
    ''' value it is already matched on, so the key does not change.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_VehicleType_ML(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_VehicleType
                sSQL = " UPDATE [TMS_VehicleType_ML] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [VehicleTypeID] = " & .ID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [VehicleTypeID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
                ' Without this language filter, every translation of the vehicle type would be
                ' overwritten with the current language's text.
                sSQL = sSQL & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_TMS_VehicleType_ML(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_VehicleType_ML] "
            sSQL = sSQL & " WHERE "
            ' There is no LanguageID condition, so the rows for every language of this vehicle
            ' type are removed.
            sSQL = sSQL & " [VehicleTypeID] = " & typTMS_VehicleType.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause. It must start with its own WHERE, or
    ''' be empty to select all rows.
    ''' </summary>
    Public Shared Function GetSQL_TMS_VehicleType_ML(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Code] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [VehicleTypeID] "
            sSQL = sSQL & ", [LanguageID] "
            sSQL = sSQL & " FROM [TMS_VehicleType_ML] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Function"
    ''' <summary>
    ''' Acts as an upsert for the current language. If IsExist finds a row, an UPDATE is built;
    ''' otherwise an INSERT is built. It returns True only when ExecTransaction succeeds.
    ''' </summary>
    Public Shared Function Update_TMS_VehicleType_ML(ByVal typTMS_VehicleType As cls_TMS_VehicleType, ByVal typConnection As IConnectionVars) As Boolean
        Dim bStatus As Boolean = False
        Try
            Dim sSQL As String = ""
            If IsExist_TMS_VehicleType_ML(typTMS_VehicleType.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then
                sSQL = GetSQL_Update_TMS_VehicleType_ML(typTMS_VehicleType, typConnection)
            Else
                sSQL = GetSQL_Insert_TMS_VehicleType_ML(typTMS_VehicleType, typConnection)
            End If
            If typConnection.dbcConnector.ExecTransaction(sSQL) = True Then
                bStatus = True
            Else
                ' A failed execution is reported through the connector's stored exception, and
                ' bStatus stays False.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bStatus
    End Function

    ''' <summary>
    ''' Returns True only when the SELECT returns at least one row for this ID and language. An
    ''' error while reading is reported and counted as not existing. Because of that, Update will
    ''' then try an INSERT.
    ''' </summary>
    Public Shared Function IsExist_TMS_VehicleType_ML(ByVal lVehicleTypeID As Long, ByVal iLanguageID As Integer, ByVal typConnection As IConnectionVars) As Boolean
        Dim bStatus As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_VehicleType_ML(" WHERE [VehicleTypeID] = " & lVehicleTypeID & " AND [LanguageID] = " & iLanguageID, typConnection)
            Dim oDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returns three states. True means no rows, so the result is False.
            ' False means rows were found, so the result is True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(oDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    bStatus = False
                Case TrueFalseErrorType.True
                    bStatus = False
                Case TrueFalseErrorType.False
                    bStatus = True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bStatus
    End Function
#End Region

End Class
