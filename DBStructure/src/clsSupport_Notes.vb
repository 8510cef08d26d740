' Reads one support note by ID and records that a reminder e-mail was sent for a note, both with
' parameterized SQL run through the connection's connector. The read fills a fresh note object
' from the returned row. Errors in either method are reported through the connection's handler and
' are not thrown, so callers see only the default result.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Support notes (issues, [Support_Notes]) as the support e-mails read them.
''' </summary>
Public Class clsSupport_Notes

    ''' <summary>The note; a new one (ID 0) when none is found.</summary>
    Public Shared Function GetSupport_Notes(ByVal lSupportNoteID As Long, ByVal typConnection As IConnectionVars) As cls_Support_Notes
        Dim typSupportNote As New cls_Support_Notes
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [Support_Notes] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lSupportNoteID}})
            ' Only the _False case fills the note. An empty result falls through and leaves the
            ' new object unchanged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' Only the first row is used.
                    clsCommonFunctions.PopulateStructureObject(typSupportNote, dtsData.Tables(0).Rows(0), typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSupportNote
    End Function

    ''' <summary>Counts one more reminder sent for the note, now.</summary>
    Public Shared Function UpdateSupportNotes_ReminderEmailSent(ByVal lSupportNoteID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim htParameters As New Hashtable From {{"@ID", lSupportNoteID}}
            ' ISNULL lets a NULL count become 1 instead of staying NULL. The increment runs on the
            ' server in one statement, and the timestamp comes from the server clock.
            bReturn = typConnection.dbcConnector.ExecSQL("UPDATE [Support_Notes] SET [NumRemindersSent] = ISNULL([NumRemindersSent], 0) + 1, [LastReminderSent] = GETDATE() WHERE [ID] = @ID", htParameters)
            ' Unlike UpdateSupportTask_ReminderEmailSent, a False result from ExecSQL is reported
            ' here as well as an exception.
            If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

End Class
