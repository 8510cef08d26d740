' On load, runs a database procedure and then sets up the listing, handing the base form a print
' object, the connection's error handler and this form as its query source. Mode sets the form's
' name and caption, and Generate_Where builds the filter from the checkbox.
Imports System.Reflection
Imports LANTAVIAGrid
Imports DBConnector
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

Partial Public Class frmClientPrefValuesListing
    Implements iQueryGeneration

    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' This call is required by the Windows Form Designer.
        ' Add any initialization after the InitializeComponent() call.
        MyBase.New()
        _typConnection = typConnection
        InitializeComponent()
    End Sub

    Public Overrides Property Mode() As LANTAVIA.Enums.enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal Value As LANTAVIA.Enums.enumFormOpeningMode)
            MyBase.Mode = Value
            ' Only Listbox and Listing change the name and caption; any other mode keeps the
            ' current ones.
            If Value = LANTAVIA.Enums.enumFormOpeningMode.Listbox Then
                Me.Name = "frmClientPrefValuesListbox"
                Me.Text = "Client Pref Values"
            End If
            If Value = LANTAVIA.Enums.enumFormOpeningMode.Listing Then
                Me.Name = "frmClientPrefValuesListing"
                Me.Text = "Client Pref Values - Listing"
            End If
        End Set
    End Property

    Private Sub frmClientPrefValuesListing_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' sProc = SETUP AVAILABILITY FOR LISTING / CHECK CLIENT PREF VALUES
            _typConnection.dbcConnector.ExecSQL("EXEC dbo.PopulateClientPrefDefaultDesc ")
            Initialise()
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Initialise()
        Try
            Dim typPrint As New clsPrintObject
            CentralHandler = _typConnection.chlHandler()
            PrintObject = typPrint
            ' Registers this form, through iQueryGeneration, as the source of the WHERE text from
            ' Generate_Where.
            QueryObject = Me
            ' The base Initialise is called last, after the handler, print object and query object
            ' are assigned.
            MyBase.Initialise()
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function Generate_Where() As String Implements LANTAVIAGrid.iQueryGeneration.Generate_Where
        Try
            Dim sSql As String = ""

            If chkInvalidOnly.Checked = True Then
                If sSql <> "" Then
                    sSql = sSql & " AND "
                End If
                ' When checked, keeps rows whose DefaultID is positive but whose DefaultCode is
                ' null or empty; when unchecked, the function returns an empty string.
                sSql = sSql & " DefaultID > 0 AND ISNULL(DefaultCode, '') = '' "
            End If

            Generate_Where = sSql
        Catch ex As Exception
            _typConnection.chlHandler().Err_Handler(MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
    End Function
End Class
