' Reads system preference values from a shared, lazily loaded DataView of SYS_PREFERENCES rows,
' and defines small result holders. The first lookup loads the view through the connection's
' parameter object. Each later lookup reuses it, filters on the code, and reads the column named
' by the requested enum member when exactly one row matches. The typed readers convert that string
' with Val, so a missing value becomes zero. Each catch block passes the error to the connection's
' handler, and the result keeps the default set at the top of the function.
Imports LANTAVIA.Interfaces
Imports System.Data
Imports LANTAVIA.Enums

Public Class clsSystemPreferences

    ''' <summary>
    ''' Shared by every caller in the process and Nothing until a load succeeds, so a failed load is
    ''' tried again on the next lookup.
    ''' </summary>
    Private Shared dtvSysPref As DataView

    Private Shared Sub LoadData(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            dtvSysPref = typConnection.prmParameters.GetParamDataView("SYS_PREFERENCES", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetSystemPreferences(ByVal sCode As String, ByVal eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As IConnectionVars) As String

        GetSystemPreferences = ""

        Try
            If (IsNothing(dtvSysPref)) Then
                LoadData(typConnection)
            End If

            Dim dvwWork As DataView
            dvwWork = dtvSysPref
            ' dvwWork is the same object as the shared view, so this filter stays on it until the
            ' next lookup replaces it. Doubling single quotes keeps the code a literal, so X'Y
            ' becomes [Code] = 'X''Y'.
            dvwWork.RowFilter = " [Code] = '" & sCode.Replace("'", "''") & "'"

            ' If no rows match, or more than one row matches, the empty-string default is kept.
            ' The column read is the one whose name equals the enum member name of eReturnField.
            If dvwWork.Count = 1 Then
                GetSystemPreferences = dvwWork.Item(0).Item(eReturnField.ToString).ToString
            End If

            dvwWork = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSystemPreferences_ReturnString(ByVal sCode As String, ByVal eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As IConnectionVars) As String

        GetSystemPreferences_ReturnString = ""

        Try
            If (IsNothing(dtvSysPref)) Then
                LoadData(typConnection)
            End If

            Dim dvwWork As DataView
            dvwWork = dtvSysPref
            dvwWork.RowFilter = " [Code] = '" & sCode.Replace("'", "''") & "'"

            If dvwWork.Count = 1 Then
                GetSystemPreferences_ReturnString = dvwWork.Item(0).Item(eReturnField.ToString).ToString
            End If

            dvwWork = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSystemPreferences_ReturnDecimal(ByVal sCode As String, ByVal eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As IConnectionVars) As Decimal

        GetSystemPreferences_ReturnDecimal = Nothing

        Try
            ' Val reads the leading number and ignores the rest, so "12.5kg" gives 12.5, and an
            ' empty or missing preference gives 0.
            GetSystemPreferences_ReturnDecimal = CDec(Val(GetSystemPreferences_ReturnString(sCode, eReturnField, typConnection)))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSystemPreferences_ReturnLong(ByVal sCode As String, ByVal eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As IConnectionVars) As Long

        GetSystemPreferences_ReturnLong = Nothing

        Try
            ' CLng rounds halves to the even whole number, so a stored "2.5" gives 2 and "3.5"
            ' gives 4.
            GetSystemPreferences_ReturnLong = CLng(Val(GetSystemPreferences_ReturnString(sCode, eReturnField, typConnection)))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSystemPreferences_ReturnYesNo(ByVal sCode As String, ByVal eReturnField As LANTAVIA.Enums.ReturnTypes, ByVal typConnection As IConnectionVars) As LANTAVIA.Enums.YesNoType

        GetSystemPreferences_ReturnYesNo = Nothing

        Try
            ' Any non-zero number, such as "1" or "-1", yields Yes. Zero, text not starting with a
            ' number, or a missing preference yields No.
            GetSystemPreferences_ReturnYesNo = If(Val(GetSystemPreferences_ReturnString(sCode, eReturnField, typConnection)) = 0, YesNoType.No, YesNoType.Yes)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class

''' <summary>
''' These codes are meant to be passed as sCode. They are shared fields, not constants, so assigning
''' one changes it for every caller; Consignment_Debtor_Notes holds CN_Debtor_Notes.
''' </summary>
Public Class clsSystemPreferencesCode
    Public Shared VALIDATE_DIMENSION As String = "VALIDATE_DIMENSION"
    Public Shared CLIENT As String = "CLIENT"
    Public Shared LATEST_UPDATE_URL As String = "LATEST_UPDATE_URL"
    Public Shared Consignment_Debtor_Notes As String = "CN_Debtor_Notes"
End Class

Public Class clsFieldInfo
    Public ReadOnly Property FieldName As String
    Public ReadOnly Property OldValue As String
    Public ReadOnly Property NewValue As String
    ''' <summary>
    ''' Compares as VB strings, where Nothing equals an empty string, so an old value of Nothing and
    ''' a new value of "" count as unchanged.
    ''' </summary>
    Public ReadOnly Property DataChanged As Boolean
        Get
            Return NewValue <> OldValue
        End Get
    End Property

    Public Sub New(sFieldName As String, sOldValue As String, sNewValue As String)
        _FieldName = sFieldName
        _OldValue = sOldValue
        _NewValue = sNewValue
    End Sub

End Class

Public Class clsResult
    Public ReadOnly Property Code As String
    Public ReadOnly Property RowNumber As Integer = -1
    Public ReadOnly Property Success As Boolean
    Public ReadOnly Property Message As String
    ''' <summary>
    ''' Starts as an empty list. The list-taking constructors replace it with the caller's own list
    ''' object, so later changes to that list show here.
    ''' </summary>
    Public ReadOnly Property FieldsChanged As List(Of clsFieldInfo) = New List(Of clsFieldInfo)

    Public Sub New(sCode As String, bSuccess As Boolean)
        _Code = sCode
        _Success = bSuccess
    End Sub

    Public Sub New(sCode As String, bSuccess As Boolean, sMessage As String)
        Me.New(sCode, bSuccess)
        _Message = sMessage
    End Sub

    Public Sub New(sCode As String, bSuccess As Boolean, typFieldInfo As clsFieldInfo)
        Me.New(sCode, bSuccess)
        _FieldsChanged.Add(typFieldInfo)
    End Sub

    Public Sub New(sCode As String, bSuccess As Boolean, lstFieldsChanged As List(Of clsFieldInfo))
        Me.New(sCode, bSuccess)
        _FieldsChanged = lstFieldsChanged
    End Sub

    Public Sub New(sCode As String, bSuccess As Boolean, sMessage As String, lstFieldsChanged As List(Of clsFieldInfo))
        Me.New(sCode, bSuccess, sMessage)
        _FieldsChanged = lstFieldsChanged
    End Sub

    ''' <summary>
    ''' Does not chain to the two-argument constructor, but the property initializers still run. So
    ''' FieldsChanged is an empty list here, and RowNumber takes iRowNumber instead of -1.
    ''' </summary>
    Public Sub New(sCode As String, bSuccess As Boolean, sMessage As String, iRowNumber As Integer)
        _Code = sCode
        _Success = bSuccess
        _Message = sMessage
        _RowNumber = iRowNumber
    End Sub

End Class

Public Class clsTaskResult
    Public Property ProcessedFile As String
    Public Property CreatedFile As String
    Public Property TimedOut As Boolean
    Public Property AbortedEarly As Boolean

End Class
