Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Finds the GL period of a date and tells whether a ledger may still post to it. Each ledger has
''' its own status column in [FMS_GL_Calendar]; its values are GL_PERIOD_STATUS parameters whose
''' Code is an eGL_Period_Status.
''' </summary>
Public Class clsGL_CalendarFunction

    ''' <summary>
    ''' The [FMS_GL_Calendar] status column that eStatusField names.
    ''' </summary>
    Public Shared Function GetStatusColumn(ByVal eStatusField As eGLPeriodStatusField) As String
        Select Case eStatusField
            Case eGLPeriodStatusField.DebtorsReceiptsStatus : Return "DebtorsReceiptsStatusID"
            Case eGLPeriodStatusField.DebtorsInvoicingStatus : Return "DebtorsInvoicingStatusID"
            Case eGLPeriodStatusField.CreditorsInvoicesStatus : Return "CreditorsInvoicesStatusID"
            Case eGLPeriodStatusField.CreditorsPaymentsStatus : Return "CreditorsPaymentsStatusID"
            Case eGLPeriodStatusField.CreditorStatus, eGLPeriodStatusField.PurchasesLedger : Return "CreditorStatusID"
            Case eGLPeriodStatusField.DebtorStatus, eGLPeriodStatusField.Debtors, eGLPeriodStatusField.GPSF_DEBTORS : Return "DebtorStatusID"
            Case eGLPeriodStatusField.InventoryStatus : Return "InventoryStatusID"
            Case eGLPeriodStatusField.FA_Status : Return "FAStatusID"
            Case Else : Return "PeriodStatusID"
        End Select
    End Function

    ''' <summary>
    ''' Fills typCalendar with the period that holds dtDate (by date, time ignored). With
    ''' bCheckOpen, a period that eStatusField's ledger has closed counts as not found. False when
    ''' no such period.
    ''' </summary>
    Public Shared Function GetGLPeriodID(ByVal dtDate As Date, ByRef typCalendar As cls_FMS_GL_Calendar, ByVal bCheckOpen As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal eStatusField As eGLPeriodStatusField = eGLPeriodStatusField.PeriodStatus) As Boolean
        Try
            Dim sSQL As String = " SELECT [ID], ISNULL([" & GetStatusColumn(eStatusField) & "],0) AS [LedgerStatusID] FROM [FMS_GL_Calendar] "
            sSQL &= " WHERE [PeriodStartDate] <= @Date"
            sSQL &= " AND [PeriodEndDate] >= @Date"
            sSQL &= " ORDER BY [PeriodStartDate] "
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@Date", If(dtDate.Year > 1900, CObj(dtDate.Date), DBNull.Value)}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim lStatusID As Long = CLng(dtsDataset.Tables(0).Rows(0)("LedgerStatusID"))
                    If bCheckOpen AndAlso clsParamVar.GetEnum(typConnection, "GL_PERIOD_STATUS", lStatusID, ReturnTypes.Code, False) = eGL_Period_Status.CLOSED Then Return False
                    typCalendar = clsGL_Calendar.GetFMS_GL_Calendar(CLng(dtsDataset.Tables(0).Rows(0)("ID")), typConnection)
                    Return typCalendar.ID > 0
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
