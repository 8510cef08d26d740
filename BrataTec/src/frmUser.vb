' Part of a user-editing form: it releases the designer's component container on disposal,
' declares the contact-detail input controls, and holds the form's state. That state includes two
' separately created user entities, an opening mode, a lock type ID, a browse textbox and a
' loading flag.
Imports System.ComponentModel
Imports DBStructure
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CommonLibrary
Imports DBConnector.DBConnection
Imports LANTAVIA_DX_Controls
Imports Multilingual
Imports DevExpress.XtraGrid.Views.Grid
Imports LANTAVIAGrid
Imports DevExpress.Data
Imports LANTAVIA.Interfaces
Imports LANTAVIA_DX_TreeList
Imports LANTAVIA.InterfacesWin

Partial Public Class frmUser
    Inherits LANTAVIA_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit Dispose call, not when the finalizer runs.
        If disposing Then
            ' Guards against a form whose component container was never created.
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        ' The base form's cleanup runs on both the disposing and the finalizer path.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets event handlers bind to these controls through Handles clauses.
    ''' </summary>
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtNotes As LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox
    Friend WithEvents txtWebsite As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtEmail As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtFax As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtMobilePhone As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtCountry As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtTelephone2 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtTelephone1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtPostCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtState As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox

#Region "Constructors"

    ''' <summary>
    ''' Controls exist only after InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Variables"

    ''' <summary>
    ''' Shared, so one value is held for all instances of the form.
    ''' </summary>
    Private Shared _typDefaultValueVar As clsDefaultValueVar
    ''' <summary>
    ''' Each entity field starts with its own new instance, so the two never begin as the same
    ''' object.
    ''' </summary>
    Private _typUser As LANTAVIA.Entities.cls_User = New cls_User()
    Private _typOriginalUser As LANTAVIA.Entities.cls_User = New cls_User()
    Private _eMode As LANTAVIA.Enums.enumFormOpeningMode
    Private _iTopHiddenFields As Integer
    Private _lLockTypeID As Long
    Private _txtBrowseBox As LANTAVIA_DX_Textbox_Advanced = New LANTAVIA_DX_Textbox_Advanced
    Private _bIsLoading As Boolean

#End Region

End Class
