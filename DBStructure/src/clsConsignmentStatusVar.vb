' Holds the consignment status rows from the parameter table in one shared, cached view and maps
' the program's status enum values to the database IDs of those rows. The first constructor or
' Initialise call loads the view and fills the public StatusID_ fields through GetValue. Later
' calls return at once because of the shared guard flag. GetValue and GetEnumValue go the other
' way: GetValue reads a column of a status row by enum value, and GetEnumValue finds the enum
' value for a row ID. Both re-filter the same shared view.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Data

Public Class clsConsignmentStatusVar

    ''' <summary>
    ''' Each instance keeps its connection, but the lookup work is shared. Only the first Initialise
    ''' call that gets past the guard loads anything.
    ''' </summary>
    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            Initialise(_typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

    ''' <summary>
    ''' Shared by every instance and every call. Each lookup sets its own RowFilter before reading,
    ''' so a filter left by an earlier call never affects the next one.
    ''' </summary>
    Private Shared dtvDataview As DataView
    ''' <summary>
    ''' The language the view was last loaded for. LoadData compares it with the handler's current
    ''' language to decide whether to reload.
    ''' </summary>
    Private Shared lLastLanguageID As Long

    ''' <summary>
    ''' These are database row IDs of the status rows, not enum values. Each stays 0 until
    ''' Initialise runs, and also when its status has no single matching row.
    ''' </summary>
    Public Shared StatusID_Cancelled As Long
    Public Shared StatusID_Confirmed As Long
    Public Shared StatusID_Delivered As Long
    Public Shared StatusID_Entered As Long
    Public Shared StatusID_Exception As Long
    Public Shared StatusID_NoPOD As Long
    Public Shared StatusID_Pending As Long
    Public Shared StatusID_POD As Long
    Public Shared StatusID_Runsheet As Long
    Public Shared StatusID_Scheduled As Long
    Public Shared StatusID_Manifested As Long
    Public Shared StatusID_Arrived As Long
    Public Shared StatusID_AccountingOnly As Long
    Public Shared StatusID_WebDraft As Long
    Public Shared StatusID_StuckUp As Long
    Public Shared StatusID_OnHold As Long
    Public Shared StatusID_ContainersRequired As Long
    Public Shared StatusID_ContainersSupplied As Long
    Public Shared StatusID_ContainerReturnRequired As Long
    Public Shared StatusID_OnWithForwarder As Long
    Public Shared StatusID_InProgress As Long


    Private Shared _bInitialised As Boolean = False
    ''' <summary>
    ''' After the first call has finished, every later call exits at once. The ID fields are filled
    ''' only then and are not refilled when LoadData later reloads the view for another language.
    ''' </summary>
    Public Shared Sub Initialise(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try

            If _bInitialised Then
                Exit Sub
            Else
                ' Loaded before the lookups so that the view exists for them. GetValue would also
                ' load it on its first call.
                LoadData(typConnection)
                ' GetValue returns the ID as text, or an empty string on a miss, and Val turns
                ' that into a number. If the Cancelled row had ID 57, "57" becomes 57; a miss
                ' gives Val("") = 0.
                StatusID_Cancelled = Val(GetValue(eConsignOperStatus.Cancelled, ReturnTypes.ID, typConnection))
                StatusID_Confirmed = Val(GetValue(eConsignOperStatus.Confirmed, ReturnTypes.ID, typConnection))
                StatusID_Delivered = Val(GetValue(eConsignOperStatus.Delivered, ReturnTypes.ID, typConnection))
                StatusID_Entered = Val(GetValue(eConsignOperStatus.Entered, ReturnTypes.ID, typConnection))
                StatusID_Exception = Val(GetValue(eConsignOperStatus.Exception, ReturnTypes.ID, typConnection))
                StatusID_NoPOD = Val(GetValue(eConsignOperStatus.NoPOD, ReturnTypes.ID, typConnection))
                StatusID_POD = Val(GetValue(eConsignOperStatus.POD, ReturnTypes.ID, typConnection))
                StatusID_Runsheet = Val(GetValue(eConsignOperStatus.Runsheet, ReturnTypes.ID, typConnection))
                StatusID_Scheduled = Val(GetValue(eConsignOperStatus.Scheduled, ReturnTypes.ID, typConnection))
                StatusID_Pending = Val(GetValue(eConsignOperStatus.Pending, ReturnTypes.ID, typConnection))
                StatusID_Manifested = Val(GetValue(eConsignOperStatus.Manifested, ReturnTypes.ID, typConnection))
                StatusID_Arrived = Val(GetValue(eConsignOperStatus.Arrived, ReturnTypes.ID, typConnection))
                StatusID_AccountingOnly = Val(GetValue(eConsignOperStatus.AccountingOnly, ReturnTypes.ID, typConnection))
                StatusID_WebDraft = Val(GetValue(eConsignOperStatus.WEB_DRAFT, ReturnTypes.ID, typConnection))
                StatusID_StuckUp = Val(GetValue(eConsignOperStatus.StuckUp, ReturnTypes.ID, typConnection))
                StatusID_OnHold = Val(GetValue(eConsignOperStatus.OnHold, ReturnTypes.ID, typConnection))
                StatusID_ContainersRequired = Val(GetValue(eConsignOperStatus.ContainersRequired, ReturnTypes.ID, typConnection))
                StatusID_ContainersSupplied = Val(GetValue(eConsignOperStatus.ContainersSupplied, ReturnTypes.ID, typConnection))
                StatusID_ContainerReturnRequired = Val(GetValue(eConsignOperStatus.ContainerReturnRequired, ReturnTypes.ID, typConnection))
                StatusID_OnWithForwarder = Val(GetValue(eConsignOperStatus.OnWithForwarder, ReturnTypes.ID, typConnection))
                StatusID_InProgress = Val(GetValue(eConsignOperStatus.InProgress, ReturnTypes.ID, typConnection))
                ' GetValue and LoadData handle their own errors, so a failed lookup only leaves
                ' its field at 0. The flag is still set, and initialisation is not tried again.
                _bInitialised = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the view only when it does not exist yet or when the handler's language has changed
    ''' since the last load. Otherwise the cached view is kept.
    ''' </summary>
    Private Shared Sub LoadData(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' The language ID is stored before the fetch. If the fetch fails, the cached language
            ' still matches, so the next call does not reload.
            If dtvDataview Is Nothing Or (lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID) Then
                lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                dtvDataview = typConnection.prmParameters.GetParamDataView("CONSIGN_OPER_STATUS", True, False) 'Use NumField1=ID as key field.
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the status row whose NumField1 equals the enum's numeric value and returns the chosen
    ''' column as text. The result is an empty string when there is no row, more than one row, an
    ''' unlisted return field or an error. DBNull columns also come back as empty text.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As eConsignOperStatus, ByVal eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetValue = ""
        Try
            ' Called on every lookup, so a language change since the last call reloads the view
            ' first.
            LoadData(typConnection)

            With dtvDataview
                .RowFilter = " [Numfield1] = " & Val(eStatus)
                ' Exactly one match is required. Duplicate NumField1 values give an empty result,
                ' the same as a missing row.
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ReturnTypes.Description : GetValue = .Item(0)("Description").ToString
                        Case ReturnTypes.ID : GetValue = .Item(0)("ID").ToString
                        Case ReturnTypes.NumField1 : GetValue = .Item(0)("NumField1").ToString
                        Case ReturnTypes.NumField2 : GetValue = .Item(0)("NumField2").ToString
                        Case ReturnTypes.NumField3 : GetValue = .Item(0)("NumField3").ToString
                        Case ReturnTypes.NumField4 : GetValue = .Item(0)("NumField4").ToString
                        Case ReturnTypes.NumField5 : GetValue = .Item(0)("NumField5").ToString
                        Case ReturnTypes.FlagField1 : GetValue = .Item(0)("FlagField1").ToString
                        Case ReturnTypes.FlagField2 : GetValue = .Item(0)("FlagField2").ToString
                        Case ReturnTypes.FlagField3 : GetValue = .Item(0)("FlagField3").ToString
                        Case ReturnTypes.FlagField4 : GetValue = .Item(0)("FlagField4").ToString
                        Case ReturnTypes.FlagField5 : GetValue = .Item(0)("FlagField5").ToString
                        Case ReturnTypes.TextField1 : GetValue = .Item(0)("TextField1").ToString
                        Case ReturnTypes.TextField2 : GetValue = .Item(0)("TextField2").ToString
                        Case ReturnTypes.TextField3 : GetValue = .Item(0)("TextField3").ToString
                        Case ReturnTypes.TextField4 : GetValue = .Item(0)("TextField4").ToString
                        Case ReturnTypes.TextField5 : GetValue = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a row by its database ID and returns its NumField1 as the enum. With no view or no
    ''' matching row, the function returns the enum's default, 0.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As eConsignOperStatus
        Try
            ' Unlike GetValue, this loads the view only when it has never been loaded, so a
            ' language change alone does not reload it here.
            If dtvDataview Is Nothing Then
                LoadData(typConnection)
            End If
            If dtvDataview Is Nothing Then
                Exit Function
            End If
            With dtvDataview
                .RowFilter = "ID = " & lStatusID
                If .Count > 0 Then
                    ' When several rows share the ID, the first row in view order is used.
                    GetEnumValue = CInt(.Item(0)("NumField1"))
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
