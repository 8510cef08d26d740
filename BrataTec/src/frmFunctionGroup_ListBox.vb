' Lists function groups in a grid built on AdvancedSearch.Listing, in either list-box or listing
' mode, with a web variant chosen by _bIsWebGroup. Setting Mode renames the form and sets its
' caption, and in listing mode adds Edit and View context menu entries to dgListing. Those entries
' read the group ID from column 0 of the current row, open a menu form found by key and pass it a
' TB_FunctionGroup carrying that ID. The form registers itself as the query object, and its
' Generate_Where supplies the active-only filter. IsWebGroup must be set before Mode, because the
' Mode setter reads the flag to build names and menu keys.
Imports System.Windows.Forms
Imports LANTAVIAGrid
Imports CentralHandlerLibrary

Public Class frmFunctionGroup_ListBox
    Inherits AdvancedSearch.Listing
    Implements LANTAVIAGrid.iQueryGeneration

    Public _bIsWebGroup As Boolean

    Public Overloads Overrides Property Mode() As LANTAVIA.Enums.enumFormOpeningMode
        Get
            Mode = MyBase.Mode
        End Get

        Set(ByVal Value As LANTAVIA.Enums.enumFormOpeningMode)
            MyBase.Mode = Value
            Dim sModuleName As String = ""
            Dim sFormName As String = ""
            ' The flag is read only at the moment Mode is set, so for a web group in Listing mode
            ' Name becomes "frmWebFunctionGroupListing" and the caption "Web Function Group -
            ' Listing".
            If _bIsWebGroup Then
                sFormName = "Web "
                sModuleName = "Web"
            End If

            If Value = LANTAVIA.Enums.enumFormOpeningMode.ListBox Then
                Name = "frm" & sModuleName & "FunctionGroupListbox"
                Me.Text = sFormName & "Function Group"
            ElseIf Value = LANTAVIA.Enums.enumFormOpeningMode.Listing Then
                Name = "frm" & sModuleName & "FunctionGroupListing"
                Me.Text = sFormName & "Function Group - Listing"
                ' Context menu entries are added only in Listing mode; list-box mode gets no Edit
                ' or View entries.
                InitialiseContextMenu()
            End If
        End Set
    End Property

    Public Property IsWebGroup() As Boolean
        Get
            IsWebGroup = _bIsWebGroup
        End Get

        Set(ByVal Value As Boolean)
            _bIsWebGroup = Value
        End Set
    End Property


    Private Sub InitialiseContextMenu()
        Try
            Dim sModuleName As String = ""
            If _bIsWebGroup Then sModuleName = "web"

            ' The third argument is the menu key, lowercase "web" inserted for web groups, e.g.
            ' "mnuwebfunctiongroup_edit".
            dgListing.AddNewMenu("Edit", "mnuEdit", "mnu" & sModuleName & "functiongroup_edit", True, AddressOf mEdit_Click, False, "", False)
            dgListing.AddNewMenu("View", "mnuView", "mnu" & sModuleName & "functiongroup_View", True, AddressOf mView_Click, False, "", False)
        Catch exp As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub mEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sModuleName As String = ""
            If _bIsWebGroup Then sModuleName = "web"

            With dgListing
                ' Exits quietly when no row is selected, the ID cell is DBNull, or Val gives less
                ' than 1, which also covers non-numeric text since Val returns 0 for it.
                If .CurrentRowIndex < 0 Then Exit Sub
                If IsDBNull(.Item(.CurrentRowIndex, 0)) Then Exit Sub
                If Val(.Item(.CurrentRowIndex, 0)) < 1 Then Exit Sub

                Dim FunctionGroup As TB_FunctionGroup = Nothing
                FunctionGroup.ID = CLng(Val(.Item(.CurrentRowIndex, 0)))

                ' If GetMenuForm returns Nothing, nothing opens. A returned form that is not a
                ' frmFunctionGroup makes CType throw, and the Catch below reports it.
                Dim frm As Form = gchlHandler.ApplicationObject.GetMenuForm("mnu" & sModuleName & "functiongroup_edit", False)
                If Not IsNothing(frm) Then
                    With CType(frm, frmFunctionGroup)
                        .FunctionGroup = FunctionGroup
                        .Show()
                    End With
                End If
            End With
        Catch exp As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub mView_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sModuleName As String = ""
            If _bIsWebGroup Then sModuleName = "web"

            With dgListing
                If .CurrentRowIndex < 0 Then Exit Sub
                If IsDBNull(.Item(.CurrentRowIndex, 0)) Then Exit Sub
                If Val(.Item(.CurrentRowIndex, 0)) < 1 Then Exit Sub

                Dim FunctionGroup As TB_FunctionGroup = Nothing
                FunctionGroup.ID = CLng(Val(.Item(.CurrentRowIndex, 0)))

                ' Same steps as mEdit_Click; only the menu key differs, so both open a
                ' frmFunctionGroup and the key decides which form is returned.
                Dim frm As Form = gchlHandler.ApplicationObject.GetMenuForm("mnu" & sModuleName & "functiongroup_view", False)
                If Not IsNothing(frm) Then
                    With CType(frm, frmFunctionGroup)
                        .FunctionGroup = FunctionGroup
                        .Show()
                    End With
                End If
            End With
        Catch exp As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmFunctionGroup_ListBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Initialise()
        Catch exp As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overloads Overrides Sub Initialise()
        Try
            ' These are set before MyBase.Initialise so they are already in place while the base
            ' initialisation runs.
            QueryObject = Me
            CentralHandler = gchlHandler
            PrintObject = New AdvancedSearch.clsPrintingClass
            MyBase.Initialise()
        Catch exp As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub chkActive_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActive.CheckedChanged
        Try
            ' Relisting happens only once the form is visible, so changes to the checkbox before
            ' the form is shown do not query.
            If Visible Then ListData()
        Catch exp As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function Generate_Where() As String Implements LANTAVIAGrid.iQueryGeneration.Generate_Where
        Dim sWhere As String = ""
        Try
            If chkActive.Checked Then
                ' Gives the fragment " Active = 1" with a leading space and no WHERE keyword; when
                ' unchecked the empty string means no filter.
                sWhere &= " Active = " & 1
            End If
        Catch exp As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
        End Try
        Return sWhere
    End Function


End Class
