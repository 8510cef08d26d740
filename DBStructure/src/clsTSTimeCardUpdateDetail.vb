' Reads one row of [VALLATRO_TSTimeCardUpdateDetail] into a cls_VALLATRO_TSTimeCardUpdateDetail,
' and inserts, updates or deletes rows from such objects. The three writes all go through RunSQL,
' which runs the parameterised statement with ExecSQL, reports a False result or an exception to
' chlHandler, and turns both into False. The insert gives the object its ID, which the update and
' the delete then use to find the row.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The hours added automatically to one time card under a clsTSTimeCardUpdate record
''' ([VALLATRO_TSTimeCardUpdateDetail]: VALLATRO_TSTimeCardUpdateID, MFG_TimeCardID, HoursAdded).
''' </summary>
Public Class clsTSTimeCardUpdateDetail

    ''' <summary>
    ''' The first detail that sCondition (" WHERE ...") selects, or an empty one (ID 0).
    ''' </summary>
    Public Shared Function GetVALLATRO_TSTimeCardUpdateDetail(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_VALLATRO_TSTimeCardUpdateDetail
        Dim typDetail As New cls_VALLATRO_TSTimeCardUpdateDetail
        Try
            ' ISNULL in the query turns a NULL HoursAdded into 0, so CDec below always gets a
            ' number. sCondition is plain text appended without parameters.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [VALLATRO_TSTimeCardUpdateID], [MFG_TimeCardID], ISNULL([HoursAdded],0) AS [HoursAdded] FROM [VALLATRO_TSTimeCardUpdateDetail] " & sCondition)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(0)
                        typDetail.ID = CLng(.Item("ID"))
                        ' NULL link IDs become 0 through Val of the empty text.
                        typDetail.VALLATRO_TSTimeCardUpdateID = CLng(Val(.Item("VALLATRO_TSTimeCardUpdateID").ToString))
                        typDetail.MFG_TimeCardID = CLng(Val(.Item("MFG_TimeCardID").ToString))
                        typDetail.HoursAdded = CDec(.Item("HoursAdded"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDetail
    End Function

    ''' <summary>
    ''' Inserts the detail and sets its ID.
    ''' </summary>
    Public Shared Function InsertVALLATRO_TSTimeCardUpdateDetail(ByVal typDetail As cls_VALLATRO_TSTimeCardUpdateDetail, ByVal typConnection As IConnectionVars) As Boolean
        With typDetail
            ' A failed insert returns False before Identity is read, so the object's ID stays as
            ' it was.
            If Not RunSQL(" INSERT INTO [VALLATRO_TSTimeCardUpdateDetail] ([VALLATRO_TSTimeCardUpdateID], [MFG_TimeCardID], [HoursAdded]) VALUES (" &
                          "@VALLATRO_TSTimeCardUpdateID, @MFG_TimeCardID, @HoursAdded) ", typConnection,
                          New Hashtable From {{"@VALLATRO_TSTimeCardUpdateID", .VALLATRO_TSTimeCardUpdateID}, {"@MFG_TimeCardID", .MFG_TimeCardID}, {"@HoursAdded", .HoursAdded}}) Then Return False
            .ID = typConnection.dbcConnector.Identity
        End With
        Return True
    End Function

    Public Shared Function UpdateVALLATRO_TSTimeCardUpdateDetail(ByVal typDetail As cls_VALLATRO_TSTimeCardUpdateDetail, ByVal typConnection As IConnectionVars) As Boolean
        With typDetail
            ' The row is found only by the object's ID, so the object must have been read or
            ' inserted first. All three other columns are overwritten from it.
            Return RunSQL(" UPDATE [VALLATRO_TSTimeCardUpdateDetail] SET [VALLATRO_TSTimeCardUpdateID] = @VALLATRO_TSTimeCardUpdateID, [MFG_TimeCardID] = @MFG_TimeCardID" &
                          ", [HoursAdded] = @HoursAdded WHERE [ID] = @ID", typConnection,
                          New Hashtable From {{"@VALLATRO_TSTimeCardUpdateID", .VALLATRO_TSTimeCardUpdateID}, {"@MFG_TimeCardID", .MFG_TimeCardID}, {"@HoursAdded", .HoursAdded}, {"@ID", .ID}})
        End With
    End Function

    Public Shared Function DeleteVALLATRO_TSTimeCardUpdateDetail(ByVal typDetail As cls_VALLATRO_TSTimeCardUpdateDetail, ByVal typConnection As IConnectionVars) As Boolean
        ' Only typDetail.ID is used; the object's other fields play no part.
        Return RunSQL(" DELETE FROM [VALLATRO_TSTimeCardUpdateDetail] WHERE [ID] = @ID", typConnection, New Hashtable From {{"@ID", typDetail.ID}})
    End Function

    ''' <summary>
    ''' Shared by the three writes. Because the method name comes from the current method, errors
    ''' are reported under RunSQL rather than under the calling insert, update or delete.
    ''' </summary>
    Private Shared Function RunSQL(ByVal sSQL As String, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable) As Boolean
        Try
            If typConnection.dbcConnector.ExecSQL(sSQL, htParameters) Then Return True
            ' ExecSQL returned False: the connector's stored exception is reported and False is
            ' returned.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
