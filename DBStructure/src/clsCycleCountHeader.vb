' Writes a cycle count header and its product lines inside one database transaction. Both public
' entry points go through Save. Insert forces the count active and takes the new identity as the
' header ID, while update rewrites the header row by its ID. Save then calls SaveLines, which
' deletes all stored lines for that header and inserts one row per line, so lines are replaced
' rather than merged. A failure at any step rolls the whole transaction back, so the header and
' its lines are stored together or not at all.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Generated cycle counts ([WMS_CycleCountHeader]) and the products each counts ([WMS_CycleCountLine]).
''' </summary>
Public Class clsCycleCountHeader

    Private Shared Function GetParameters(ByVal typHeader As cls_WMS_CycleCountHeader) As Hashtable
        ' The time part of CountDate is dropped with .Date, and the two flag enums are stored as
        ' their integer values.
        Return New Hashtable From {{"@CountDate", typHeader.CountDate.Date}, {"@WarehouseID", typHeader.WarehouseID}, {"@PrincipalID", typHeader.PrincipalID},
                                   {"@UngradedOnlyFlag", CInt(typHeader.UngradedOnlyFlag)}, {"@Active", CInt(typHeader.Active)}}
    End Function

    ' The header's lines, in the open transaction: written afresh.
    Private Shared Function SaveLines(ByVal typHeader As cls_WMS_CycleCountHeader, ByVal typConnection As IConnectionVars) As Boolean
        ' Deleting first means lines removed from the list are gone after the save. This runs in
        ' Save's transaction, so a later failure restores the old lines.
        If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [WMS_CycleCountLine] WHERE [CycleCountHeaderID] = @ID", New Hashtable From {{"@ID", typHeader.ID}}) Then Return False
        ' A Nothing list leaves the header with no lines and still counts as success.
        If typHeader.CycleCountLines Is Nothing Then Return True
        For Each typLine As cls_WMS_CycleCountLine In typHeader.CycleCountLines
            If Not typConnection.dbcConnector.ExecTransaction("INSERT INTO [WMS_CycleCountLine] ([CycleCountHeaderID], [PrincipalID], [ProductID]) VALUES (@ID, @PrincipalID, @ProductID)",
                                                              New Hashtable From {{"@ID", typHeader.ID}, {"@PrincipalID", typLine.PrincipalID}, {"@ProductID", typLine.ProductID}}) Then Return False
        Next
        Return True
    End Function

    Private Shared Function Save(ByVal typHeader As cls_WMS_CycleCountHeader, ByVal bInsert As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim htParameters As Hashtable = GetParameters(typHeader)
            If bInsert Then
                bOK = typConnection.dbcConnector.ExecTransaction("INSERT INTO [WMS_CycleCountHeader] ([CountDate], [WarehouseID], [PrincipalID], [UngradedOnlyFlag], [Active]) " &
                                                                 " VALUES (@CountDate, @WarehouseID, @PrincipalID, @UngradedOnlyFlag, @Active)", htParameters)
                ' The identity is read right after the insert and before SaveLines, which uses
                ' typHeader.ID as each line's header key.
                If bOK Then typHeader.ID = typConnection.dbcConnector.Identity
            Else
                htParameters("@ID") = typHeader.ID
                bOK = typConnection.dbcConnector.ExecTransaction("UPDATE [WMS_CycleCountHeader] SET [CountDate] = @CountDate, [WarehouseID] = @WarehouseID, [PrincipalID] = @PrincipalID, " &
                                                                 " [UngradedOnlyFlag] = @UngradedOnlyFlag, [Active] = @Active WHERE [ID] = @ID", htParameters)
            End If
            ' Lines are written only when the header write succeeded.
            If bOK Then bOK = SaveLines(typHeader, typConnection)
            If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
            ' Failures of the header, the lines or the commit all arrive here.
            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                ' An error is reported only when the connector holds an exception, so a failure
                ' without one returns False silently.
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' An exception also rolls back, so nothing from this call stays stored.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function

    ''' <summary>Inserts the count (active) with its lines and takes its new ID. False on a failure.</summary>
    Public Shared Function InsertWMS_CycleCountHeader(ByVal typHeader As cls_WMS_CycleCountHeader, ByVal typConnection As IConnectionVars) As Boolean
        ' Any Active value the caller set is replaced with Yes.
        typHeader.Active = YesNoType.Yes
        Return Save(typHeader, True, typConnection)
    End Function

    ''' <summary>Saves the count's header and writes its lines afresh. False on a failure.</summary>
    Public Shared Function UpdateWMS_CycleCountHeader(ByVal typHeader As cls_WMS_CycleCountHeader, ByVal typConnection As IConnectionVars) As Boolean
        Return Save(typHeader, False, typConnection)
    End Function

End Class
