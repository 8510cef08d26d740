''' <summary>
''' The consignment fields a web user sees (WebConsignmentField).
''' </summary>
Public Class clsWebConsignmentField

    ''' <summary>
    ''' Removes every field row of the given user in one statement. Like the insert, the text ends
    ''' with a newline, so several returned statements can be appended one after another.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WebConsignmentField(ByVal lWebUserID As Long, ByVal typConnection As IConnectionVars) As String
        Return " DELETE FROM [WebConsignmentField] WHERE [WebUserID] = " & lWebUserID & vbNewLine
    End Function

    ''' <summary>
    ''' The insert of one field; a set _SQL_WebUserID (e.g. "@WebUserID") stands in for WebUserID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WebConsignmentField(ByVal typField As cls_WebConsignmentField, ByVal typConnection As IConnectionVars) As String
        ' With an empty _SQL_WebUserID and WebUserID 42 the value written is 42. With "@WebUserID"
        ' set, that text goes into the statement unchanged.
        Dim sWebUserID As String = If(String.IsNullOrEmpty(typField._SQL_WebUserID), CStr(typField.WebUserID), typField._SQL_WebUserID)
        Return " INSERT INTO [WebConsignmentField] ([WebUserID], [ConsignmentFieldID]) VALUES (" & sWebUserID & ", " & typField.ConsignmentFieldID & ") " & vbNewLine
    End Function

    Public Shared Function GetWebConsignmentFields(ByVal lWebUserID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_WebConsignmentField)
        Dim lstFields As New List(Of cls_WebConsignmentField)
        Try
            ' The user ID is passed as a parameter, and rows come back in ID order.
            Dim dtsFields As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [ID], [WebUserID], [ConsignmentFieldID] FROM [WebConsignmentField] WHERE [WebUserID] = @WebUserID ORDER BY [ID]", "Table", New Hashtable From {{"@WebUserID", lWebUserID}})
            ' A True result means no rows, which falls through and leaves the list empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFields)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drwField As DataRow In dtsFields.Tables(0).Rows
                        ' Val turns a DBNull column, whose ToString is an empty string, into 0
                        ' instead of raising.
                        lstFields.Add(New cls_WebConsignmentField With {.ID = Val(drwField("ID").ToString), .WebUserID = Val(drwField("WebUserID").ToString),
                                                                        .ConsignmentFieldID = Val(drwField("ConsignmentFieldID").ToString)})
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Errors are reported, not raised, so the caller gets only the rows added before any
        ' failure.
        Return lstFields
    End Function

End Class
