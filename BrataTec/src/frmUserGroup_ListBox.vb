' A searchable list of user groups built on the shared AdvancedSearch listing form. Setting Mode
' picks the form's name and caption, and listing mode also adds Edit and View entries to the
' grid's context menu. On load, Initialise registers this form as the query generator, then lets
' the base listing set itself up. The base listing then calls Generate_Where, whose filter depends
' on the Active checkbox. Each menu action reads the group ID from the selected row and opens the
' matching user group form.
Imports CentralHandlerLibrary.Handler
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIAGrid
Imports DevExpress.XtraBars
Imports AdvancedSearch
Imports DBConnector

Public Class frmUserGroup_ListBox
    Inherits AdvancedSearch.Listing
    Implements LANTAVIAGrid.iQueryGeneration

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' Select mode only renames the form, while listing mode also adds the context menu.
    ''' </summary>
    Public Overrides Property Mode() As enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal Value As enumFormOpeningMode)
            MyBase.Mode() = Value
            If Value = enumFormOpeningMode.fmoSelect Then
                Me.Name = "frmUserGroupListbox"
                Me.Text = "User Group"
            End If
            If Value = enumFormOpeningMode.fmoListing Then
                Me.Name = "frmUserGroupListing"
                Me.Text = "User Group - Listing"
                InitialiseContextMenu()
            End If
        End Set
    End Property

    Private Sub InitialiseContextMenu()
        Try
            ' The third argument is the menu key that mEdit_Click also passes to GetMenuForm.
            dgListing.AddNewMenu("Edit", "mnuEdit", "mnuusergroup_edit", True, AddressOf mEdit_Click, False, "", False)
            dgListing.AddNewMenu("View", "mnuView", "mnuusergroup_View", True, AddressOf mView_Click, False, "", False)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub mEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            With dgListing
                ' The ID is taken from column 0 of the current row. It is used only when a row is
                ' selected, the cell is not DBNull and Val gives at least 1. So "12" opens group
                ' 12, while text that Val reads as 0 does nothing.
                If .CurrentRowIndex >= 0 Then
                    If Not IsDBNull(.Item(.CurrentRowIndex, 0)) Then
                        If Val(.Item(.CurrentRowIndex, 0)) >= 1 Then

                            ' Only the ID is set on the new TB_UserGroup before it is passed to
                            ' the form.
                            Dim Obj As New TB_UserGroup
                            Obj.ID = Val(dgListing.Item(dgListing.CurrentRowIndex, 0))

                            Dim frmFrmUserGroup As frmUserGroup = CType(gchlHandler.ApplicationObject.GetMenuForm("mnuusergroup_edit", False), frmUserGroup)
                            ' If GetMenuForm returns Nothing, the click does nothing more.
                            If Not IsNothing(frmFrmUserGroup) Then
                                frmFrmUserGroup.UserGroup = Obj
                                frmFrmUserGroup.Show()
                            End If
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub mView_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            With dgListing
                If .CurrentRowIndex >= 0 Then
                    If Not IsDBNull(.Item(.CurrentRowIndex, 0)) Then
                        If Val(.Item(.CurrentRowIndex, 0)) >= 1 Then

                            Dim Obj As New TB_UserGroup
                            Obj.ID = Val(dgListing.Item(dgListing.CurrentRowIndex, 0))

                            ' The form is found by the same kind of menu key as in mEdit_Click,
                            ' but with the view key instead.
                            Dim frmFrmUserGroup As frmUserGroup = CType(gchlHandler.ApplicationObject.GetMenuForm("mnuusergroup_view", False), frmUserGroup)
                            If Not IsNothing(frmFrmUserGroup) Then
                                frmFrmUserGroup.UserGroup = Obj
                                frmFrmUserGroup.Show()
                            End If
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub frmUserGroup_ListBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            Initialise()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Overrides Sub Initialise()

        Try

            ' These are assigned before MyBase.Initialise runs, so the base setup already has the
            ' query source, handler and printer.
            QueryObject = Me
            CentralHandler = gchlHandler
            PrintObject = New AdvancedSearch.clsPrintingClass
            MyBase.Initialise()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub chkActive_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActive.CheckedChanged
        Try

            ' Reloading only when the form is visible stops checkbox changes made during setup
            ' from starting a query.
            If Me.Visible = True Then
                ListData()
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Function Generate_Where() As String Implements LANTAVIAGrid.iQueryGeneration.Generate_Where
        Dim FilterString As String = ""
        Try


            ' When the box is checked, the filter is " Active = 1". Otherwise, or if an error
            ' occurs, the empty starting string is returned.
            If chkActive.Checked = True Then
                FilterString = " Active = " & 1
            End If


        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return FilterString

    End Function

End Class
