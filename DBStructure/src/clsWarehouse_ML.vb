' Builds and runs SQL for WMS_Warehouse_ML, which holds a warehouse's text fields per language,
' keyed by WMS_WarehouseID and LanguageID. Every statement takes its language from
' typConnection.chlHandler.Language.CurrentLanguageID, so reads and writes here touch only the
' current language's row. Update_WMS_Warehouse_ML acts as an upsert: IsExist_WMS_Warehouse_ML
' checks for the row, then the update or insert text is built and executed through
' ExecTransaction. Text values pass through the connector's Str2SQL, while numeric IDs are
' concatenated directly. The members are Friend, so only code in the same assembly calls them.
Option Strict On

''' <summary>
''' Holds only shared members and keeps no state between calls.
''' </summary>
Public Class clsWarehouse_ML

#Region "Insert"

    ''' <summary>
    ''' Creates the current language's row for a warehouse and links it through the warehouse's own
    ''' ID. That ID must already be set when this text is built.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_WMS_Warehouse_ML(ByVal typWMS_Warehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_Warehouse
                sSQL = " INSERT INTO [WMS_Warehouse_ML] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [ContactPerson] "
                sSQL &= ", [UserDef1] "
                sSQL &= ", [UserDef2] "
                sSQL &= ", [UserDef3] "
                sSQL &= ", [UserDef4] "
                sSQL &= ", [LanguageID] "
                sSQL &= ", [WMS_WarehouseID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL &= ", " & .ID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' An exception yields an EXEC LogCriticalError statement instead of the insert, and
            ' the caller executes it in the insert's place.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Matches both warehouse and language, so rows in other languages are left unchanged. For
    ''' example, warehouse 15 in language 2 ends with " WHERE [WMS_WarehouseID] = 15 AND
    ''' [LanguageID] = 2". The SET list writes the same two key values back.
    ''' </summary>
    Friend Shared Function GetSQL_Update_WMS_Warehouse_ML(ByVal typWMS_Warehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_Warehouse
                sSQL = " UPDATE [WMS_Warehouse_ML] "
                sSQL &= " SET "
                sSQL &= " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                sSQL &= " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
                sSQL &= " [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson) & ", "
                sSQL &= " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
                sSQL &= " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
                sSQL &= " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
                sSQL &= " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & ", "
                sSQL &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ", "
                sSQL &= " [WMS_WarehouseID] = " & .ID & " "
                sSQL &= " WHERE "
                sSQL &= " [WMS_WarehouseID] "
                sSQL &= " = "
                sSQL &= .ID
                sSQL &= " AND [LanguageID] = "
                sSQL &= typConnection.chlHandler.Language.CurrentLanguageID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region


#Region "SQL"

    ''' <summary>
    ''' sCondition is appended as-is after the FROM clause and needs its own leading space and
    ''' WHERE. IsExist_WMS_Warehouse_ML passes a warehouse-and-language filter through it.
    ''' </summary>
    Friend Shared Function GetSQL_WMS_Warehouse_ML(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [ContactPerson] "
            sSQL &= ", [UserDef1] "
            sSQL &= ", [UserDef2] "
            sSQL &= ", [UserDef3] "
            sSQL &= ", [UserDef4] "
            sSQL &= ", [LanguageID] "
            sSQL &= ", [WMS_WarehouseID] "
            sSQL &= " FROM [WMS_Warehouse_ML] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "Update"

    ''' <summary>
    ''' Returns True only when the chosen statement executes successfully. A failed execute is
    ''' reported through the connector's stored error. The statement runs with no BeginTransaction
    ''' or CommitTransaction in this method.
    ''' </summary>
    Friend Shared Function Update_WMS_Warehouse_ML(ByVal typWMS_Warehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            ' The existence check and both statement builders use the same current language ID, so
            ' the test and the write aim at the same row.
            If IsExist_WMS_Warehouse_ML(typWMS_Warehouse.ID, CInt(typConnection.chlHandler.Language.CurrentLanguageID), typConnection) Then
                sSQL = GetSQL_Update_WMS_Warehouse_ML(typWMS_Warehouse, typConnection)

            Else
                sSQL = GetSQL_Insert_WMS_Warehouse_ML(typWMS_Warehouse, typConnection)

            End If

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Exists"

    ''' <summary>
    ''' Runs a SELECT filtered on warehouse and language and reports whether any row came back. A
    ''' query error is reported and the function then ends with its default value of False.
    ''' </summary>
    Friend Shared Function IsExist_WMS_Warehouse_ML(ByVal lWMS_WarehouseID As Long, ByVal iLanguageID As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bIsExist As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_Warehouse_ML(typConnection, " WHERE [WMS_WarehouseID] = " & lWMS_WarehouseID & " AND [LanguageID] = " & iLanguageID)

            Dim dstReadings As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returns a three-way result. Not empty (False) means the row exists,
            ' so the function returns True. Empty (True) returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstReadings)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    Return True

                Case TrueFalseErrorType.True
                    Return False

                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

End Class
