''' <summary>
''' The share of a manifest's cost that falls on each consignment carried on it
''' (TMS_ManifestConsignmentCost).
''' </summary>
Public Class clsTMS_ManifestConsignmentCost

    ''' <summary>
    ''' The cost row with this ID; a new one (ID 0) when none.
    ''' </summary>
    Public Shared Function GetTMS_ManifestConsignmentCost(ByVal lID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ManifestConsignmentCost
        ' Callers get this object back even when the read fails or finds no row, so a failed read
        ' looks the same as a missing row.
        Dim typCost As New cls_TMS_ManifestConsignmentCost
        Try
            Dim dtsCost As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [TMS_ManifestConsignmentCost] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lID}})
            ' DatasetIsEmpty has three results: Error reports the connector's exception, True (no
            ' row) leaves the new object untouched, and False reads the first row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCost)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim drwCost As DataRow = dtsCost.Tables(0).Rows(0)
                    ' Text turns a missing column or a DB null into an empty string, so the Val
                    ' calls below give 0 for it; for example, a null Cost becomes "" and then 0.
                    Dim Text = Function(sColumn As String) If(drwCost.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(drwCost(sColumn)), drwCost(sColumn).ToString, "")
                    With typCost
                        .ID = Val(Text("ID"))
                        .ManifestID = Val(Text("ManifestID"))
                        .ConsignmentID = Val(Text("ConsignmentID"))
                        .Cost = Val(Text("Cost"))
                        .Override = Val(Text("Override"))
                        .ManifestRevenue = Val(Text("ManifestRevenue"))
                        ' DateUpdated is set only when the column holds a value, so otherwise it
                        ' keeps the type's default; CDate converts the raw field, not the text
                        ' copy.
                        If Text("DateUpdated") <> "" Then .DateUpdated = CDate(drwCost("DateUpdated"))
                    End With
            End Select
        Catch ex As Exception
            ' An exception, such as a failed CDate, is reported here, and the partly filled object
            ' is still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCost
    End Function

    ''' <summary>
    ''' Adds the cost row, which takes its new ID; with bWithinTxn in the caller's open transaction.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestConsignmentCost(ByVal typCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' DateUpdated takes the server's GetDate() instead of a value from typCost; @ID is passed
        ' by Execute but this statement does not use it.
        Dim bOK As Boolean = Execute("INSERT INTO [TMS_ManifestConsignmentCost] ([ManifestID], [ConsignmentID], [Cost], [Override], [ManifestRevenue], [DateUpdated]) " &
                                     "VALUES (@ManifestID, @ConsignmentID, @Cost, @Override, @ManifestRevenue, GetDate())", typCost, typConnection, bWithinTxn)
        ' Identity reads the ID the insert generated; it is read only on success, so a failed
        ' insert leaves the object's ID unchanged.
        If bOK Then typCost.ID = typConnection.dbcConnector.Identity()
        Return bOK
    End Function

    ''' <summary>
    ''' Rewrites the cost row; with bWithinTxn in the caller's open transaction.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestConsignmentCost(ByVal typCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Every column except ID is overwritten from typCost, and DateUpdated is reset to server
        ' time.
        Return Execute("UPDATE [TMS_ManifestConsignmentCost] SET [ManifestID] = @ManifestID, [ConsignmentID] = @ConsignmentID, [Cost] = @Cost, [Override] = @Override" &
                       ", [ManifestRevenue] = @ManifestRevenue, [DateUpdated] = GetDate() WHERE [ID] = @ID", typCost, typConnection, bWithinTxn)
    End Function

    Private Shared Function Execute(ByVal sSQL As String, ByVal typCost As cls_TMS_ManifestConsignmentCost, ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
        Try
            ' One parameter table serves both the insert and the update.
            Dim htParameters As New Hashtable From {{"@ID", typCost.ID}, {"@ManifestID", typCost.ManifestID}, {"@ConsignmentID", typCost.ConsignmentID}, {"@Cost", typCost.Cost},
                                                   {"@Override", typCost.Override}, {"@ManifestRevenue", typCost.ManifestRevenue}}
            ' With bWithinTxn, ExecTransaction joins the caller's open transaction; otherwise
            ' ExecSQL runs the statement on its own.
            Dim bOK As Boolean = If(bWithinTxn, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
            ' The connector's error is reported here, so callers only need to check the Boolean.
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Execution reaches this line only after a caught exception.
        Return False
    End Function

End Class
