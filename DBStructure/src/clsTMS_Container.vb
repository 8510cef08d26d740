''' <summary>
''' The containers (TMS_Container) and the consignment each is booked on.
''' </summary>
Public Class clsTMS_Container

    ''' <summary>
    ''' The container with this ID; a new one (ID 0) when none.
    ''' </summary>
    Public Shared Function GetTMS_Container(ByVal lContainerID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_Container
        ' Created before the query so that an error, an empty result or an exception still returns
        ' a record with default fields and ID 0.
        Dim typContainer As New cls_TMS_Container
        Try
            ' The ID is passed as a parameter, not joined into the SQL text.
            Dim dtsContainer As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [TMS_Container] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lContainerID}})
            ' An IsEmpty result matches no case, so the new record comes back untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsContainer)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first row is read.
                    Dim drwContainer As DataRow = dtsContainer.Tables(0).Rows(0)
                    ' Text gives "" for a missing column or a NULL value, so Val loads absent
                    ' numbers as 0 (a NULL Weight becomes 0) and absent strings as "".
                    Dim Text = Function(sColumn As String) If(drwContainer.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(drwContainer(sColumn)), drwContainer(sColumn).ToString, "")
                    With typContainer
                        .ID = Val(Text("ID"))
                        .ContainerTypeID = Val(Text("ContainerTypeID"))
                        .ContainerNo = Text("ContainerNo")
                        .Description = Text("Description")
                        .Active = Val(Text("Active"))
                        .ConsignmentID = Val(Text("ConsignmentID"))
                        .Weight = Val(Text("Weight"))
                        .CustomerContainer = Val(Text("CustomerContainer"))
                        .CreatedBy = Val(Text("CreatedBy"))
                        .LastUpdatedBy = Val(Text("LastUpdatedBy"))
                        ' The "" test keeps CDate away from DBNull, which it would throw on, so a
                        ' NULL date leaves the record's default value.
                        If Text("CreatedDate") <> "" Then .CreatedDate = CDate(drwContainer("CreatedDate"))
                        If Text("LastUpdated") <> "" Then .LastUpdated = CDate(drwContainer("LastUpdated"))
                    End With
            End Select
        Catch ex As Exception
            ' Fields set before an exception, such as a CDate failure on a bad date, stay set in
            ' the returned record.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typContainer
    End Function

    ''' <summary>
    ''' Books the container on the consignment, in the caller's open transaction when there is one.
    ''' </summary>
    Public Shared Function UpdateConsignmentToContainer(ByVal lContainerID As Long, ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' LastUpdated comes from the server clock through GetDate(), and LastUpdatedBy is left
            ' as it was.
            Dim sSQL As String = "UPDATE [TMS_Container] SET [ConsignmentID] = @ConsignmentID, [LastUpdated] = GetDate() WHERE [ID] = @ID"
            Dim htParameters As New Hashtable From {{"@ConsignmentID", lConsignmentID}, {"@ID", lContainerID}}
            If typConnection.dbcConnector.IsInTransaction Then Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Return typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, which is reported through the handler, not rethrown.
        Return False
    End Function

End Class
