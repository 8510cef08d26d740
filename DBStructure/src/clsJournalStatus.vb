' Maps eJournalStatus values to parameter record IDs, looking each one up on first request and
' caching it in a shared field for all later calls.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsJournalStatus

    ''' <summary>
    ''' Zero means not yet looked up, so a lookup that returns zero is repeated on every request.
    ''' </summary>
    Private Shared _lJournalStatus_Entered As Int64
    Private Shared _lJournalStatus_Cancel As Int64
    Private Shared _lJournalStatus_Update As Int64
    Private Shared _lJournalStatus_Distributed As Int64

#Region "Journal Status"
    ''' <summary>
    ''' The status enum value itself is the search value passed to GetParamID; statuses without a
    ''' case return 0 with no lookup.
    ''' </summary>
    Public Shared ReadOnly Property JournalStatusID(ByVal eStatus As eJournalStatus, ByVal typConnection As IConnectionVars) As Int64
        Get
            Select Case eStatus
                Case eJournalStatus.JS_CANCELLED
                    If _lJournalStatus_Cancel = 0 Then _lJournalStatus_Cancel = typConnection.prmParameters.GetParamID("JOURNAL_STATUS", SearchParam_Types.SPT_RECORD, eJournalStatus.JS_CANCELLED, SearchParam_SortByTypes.SBT_NAME)
                    Return _lJournalStatus_Cancel
                Case eJournalStatus.JS_DISTRIBUTED
                    If _lJournalStatus_Distributed = 0 Then _lJournalStatus_Distributed = typConnection.prmParameters.GetParamID("JOURNAL_STATUS", SearchParam_Types.SPT_RECORD, eJournalStatus.JS_DISTRIBUTED, SearchParam_SortByTypes.SBT_NAME)
                    Return _lJournalStatus_Distributed
                Case eJournalStatus.JS_ENTERED
                    If _lJournalStatus_Entered = 0 Then _lJournalStatus_Entered = typConnection.prmParameters.GetParamID("JOURNAL_STATUS", SearchParam_Types.SPT_RECORD, eJournalStatus.JS_ENTERED, SearchParam_SortByTypes.SBT_NAME)
                    Return _lJournalStatus_Entered
                Case eJournalStatus.JS_UPDATED
                    If _lJournalStatus_Update = 0 Then _lJournalStatus_Update = typConnection.prmParameters.GetParamID("JOURNAL_STATUS", SearchParam_Types.SPT_RECORD, eJournalStatus.JS_UPDATED, SearchParam_SortByTypes.SBT_NAME)
                    Return _lJournalStatus_Update
                Case Else
                    Return 0
            End Select
        End Get
    End Property
#End Region

End Class
