''' <summary>
''' Moves WMS_CycleCountDays rows between the database and cls_WMS_CycleCountDays entities.
''' Populate_WMS_CycleCountDays copies one row's columns into a new entity, and the GetSQL_
''' functions build SELECT, INSERT, UPDATE and DELETE text by concatenating the entity's values.
''' SaveCycleCountDays walks a setup's CycleCountDays, choosing UPDATE for an entity with a positive
''' ID and INSERT otherwise, and runs each statement in its own ExecTransaction call. It stops at
''' the first failure. Exceptions are reported to the connection's error handler, and the function
''' then returns an empty string, False or a partly filled entity instead of throwing.
''' </summary>
Public Class clsCycleCountDays

    Public Shared Function Populate_WMS_CycleCountDays(ByVal rowCountDays As DataRowView, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_CycleCountDays

        ' The entity is created before the Try, so it is still returned when a column read fails;
        ' fields after the failing one keep their defaults.
        Dim typWMS_CycleCountDays As New LANTAVIA.Entities.cls_WMS_CycleCountDays

        Try

            With rowCountDays

                ' The columns are read by name; a missing column throws here and lands in the
                ' Catch.
                typWMS_CycleCountDays.ID = .Item("ID")
                typWMS_CycleCountDays.WarehouseID = .Item("WarehouseID")
                typWMS_CycleCountDays.PrincipalID = .Item("PrincipalID")
                typWMS_CycleCountDays.MondayFlag = .Item("MondayFlag")
                typWMS_CycleCountDays.TuesdayFlag = .Item("TuesdayFlag")
                typWMS_CycleCountDays.WednesdayFlag = .Item("WednesdayFlag")
                typWMS_CycleCountDays.ThursdayFlag = .Item("ThursdayFlag")
                typWMS_CycleCountDays.FridayFlag = .Item("FridayFlag")
                typWMS_CycleCountDays.SaturdayFlag = .Item("SaturdayFlag")
                typWMS_CycleCountDays.SundayFlag = .Item("SundayFlag")

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWMS_CycleCountDays

    End Function

    Public Shared Function SaveCycleCountDays(ByVal typCycleCountSetup As LANTAVIA.Entities.cls_WMS_CycleCountSetup, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' This starts True, so an empty CycleCountDays collection returns True and nothing is
        ' written.
        Dim bReturn As Boolean = True
        Dim sSQL As String

        Try

            sSQL = ""

            For Each cycleCountDay In typCycleCountSetup.CycleCountDays

                ' A positive ID means the row is updated by key; zero or negative means it is
                ' inserted. For example, ID 0 builds an INSERT, while ID 7 builds an UPDATE ending
                ' in WHERE [ID] = 7.
                If cycleCountDay.ID > 0 Then
                    sSQL = GetSQL_Update_WMS_CycleCountDays(cycleCountDay, typConnection)
                Else
                    sSQL = GetSQL_Insert_WMS_CycleCountDays(cycleCountDay, typConnection)
                End If

                ' Each day row goes through a separate ExecTransaction call. The first False ends
                ' the loop and is returned, and later rows are not attempted.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bReturn = False Then
                    Exit For
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' An exception during the loop makes the whole save report False, even if some rows
            ' were already executed.
            bReturn = False
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the INSERT sets only the warehouse, the principal and
    ''' the seven weekday flags.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_CycleCountDays(ByVal typWMS_CycleCountDays As LANTAVIA.Entities.cls_WMS_CycleCountDays, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_CycleCountDays
                sSQL = " INSERT INTO [WMS_CycleCountDays] "
                sSQL += " ( "
                sSQL += "  [WarehouseID] "
                sSQL += ", [PrincipalID] "
                sSQL += ", [MondayFlag] "
                sSQL += ", [TuesdayFlag] "
                sSQL += ", [WednesdayFlag] "
                sSQL += ", [ThursdayFlag] "
                sSQL += ", [FridayFlag] "
                sSQL += ", [SaturdayFlag] "
                sSQL += ", [SundayFlag] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .WarehouseID
                sSQL += ", " & .PrincipalID
                ' CInt turns each flag into a number for the SQL text; for a Boolean flag, VB
                ' gives -1 for True and 0 for False.
                sSQL += ", " & CInt(.MondayFlag)
                sSQL += ", " & CInt(.TuesdayFlag)
                sSQL += ", " & CInt(.WednesdayFlag)
                sSQL += ", " & CInt(.ThursdayFlag)
                sSQL += ", " & CInt(.FridayFlag)
                sSQL += ", " & CInt(.SaturdayFlag)
                sSQL += ", " & CInt(.SundayFlag)
                sSQL += " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' All columns, including WarehouseID and PrincipalID, are rewritten, and the row is found only
    ''' by ID; for example, ID 7 ends the text with WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_CycleCountDays(ByVal typWMS_CycleCountDays As LANTAVIA.Entities.cls_WMS_CycleCountDays, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_CycleCountDays
                sSQL = " UPDATE [WMS_CycleCountDays] "
                sSQL += " SET "
                sSQL += "  [WarehouseID] = " & .WarehouseID
                sSQL += ", [PrincipalID] = " & .PrincipalID
                sSQL += ", [MondayFlag] = " & CInt(.MondayFlag)
                sSQL += ", [TuesdayFlag] = " & CInt(.TuesdayFlag)
                sSQL += ", [WednesdayFlag] = " & CInt(.WednesdayFlag)
                sSQL += ", [ThursdayFlag] = " & CInt(.ThursdayFlag)
                sSQL += ", [FridayFlag] = " & CInt(.FridayFlag)
                sSQL += ", [SaturdayFlag] = " & CInt(.SaturdayFlag)
                sSQL += ", [SundayFlag] = " & CInt(.SundayFlag)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The row is removed by ID alone. SaveCycleCountDays never calls this, so removing a day row
    ''' needs a separate call.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_CycleCountDays(ByVal typWMS_CycleCountDays As LANTAVIA.Entities.cls_WMS_CycleCountDays, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [WMS_CycleCountDays] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typWMS_CycleCountDays.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause, which ends with a space, so it must
    ''' carry its own keyword, for example "WHERE WarehouseID = 3". The empty default selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_CycleCountDays(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [WarehouseID] "
            sSQL += ", [PrincipalID] "
            sSQL += ", [MondayFlag] "
            sSQL += ", [TuesdayFlag] "
            sSQL += ", [WednesdayFlag] "
            sSQL += ", [ThursdayFlag] "
            sSQL += ", [FridayFlag] "
            sSQL += ", [SaturdayFlag] "
            sSQL += ", [SundayFlag] "
            sSQL += " FROM [WMS_CycleCountDays] "
            sSQL += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

End Class
