' Maps rows of the WMS_ConsolChargeSummary table to cls_WMS_ConsolChargeSummary objects and back.
' Reading starts from a DataView supplied by the caller, and Populate copies one position of that
' view into a new object. Writing goes through the GetSQL_ builders, whose text Update and Insert
' pass to the connector's ExecSQL. Every method is Shared and keeps no state; the connector and
' the error handler both come from the IConnectionVars argument. Each method catches its own
' exceptions and passes them to chlHandler.Err_Handler, so callers see a default object, False or
' the LogCriticalError fallback text rather than an exception.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities

Public Class clsWMSConsolChargeSummary
    ''' <summary>
    ''' A DataView indexes in its own sorted and filtered order, so iRow counts positions within the
    ''' view, not within the underlying table. A missing view or table is reported with the
    ''' connector's last exception. An iRow at or beyond Count, for example 3 when Count is 3,
    ''' quietly returns the default object.
    ''' </summary>
    Public Shared Function Populate_WMS_ConsolChargeSummary(dtvView As DataView, typConnection As IConnectionVars, Optional iRow As Integer = 0) As cls_WMS_ConsolChargeSummary
        Dim typWMS_ConsolChargeSummary As New cls_WMS_ConsolChargeSummary

        Try
            Dim dtrDatarow As DataRowView

            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf dtvView.Count > iRow Then
                dtrDatarow = dtvView(iRow)

                With dtrDatarow
                    typWMS_ConsolChargeSummary.ID = CLng(.Item("ID"))
                    typWMS_ConsolChargeSummary.ChargeTypeID = CLng(.Item("ChargeTypeID"))
                    typWMS_ConsolChargeSummary.ProductGroupID = CLng(.Item("ProductGroupID"))
                    typWMS_ConsolChargeSummary.ChargeQuantity = CDbl(.Item("ChargeQuantity"))
                    typWMS_ConsolChargeSummary.UOMID = CLng(.Item("UOMID"))
                    typWMS_ConsolChargeSummary.ChargeZoneID = CLng(.Item("ChargeZoneID"))
                    typWMS_ConsolChargeSummary.LineTotal = CDbl(.Item("LineTotal"))
                    typWMS_ConsolChargeSummary.ConsolChargeID = CLng(.Item("ConsolChargeID"))
                    ' ChargeDate is the only column checked for DBNull; when it is null the
                    ' property keeps its default. A DBNull in any other column makes its
                    ' conversion throw, and the Catch then returns the object partly filled.
                    If Not IsDBNull(.Item("ChargeDate")) Then typWMS_ConsolChargeSummary.ChargeDate = CDate(.Item("ChargeDate"))
                    typWMS_ConsolChargeSummary.ChargeRate = CDbl(.Item("ChargeRate"))
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_ConsolChargeSummary
    End Function

    ''' <summary>
    ''' Runs the UPDATE built below with ExecSQL, reports a False result with the connector's last
    ''' exception and returns that result.
    ''' </summary>
    Public Shared Function UpdateWMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, typConnection As IConnectionVars) As Boolean
        Dim bolReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_WMS_ConsolChargeSummary(typWMS_ConsolChargeSummary, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bolReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn
    End Function

    ''' <summary>
    ''' Follows the same flow as the update: ExecSQL, a report on False, then the result. If
    ''' building failed, the fallback string from the builder is what gets executed.
    ''' </summary>
    Public Shared Function InsertWMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, typConnection As IConnectionVars) As Boolean
        Dim bolReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_WMS_ConsolChargeSummary(typWMS_ConsolChargeSummary, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bolReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn
    End Function

    ''' <summary>
    ''' Numeric values are concatenated directly as literals, while ChargeDate goes through the
    ''' connector's Date2SQL, so how the date is written is up to the connector. ID is left out of
    ''' the column list, so the object's ID is not written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_ConsolChargeSummary
                sSQL = " INSERT INTO [WMS_ConsolChargeSummary] "
                sSQL &= " ( "
                sSQL &= "  [ChargeTypeID] "
                sSQL &= ", [ProductGroupID] "
                sSQL &= ", [ChargeQuantity] "
                sSQL &= ", [UOMID] "
                sSQL &= ", [ChargeZoneID] "
                sSQL &= ", [LineTotal] "
                sSQL &= ", [ConsolChargeID] "
                sSQL &= ", [ChargeDate] "
                sSQL &= ", [ChargeRate] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ChargeTypeID
                sSQL &= ", " & .ProductGroupID
                sSQL &= ", " & .ChargeQuantity
                sSQL &= ", " & .UOMID
                sSQL &= ", " & .ChargeZoneID
                sSQL &= ", " & .LineTotal
                sSQL &= ", " & .ConsolChargeID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ChargeDate)
                sSQL &= ", " & .ChargeRate
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives "EXEC LogCriticalError
            ' 'GetSQL_Insert_WMS_ConsolChargeSummary'" instead of an INSERT, and Insert then runs
            ' that call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Writes all nine data columns and matches the row on ID; ChargeDate gets the same Date2SQL
    ''' conversion as in the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWMS_ConsolChargeSummary
                sSQL = " UPDATE [WMS_ConsolChargeSummary] "
                sSQL &= " SET "
                sSQL &= "  [ChargeTypeID] = " & .ChargeTypeID
                sSQL &= ", [ProductGroupID] = " & .ProductGroupID
                sSQL &= ", [ChargeQuantity] = " & .ChargeQuantity
                sSQL &= ", [UOMID] = " & .UOMID
                sSQL &= ", [ChargeZoneID] = " & .ChargeZoneID
                sSQL &= ", [LineTotal] = " & .LineTotal
                sSQL &= ", [ConsolChargeID] = " & .ConsolChargeID
                sSQL &= ", [ChargeDate] = " & typConnection.dbcConnector.Date2SQL(.ChargeDate)
                sSQL &= ", [ChargeRate] = " & .ChargeRate
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder, carrying this method's name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Only returns the DELETE text; nothing in this method executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [WMS_ConsolChargeSummary] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWMS_ConsolChargeSummary.ID
        Catch ex As Exception
            ' Same fallback text, naming this method.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Populate reads every one of these ten columns by name, so a view built from other SQL must
    ''' include them all. sCondition is appended right after FROM and must start with its own space,
    ''' for example " WHERE [ConsolChargeID] = 7 ORDER BY [ChargeDate]".
    ''' </summary>
    Public Shared Function GetSQL_WMS_ConsolChargeSummary(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ChargeTypeID] "
            sSQL &= ", [ProductGroupID] "
            sSQL &= ", [ChargeQuantity] "
            sSQL &= ", [UOMID] "
            sSQL &= ", [ChargeZoneID] "
            sSQL &= ", [LineTotal] "
            sSQL &= ", [ConsolChargeID] "
            sSQL &= ", [ChargeDate] "
            sSQL &= ", [ChargeRate] "
            sSQL &= " FROM [WMS_ConsolChargeSummary] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

End Class
