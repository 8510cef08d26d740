Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' BAS (tax reporting) periods ([FMS_BAS_Calendar]: ID, PeriodStartDate, PeriodEndDate, StatusID, a
''' BAS_PERIOD_STATUS parameter whose Code is an eGL_Period_Status).
''' </summary>
Public Class clsBAS_Calendar

    ''' <summary>
    ''' Fills typBASCalendar with the BAS period that holds dtDate (by date). With bCheckOpen a
    ''' closed period counts as not found. False when there is no such period.
    ''' </summary>
    Public Shared Function GetBASPeriod(ByVal dtDate As Date, ByRef typBASCalendar As cls_FMS_BAS_Calendar, ByVal bCheckOpen As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = " SELECT [ID], ISNULL([StatusID],0) AS [StatusID] FROM [FMS_BAS_Calendar] "
            sSQL &= " WHERE [PeriodStartDate] <= @Date AND [PeriodEndDate] >= @Date"
            sSQL &= " ORDER BY [PeriodStartDate] "
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@Date", If(dtDate.Year > 1900, CObj(dtDate.Date), DBNull.Value)}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim lStatusID As Long = CLng(dtsDataset.Tables(0).Rows(0)("StatusID"))
                    If bCheckOpen AndAlso clsParamVar.GetEnum(typConnection, clsParamName.BASPeriodStatus, lStatusID, ReturnTypes.Code, False) = eGL_Period_Status.CLOSED Then Return False
                    typBASCalendar = New cls_FMS_BAS_Calendar With {.ID = CLng(dtsDataset.Tables(0).Rows(0)("ID"))}
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
