' Fills XtraEditors repository combo boxes with clsGenericSimpleGridObject items and finds items
' in them again. One fill method reads rows from any table through a generated SELECT, and the
' other reads rows from a named parameter list. Both can put an optional blank entry with ID 0
' first and sort the rows by Numfield1. Lookup helpers map a selected object, an ID or an enum
' value back to an item, and on a miss they return a fresh empty object instead of Nothing. The
' connection object given to the constructor supplies data access, parameters and error reporting
' for every member.
Imports DevExpress.XtraEditors.Repository

Public Class clsXtraGridEditorHelper

    ''' <summary>
    ''' Set only in the constructor. Every member uses it for queries and for Err_Handler calls.
    ''' </summary>
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

    ''' <summary>
    ''' Loads ID plus the chosen code, description and enum columns from TableName and turns each
    ''' row into a combo item. The caller provides the table and column names as SQL text, and they
    ''' are inserted exactly as given.
    ''' </summary>
    Public Sub InitTableObjectComboBox(ByVal cbComboEditor As RepositoryItemComboBox, ByVal TableName As String, ByVal CodeField As String, ByVal DescField As String, ByVal EnumField As String, Optional ByVal sEmptyEntryName As String = "", Optional bUseCodeForToString As Boolean = False)

        Try
            Dim sSql As String = ""

            sSql = ""
            sSql += " SELECT " & vbCrLf
            sSql += " ID " & vbCrLf
            ' Empty field names are replaced with constants under the same aliases, so Code,
            ' Description and Numfield1 always exist for the loop below, which reads them by name.
            If CodeField = "" Then
                sSql += " ,'' AS Code " & vbCrLf
            Else
                sSql += " ," & CodeField & " AS Code " & vbCrLf
            End If
            If DescField = "" Then
                sSql += " ,'' AS Description " & vbCrLf
            Else
                sSql += " ," & DescField & " AS Description " & vbCrLf
            End If
            If EnumField = "" Then
                sSql += " ,0 AS Numfield1 " & vbCrLf
            Else
                sSql += " ," & EnumField & " AS Numfield1 " & vbCrLf
            End If
            sSql += " FROM " & TableName & vbCrLf

            Dim oDataView As System.Data.DataView = _typConnection.dbcConnector.GetDataView(sSql)
            ' Only an error aborts and leaves the existing items untouched. An empty result still
            ' clears the list and may add the blank entry.
            Dim iRes As LANTAVIA.Enums.TrueFalseErrorType = _typConnection.dbcConnector.DatasetIsEmpty(oDataView.Table.DataSet)

            If iRes = LANTAVIA.Enums.TrueFalseErrorType.Err Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If

            cbComboEditor.Items.Clear()

            Dim cgso As clsGenericSimpleGridObject
            ' The blank entry sets both Code and Description to the given text, so it shows that
            ' text whether ToString uses the code or the description.
            If sEmptyEntryName <> "" Then
                cgso = New clsGenericSimpleGridObject(_typConnection, bUseCodeForToString)
                cgso.ID = 0
                cgso.Code = sEmptyEntryName
                cgso.Description = sEmptyEntryName
                cgso.Enum = 0
                cbComboEditor.Items.Add(cgso)
            End If

            ' Sorts by the enum column. When no EnumField is given every row has 0, so the sort
            ' has no ordering effect.
            oDataView.Sort = "Numfield1"

            For Each row As System.Data.DataRowView In oDataView
                cgso = New clsGenericSimpleGridObject(_typConnection, bUseCodeForToString)
                cgso.ID = CLng(row.Item("ID"))
                cgso.Code = CStr(row.Item("Code"))
                cgso.Description = CStr(row.Item("Description"))
                cgso.Enum = CInt(row.Item("Numfield1"))
                cbComboEditor.Items.Add(cgso)
            Next

            ' DisableTextEditor limits the editor to picking from the list, so the user cannot
            ' type a value that isn't one of the added objects.
            cbComboEditor.LookAndFeel.UseWindowsXPTheme = True
            cbComboEditor.LookAndFeel.UseDefaultLookAndFeel = True
            cbComboEditor.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the combo from the parameter list named ascParamName, optionally limited to active
    ''' entries and to rows matching RowFilter. It also copies Numfield1 and Flagfield1 onto each
    ''' item.
    ''' </summary>
    Public Sub InitParamObjectComboBox(ByVal ascParamName As String, ByVal cbComboEditor As RepositoryItemComboBox, Optional ByVal sEmptyEntryDescription As String = "", Optional ByVal bUseCodeForToString As Boolean = False, Optional ByVal RowFilter As String = "", Optional ByVal ActiveOnly As Boolean = True)

        Try

            Dim oDataView As System.Data.DataView = _typConnection.prmParameters.GetParamDataView(ascParamName, ActiveOnly, False)
            cbComboEditor.Items.Clear()

            Dim cgso As clsGenericSimpleGridObject
            If sEmptyEntryDescription <> "" Then
                cgso = New clsGenericSimpleGridObject(_typConnection, bUseCodeForToString)
                cgso.ID = 0
                ' Here the blank entry's Code stays empty, so in code display mode it appears as
                ' an empty line, unlike the table variant.
                cgso.Code = ""
                cgso.Description = sEmptyEntryDescription
                cgso.Enum = 0
                cgso.Numfield1 = 0
                cgso.Flagfield1 = 0
                cbComboEditor.Items.Add(cgso)
            End If

            oDataView.Sort = "Numfield1"
            ' RowFilter uses DataView expression syntax, and the default empty string shows every
            ' row. It narrows the sorted view before the loop enumerates it.
            oDataView.RowFilter = RowFilter
            For Each row As System.Data.DataRowView In oDataView
                cgso = New clsGenericSimpleGridObject(_typConnection, bUseCodeForToString)
                cgso.ID = CLng(row.Item("ID"))
                cgso.Code = CStr(row.Item("Code"))
                cgso.Description = CStr(row.Item("Description"))
                ' Enum and Numfield1 both come from the Numfield1 column, so the same number is
                ' held once as Integer and once as Long.
                cgso.Enum = CInt(row.Item("Numfield1"))
                cgso.Numfield1 = CLng(row.Item("Numfield1"))
                cgso.Flagfield1 = CInt(row.Item("Flagfield1"))
                cbComboEditor.Items.Add(cgso)
            Next

            cbComboEditor.LookAndFeel.UseWindowsXPTheme = True
            cbComboEditor.LookAndFeel.UseDefaultLookAndFeel = True
            cbComboEditor.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Turns a combo's selected value into an item. Nothing or any other type yields a new empty
    ''' object with ID 0, so callers never receive Nothing.
    ''' </summary>
    Public Function GetParamGridObject(ByVal obj As Object) As clsGenericSimpleGridObject

        Dim cgso As New clsGenericSimpleGridObject(_typConnection)

        Try
            If obj Is Nothing Then Return cgso
            ' Compares exact types, so an instance of a derived class is not accepted here.
            If obj.GetType Is GetType(clsGenericSimpleGridObject) Then
                cgso = CType(obj, clsGenericSimpleGridObject)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cgso

    End Function

    ''' <summary>
    ''' Returns the first item whose ID matches, or a new empty object when none does. Asking for ID
    ''' 0 returns the blank entry when one was added.
    ''' </summary>
    Public Function GetParamGridObjectFromID(ByVal control As RepositoryItemComboBox, ByVal ID As Long) As clsGenericSimpleGridObject

        Dim cgso As New clsGenericSimpleGridObject(_typConnection)

        Try

            For Each o As Object In control.Items
                Dim objCur As clsGenericSimpleGridObject = CType(o, clsGenericSimpleGridObject)
                If objCur.ID = ID Then
                    cgso = objCur
                    Exit For
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cgso

    End Function

    ''' <summary>
    ''' Searches by the Enum member, comparing its integer value with eEnum. It returns the first
    ''' match or a new empty object.
    ''' </summary>
    Public Function GetParamGridObjectFromEnum(ByVal control As RepositoryItemComboBox, ByVal eEnum As LANTAVIA.Enums.eShortMonthDayAction) As clsGenericSimpleGridObject

        Dim cgso As New clsGenericSimpleGridObject(_typConnection)

        Try

            For Each o As Object In control.Items
                Dim objCur As clsGenericSimpleGridObject = CType(o, clsGenericSimpleGridObject)
                If objCur.Enum = eEnum Then
                    cgso = objCur
                    Exit For
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cgso

    End Function

    ''' <summary>
    ''' Stores the connection that every other member relies on.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            _typConnection = typConnection
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class

''' <summary>
''' Plain data holder used as a combo box item. The list shows the string that ToString returns.
''' </summary>
Public Class clsGenericSimpleGridObject

    Public ID As Long
    Public Code As String
    Public Description As String
    Public [Enum] As Integer
    Public UseCodeToString As Boolean
    Public Numfield1 As Long
    Public Flagfield1 As LANTAVIA.Enums.YesNoType

    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

    ''' <summary>
    ''' Chooses the displayed text. For example, Code "EUR" with Description "Euro" shows "Euro"
    ''' unless UseCodeToString is True.
    ''' </summary>
    Public Overrides Function ToString() As String

        If UseCodeToString Then
            Return Code
        Else
            Return Description
        End If

    End Function

    ''' <summary>
    ''' Creates an item that displays its Description.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            _typConnection = typConnection
            UseCodeToString = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Lets callers choose between code and description display at creation, which the fill methods
    ''' pass through from their bUseCodeForToString argument.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal UseCodeInToString As Boolean)

        Try
            _typConnection = typConnection
            UseCodeToString = UseCodeInToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
