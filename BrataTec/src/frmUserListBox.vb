' Lists users in a grid form built on AdvancedSearch.Listing and supplies that listing's WHERE
' clause itself. Setting Mode renames and retitles the form, and Listing mode also adds Edit and
' View grid menus. Those menus open a frmUser for the selected row. On load, Initialise registers
' this form as the query object before base initialisation runs. The PDAUserCode column is then
' hidden when the remote data capture module is not installed. Generate_Where combines the
' active-only checkbox, a caller-supplied condition and the warehouse restriction.
' ListboxModeGridConfigOverride must be set before Mode, because the Mode setter reads it at that
' moment.
Imports LANTAVIAGrid
Imports CentralHandlerLibrary
Imports DBStructure
Imports Multilingual.clsTranslation
Imports DBConnector
Imports AdvancedTextBox
Imports CommonLibrary.CommonLibrary.clsCommonFunctions
Imports LANTAVIA.Entities
Public Class frmUserListBox
    Inherits AdvancedSearch.Listing
    Implements LANTAVIAGrid.iQueryGeneration

#Region "Private Constant/Variable Declarations"
    ''' <summary>
    ''' Replaces "frmUserListbox" as the form name in Listbox mode; it is read only inside the Mode
    ''' setter.
    ''' </summary>
    Private _sListboxModeGridConfigOverride As String
    ''' <summary>
    ''' Extra condition ANDed into Generate_Where's result; if unset or empty it adds nothing, since
    ''' VB compares Nothing equal to "".
    ''' </summary>
    Private _sAppendToWhereClause As String
#End Region
#Region "Constructor"
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer
        InitializeComponent()

    End Sub
#End Region

    Public Overrides Property Mode As LANTAVIA.Enums.enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(value As LANTAVIA.Enums.enumFormOpeningMode)
            MyBase.Mode = value

            If value = LANTAVIA.Enums.enumFormOpeningMode.Listbox Then
                ' An override that was never assigned is Nothing, which equals "" here, so it also
                ' falls back to the default name.
                If _sListboxModeGridConfigOverride = "" Then
                    Me.Name = "frmUserListbox"

                Else
                    Me.Name = _sListboxModeGridConfigOverride
                End If
                Me.Text = "User"
            End If


            If value = LANTAVIA.Enums.enumFormOpeningMode.Listing Then
                Me.Name = "frmUserListing"
                Me.Text = "User - Listing"


                InitialiseContextMenu()
            End If

        End Set
    End Property

    Public WriteOnly Property ListboxModeGridConfigOverride As String
        Set(value As String)
            _sListboxModeGridConfigOverride = value
        End Set
    End Property

    Public WriteOnly Property AppendToWhereClause As String
        Set(value As String)
            _sAppendToWhereClause = value
        End Set
    End Property


#Region "********************  Context Menu Processing - Start   **********************"


    ''' <summary>
    ''' The menu keys "mnuedituser" and "mnuviewuser" match the names the click handlers pass to
    ''' GetMenuForm.
    ''' </summary>
    Private Sub InitialiseContextMenu()

        Try
            'MENU EVENTS
            dgListing.AddNewMenu("Edit", "mnuEdit", "mnuedituser", True, New DevExpress.XtraBars.ItemClickEventHandler(AddressOf mEdit_Click), False, "", False)
            dgListing.AddNewMenu("View", "mnuView", "mnuviewuser", True, New DevExpress.XtraBars.ItemClickEventHandler(AddressOf mView_Click), False, "", False)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
   
    Private Sub mEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            With dgListing
                'quit if no row selected (for instance the list is empty)
                If .CurrentRowIndex < 0 Then Exit Sub
                ' Column 0 is read as the user ID and column 1 as the username, so both handlers
                ' depend on that grid column order; a null or blank ID does nothing.
                If IsDBNull(.Item(.CurrentRowIndex, 0)) = True Then Exit Sub
                If Trim(.Item(.CurrentRowIndex, 0)).Length >= 1 Then
                    Dim oEntity As New cls_User

                    oEntity.ID = CLng(.Item(.CurrentRowIndex, 0))
                    oEntity.Username = CStr(.Item(.CurrentRowIndex, 1))
                    Dim frmDetails As frmUser = gchlHandler.ApplicationObject.GetMenuForm("mnuedituser", False)
                    ' When GetMenuForm returns Nothing, no form is shown and no error is raised.
                    If Not IsNothing(frmDetails) Then
                        With frmDetails
                            ' User is assigned before Show so the details form has the row's ID
                            ' and username when it opens.
                            .User = oEntity
                            .Show()
                        End With
                    End If

                End If
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

   
    ''' <summary>
    ''' Mirrors mEdit_Click except that the details form comes from the "mnuviewuser" menu entry.
    ''' </summary>
    Private Sub mView_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            With dgListing
                'quit if no row selected (for instance the list is empty)
                If .CurrentRowIndex < 0 Then Exit Sub
                If IsDBNull(.Item(.CurrentRowIndex, 0)) = True Then Exit Sub
                If Trim(.Item(.CurrentRowIndex, 0)).Length >= 1 Then
                    Dim oEntity As New cls_User

                    oEntity.ID = CLng(.Item(.CurrentRowIndex, 0))
                    oEntity.Username = CStr(.Item(.CurrentRowIndex, 1))
                    Dim frmDetails As frmUser = gchlHandler.ApplicationObject.GetMenuForm("mnuviewuser", False)
                    If Not IsNothing(frmDetails) Then
                        With frmDetails
                            .User = oEntity
                            .Show()
                        End With
                    End If
                End If
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

    Private Sub frmUserListBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Initialise runs first, and only then is PDAUserCode hidden when IsModuleInst reports
            ' the remote data capture module absent.
            Initialise()
            'hide pda field if not installed
            If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_Remote_Data_Capture, gtypConnection, False) Then
                DBStructure.clsCommonFunctions.HideColumn(Me.dgListing, "PDAUserCode", gtypConnection)
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Initialise()
        Try
            ' QueryObject is set to this form, which implements iQueryGeneration, and the other
            ' base properties are set before MyBase.Initialise is called.
            MyBase.QueryObject = Me  ' 02 12 16
            MyBase.CentralHandler = gchlHandler ' 02 12 16
            MyBase.PrintObject = New AdvancedSearch.clsPrintingClass   ' 02 12 16
            MyBase.Initialise() ' 02 12 16
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub chkActive_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkActive.CheckedChanged
        Try
            ' Re-listing only while visible means changing the checkbox before the form is shown
            ' does not run a query.
            If Me.Visible = True Then
                Me.ListData()
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function Generate_Where() As String Implements LANTAVIAGrid.iQueryGeneration.Generate_Where
        Dim sWhere As String = ""
        Try
            ' With ShowAllUsers, every exact uppercase "INNER JOIN" in the grid's SQL becomes
            ' "LEFT JOIN", so users without a matching joined row are kept. The change is written
            ' back to SQL_Statement, so later calls find no INNER JOIN left to replace.
            If gchlHandler.SecurityObject.Permission("ShowAllUsers") = True Then
                Dim sSQL As String = dgListing.SQL_Statement 'get grid's sql select statement
                sSQL = sSQL.Replace("INNER JOIN", "LEFT JOIN") 'change grid's retrieve sql from inner join to left join.
                dgListing.SQL_Statement = sSQL
            End If
            ' Conditions are joined with AND only when sWhere already holds one, so there is no
            ' leading AND. For example, with the box checked, an appended "X = 1" and warehouse
            ' restriction on, the result is " Active = Y AND X = 1 AND  RestrictWarehouses = Y",
            ' where Y is the enumYes value.
            If chkActive.Checked = True Then
                sWhere = " Active = " & LANTAVIA.Enums.YesNoType.enumYes
            End If
            If _sAppendToWhereClause <> "" Then
                If sWhere <> "" Then
                    sWhere &= " AND "
                End If
                sWhere &= _sAppendToWhereClause
            End If
            If gchlHandler.SecurityObject.RestrictToWarehouses = True Then
                If sWhere <> "" Then
                    sWhere &= " AND "
                End If
                sWhere &= " RestrictWarehouses = " & LANTAVIA.Enums.YesNoType.enumYes
            End If
        Catch ex As Exception
            ' After an error the handler is called and whatever was built so far is still
            ' returned, possibly "".
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sWhere
    End Function

End Class
