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
    ''' the user is told which field (sFieldName) holds the date.
    ''' </summary>
    Public Shared Function IsClosePeriod(ByVal dtDate As Date, ByVal eStatusField As eGLPeriodStatusField, ByVal sFieldName As String, ByVal typConnection As IConnectionVars, Optional ByVal bShowMessage As Boolean = True) As Boolean
        Dim typCalendar As New cls_FMS_GL_Calendar
        If clsGL_CalendarFunction.GetGLPeriodID(dtDate, typCalendar, True, typConnection, eStatusField) Then Return False
        If bShowMessage Then MsgBox(sFieldName & ": " & Format(dtDate, "d") & " - the GL period is closed or not set up.", MsgBoxStyle.Exclamation)
        Return True
    End Function

End Class
