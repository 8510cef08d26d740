Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Checks a date a user entered against the GL calendar before a ledger posts on it.
''' </summary>
Public Class clsGL_ValidatePeriod

    ''' <summary>
    ''' True when no GL period holds dtDate, or eStatusField's ledger has closed it. With bShowMessage
    ''' the user is told the period is closed (sFieldName names the date's field for the caller).
    ''' </summary>
    Public Shared Function IsClosePeriod(ByVal dtDate As Date, ByVal eStatusField As eGLPeriodStatusField, ByVal sFieldName As String, ByVal typConnection As IConnectionVars, Optional ByVal bShowMessage As Boolean = True) As Boolean
        Dim typCalendar As New cls_FMS_GL_Calendar
        If clsGL_CalendarFunction.GetGLPeriodID(dtDate, typCalendar, True, typConnection, eStatusField) Then Return False
        If bShowMessage Then typConnection.chlHandler.MLMsg_Handler("GLPeriod_Generic_3", MsgBoxStyle.Exclamation)
        Return True
    End Function

End Class
