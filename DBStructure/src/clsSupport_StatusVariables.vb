Imports LANTAVIA.Interfaces
''' <summary>
''' Caches the row ID of each support status, looked up from the SUPPORT_STATUS parameter view, so
''' other code can compare a stored status ID against a named shared field instead of searching the
''' view each time.
''' </summary>
Public Class clsSupport_StatusVariables

    ''' <summary>
    ''' The shared view that GetStatus and GetStatusEnum both filter; it stays Nothing until
    ''' LoadData has run, so both methods depend on LoadData having been called first.
    ''' </summary>
    Private Shared dtvDataview As DataView = Nothing

    ''' <summary>
    ''' Each lStatusID_ field starts at 0 (Nothing for a Long) and, after LoadData, holds the ID
    ''' column of the row whose Numfield1 matches the corresponding eSupportStatus member.
    ''' </summary>
    Public Shared lStatusID_Open As Long = Nothing
    Public Shared lStatusID_Received As Long = Nothing
    Public Shared lStatusID_Investigation As Long = Nothing
    Public Shared lStatusID_Specification As Long = Nothing
    Public Shared lStatusID_Estimation As Long = Nothing
    Public Shared lStatusID_Quoted As Long = Nothing
    Public Shared lStatusID_Accepted As Long = Nothing
    Public Shared lStatusID_Scheduled As Long = Nothing
    Public Shared lStatusID_Completed As Long = Nothing
    Public Shared lStatusID_QualityControl As Long = Nothing
    Public Shared lStatusID_Rework As Long = Nothing
    Public Shared lStatusID_InstalledTest As Long = Nothing
    Public Shared lStatusID_InstalledLive As Long = Nothing
    Public Shared lStatusID_OnHold As Long = Nothing
    Public Shared lStatusID_Cancelled As Long = Nothing
    Public Shared lStatusID_FollowUp As Long = Nothing
    Public Shared lStatusID_Closed As Long = Nothing


    'Read from Database 
    Sub New(typConnection As IConnectionVars)
        ' Constructing an instance only runs the shared load, so each new instance reloads the
        ' shared fields that every caller sees.
        MyBase.New()
        Try
            'Load Data
            LoadData(typConnection)
        Catch ex As Exception
            ' Errors are passed to the connection's handler rather than thrown, so a failed load
            ' still leaves a usable object with whatever field values were already set.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub LoadData(typConnection As IConnectionVars)
        Try
            ' The view must be assigned before the GetStatus calls below, because they all filter
            ' it. If fetching it throws, the catch runs before any field is written, so the fields
            ' keep their previous values (0 on the first load).
            dtvDataview = typConnection.prmParameters.GetParamDataView("SUPPORT_STATUS", True, False)

            'Read Lookups
            lStatusID_Open = Val(GetStatus(eSupportStatus.Open, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            ' Val turns the returned string into a number; the empty string GetStatus returns for
            ' no match, several matches or a caught error becomes 0, so a missing status shows up
            ' as ID 0.
            lStatusID_Received = Val(GetStatus(eSupportStatus.Received, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Investigation = Val(GetStatus(eSupportStatus.Investigation, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Specification = Val(GetStatus(eSupportStatus.Specification, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Estimation = Val(GetStatus(eSupportStatus.Estimation, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Quoted = Val(GetStatus(eSupportStatus.Quoted, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Accepted = Val(GetStatus(eSupportStatus.Accepted, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Scheduled = Val(GetStatus(eSupportStatus.Scheduled, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Completed = Val(GetStatus(eSupportStatus.Completed, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            ' The QA member of the enum fills the QualityControl field.
            lStatusID_QualityControl = Val(GetStatus(eSupportStatus.QA, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Rework = Val(GetStatus(eSupportStatus.Rework, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_InstalledTest = Val(GetStatus(eSupportStatus.InstalledTest, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_InstalledLive = Val(GetStatus(eSupportStatus.InstalledLive, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_OnHold = Val(GetStatus(eSupportStatus.OnHold, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Cancelled = Val(GetStatus(eSupportStatus.Cancelled, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_FollowUp = Val(GetStatus(eSupportStatus.FollowUp, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
            lStatusID_Closed = Val(GetStatus(eSupportStatus.Closed, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Narrows the shared view to the row whose Numfield1 equals the status's numeric value, then
    ''' returns the column chosen by eReturnField as a string, or "" when no single row qualifies.
    ''' </summary>
    Shared Function GetStatus(eStatus As eSupportStatus, eReturnField As LANTAVIA.Enums.ReturnTypes, typConnection As IConnectionVars) As String
        Dim returnVal As String = ""
        Try
            'Get Data View
            With dtvDataview
                ' Each listed case builds the same filter, Numfield1 compared with that member's
                ' value. Open has no case of its own, so it falls to Case Else and filters on 0,
                ' like any other unlisted value.
                Select Case eStatus
                    Case eSupportStatus.Closed
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Closed
                    Case eSupportStatus.FollowUp
                        .RowFilter = " [Numfield1] = " & eSupportStatus.FollowUp
                    Case eSupportStatus.Received
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Received
                    Case eSupportStatus.Investigation
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Investigation
                    Case eSupportStatus.Specification
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Specification
                    Case eSupportStatus.Estimation
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Estimation
                    Case eSupportStatus.Quoted
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Quoted
                    Case eSupportStatus.Accepted
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Accepted
                    Case eSupportStatus.Scheduled
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Scheduled
                    Case eSupportStatus.Completed
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Completed
                    Case eSupportStatus.QA
                        .RowFilter = " [Numfield1] = " & eSupportStatus.QA
                    Case eSupportStatus.Rework
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Rework
                    Case eSupportStatus.InstalledTest
                        .RowFilter = " [Numfield1] = " & eSupportStatus.InstalledTest
                    Case eSupportStatus.InstalledLive
                        .RowFilter = " [Numfield1] = " & eSupportStatus.InstalledLive
                    Case eSupportStatus.OnHold
                        .RowFilter = " [Numfield1] = " & eSupportStatus.OnHold
                    Case eSupportStatus.Cancelled
                        .RowFilter = " [Numfield1] = " & eSupportStatus.Cancelled
                    Case Else
                        .RowFilter = " [Numfield1] = 0"
                End Select
                ' Exactly one row must match: zero or several matching rows leave returnVal as "".
                If .Count = 1 Then
                    ' The column is read by name from the single matching row. A return type not
                    ' listed here also leaves "".
                    Select Case eReturnField
                        Case LANTAVIA.Enums.ReturnTypes.Description
                            returnVal = .Item(0)("Description").ToString
                        Case LANTAVIA.Enums.ReturnTypes.ID
                            returnVal = .Item(0)("ID").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField1
                            returnVal = .Item(0)("NumField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField2
                            returnVal = .Item(0)("NumField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField3
                            returnVal = .Item(0)("NumField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField4
                            returnVal = .Item(0)("NumField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField5
                            returnVal = .Item(0)("NumField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField1
                            returnVal = .Item(0)("FlagField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField2
                            returnVal = .Item(0)("FlagField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField3
                            returnVal = .Item(0)("FlagField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField4
                            returnVal = .Item(0)("FlagField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField5
                            returnVal = .Item(0)("FlagField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField1
                            returnVal = .Item(0)("TextField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField2
                            returnVal = .Item(0)("TextField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField3
                            returnVal = .Item(0)("TextField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField4
                            returnVal = .Item(0)("TextField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField5
                            returnVal = .Item(0)("TextField5").ToString
                    End Select

                End If
            End With

        Catch ex As Exception
            ' On error the handler is told and "" is returned, which LoadData turns into 0.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The RowFilter is not cleared here, so the shared view stays narrowed to the last
        ' requested status until another filter is set.
        Return returnVal

    End Function

    ''' <summary>
    ''' Does the reverse lookup: finds the row with the given ID and maps its Numfield1 back to an
    ''' eSupportStatus member.
    ''' </summary>
    Shared Function GetStatusEnum(lStatusID As Long, typConnection As IConnectionVars) As eSupportStatus
        ' If no row matches, utpType keeps its default, the enum member with value 0.
        Dim utpType As eSupportStatus
        Try
            dtvDataview.RowFilter = "ID = " & lStatusID
            ' Should several rows share the ID, only the first is used.
            If dtvDataview.Count > 0 Then
                ' CInt fails on a DBNull or non-numeric Numfield1; the catch below then reports
                ' the error and the default value is returned.
                utpType = CInt(dtvDataview.Item(0)("Numfield1"))
            End If
            ' Clearing the filter lets the view show all rows again; this step is skipped when an
            ' exception is thrown above, leaving the ID filter in place.
            dtvDataview.RowFilter = ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' For example, GetStatusEnum(lStatusID_Closed, conn) returns eSupportStatus.Closed,
        ' because LoadData took that ID from the row whose Numfield1 holds the value of Closed.
        Return utpType

    End Function

End Class
