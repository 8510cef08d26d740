' Reads, inserts and updates single rows of [VALLATRO_TSTimeCardUpdate] through typConnection's
' dbcConnector. Failed statements and exceptions are reported to chlHandler.Err_Handler, and the
' methods return an empty object or False instead of throwing. The read fills a
' cls_VALLATRO_TSTimeCardUpdate from the first selected row; the insert gives that object its ID
' from Identity, and the update finds the row by that ID. ShiftStartDate round-trips through NULL:
' a date in or before the year 1900 is written as NULL, and a NULL is read back as the object's
' default Date.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The record of a shift whose time cards got hours added automatically
''' ([VALLATRO_TSTimeCardUpdate]: WorkCentreID, ShiftID, ShiftStartDate, TimeCardsUpdatedFlag; 0
''' IDs mean any). Its detail rows (clsTSTimeCardUpdateDetail) hold the hours added to each card.
''' </summary>
Public Class clsTSTimeCardUpdate

    ''' <summary>
    ''' The first record that sCondition (" WHERE ... [ORDER BY ...]") selects, or an empty one (ID 0);
    ''' iTop above 0 reads only that many rows.
    ''' </summary>
    Public Shared Function GetVALLATRO_TSTimeCardUpdate(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal iTop As Integer = 0) As cls_VALLATRO_TSTimeCardUpdate
        Dim typUpdate As New cls_VALLATRO_TSTimeCardUpdate
        Try
            ' With iTop 3 the query starts " SELECT TOP 3 [ID], ..."; with 0 or less no TOP is
            ' added. sCondition is appended as plain text with no parameters, so any values it
            ' needs must be written into the clause itself.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT " & If(iTop > 0, "TOP " & iTop & " ", "") & "[ID], [WorkCentreID], [ShiftID], [ShiftStartDate], [TimeCardsUpdatedFlag] FROM [VALLATRO_TSTimeCardUpdate] " & sCondition)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first row is mapped. When the result is empty the object keeps ID
                    ' 0, which callers can test.
                    With dtsDataset.Tables(0).Rows(0)
                        typUpdate.ID = CLng(.Item("ID"))
                        ' A NULL ID column reads as empty text and becomes 0 through Val.
                        typUpdate.WorkCentreID = CLng(Val(.Item("WorkCentreID").ToString))
                        typUpdate.ShiftID = CLng(Val(.Item("ShiftID").ToString))
                        If Not IsDBNull(.Item("ShiftStartDate")) Then typUpdate.ShiftStartDate = CDate(.Item("ShiftStartDate"))
                        ' The flag is read as an integer, with NULL giving 0, and cast to
                        ' YesNoType as it stands.
                        typUpdate.TimeCardsUpdatedFlag = CType(CInt(Val(.Item("TimeCardsUpdatedFlag").ToString)), YesNoType)
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typUpdate
    End Function

    ''' <summary>
    ''' Inserts the record and sets its ID.
    ''' </summary>
    Public Shared Function InsertVALLATRO_TSTimeCardUpdate(ByVal typUpdate As cls_VALLATRO_TSTimeCardUpdate, ByVal typConnection As IConnectionVars) As Boolean
        Try
            With typUpdate
                ' The default Date (year 1) counts as unset and is sent as DBNull, as is any year
                ' up to 1900. The flag is sent as its integer value.
                Dim htParameters As New Hashtable From {{"@WorkCentreID", .WorkCentreID}, {"@ShiftID", .ShiftID}, {"@ShiftStartDate", If(.ShiftStartDate.Year > 1900, CObj(.ShiftStartDate), DBNull.Value)}, {"@TimeCardsUpdatedFlag", CInt(.TimeCardsUpdatedFlag)}}
                If Not typConnection.dbcConnector.ExecSQL(" INSERT INTO [VALLATRO_TSTimeCardUpdate] ([WorkCentreID], [ShiftID], [ShiftStartDate], [TimeCardsUpdatedFlag]) VALUES (" &
                                                          "@WorkCentreID, @ShiftID, @ShiftStartDate, @TimeCardsUpdatedFlag) ", htParameters) Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
                ' ID is set only after a successful insert, from the connector's Identity read
                ' straight after it.
                .ID = typConnection.dbcConnector.Identity
            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Public Shared Function UpdateVALLATRO_TSTimeCardUpdate(ByVal typUpdate As cls_VALLATRO_TSTimeCardUpdate, ByVal typConnection As IConnectionVars) As Boolean
        Try
            With typUpdate
                Dim htParameters As New Hashtable From {{"@WorkCentreID", .WorkCentreID}, {"@ShiftID", .ShiftID}, {"@ShiftStartDate", If(.ShiftStartDate.Year > 1900, CObj(.ShiftStartDate), DBNull.Value)}, {"@TimeCardsUpdatedFlag", CInt(.TimeCardsUpdatedFlag)}, {"@ID", .ID}}
                ' Every column is overwritten from the object, so a field left unset on it clears
                ' the stored value; an unset ShiftStartDate, for example, becomes NULL.
                If typConnection.dbcConnector.ExecSQL(" UPDATE [VALLATRO_TSTimeCardUpdate] SET [WorkCentreID] = @WorkCentreID, [ShiftID] = @ShiftID" &
                                                      ", [ShiftStartDate] = @ShiftStartDate, [TimeCardsUpdatedFlag] = @TimeCardsUpdatedFlag" &
                                                      " WHERE [ID] = @ID", htParameters) Then Return True
            End With
            ' Reached only when ExecSQL returns False; the connector's last error is reported
            ' before the method returns False.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
