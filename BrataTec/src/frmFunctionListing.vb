' Sets up the function listing form on top of the shared Listing base form. The Mode setter
' renames and retitles the form depending on whether it opens as a selection list box. Load wires
' the global error handler and a printing object into the base, then runs the base initialisation.
Imports AdvancedSearch
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIAGrid

Public Class frmFunctionListing
    Inherits Listing

#Region " Private Properties "

#End Region

#Region " Public Properties "

    Public Overrides Property Mode() As enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal value As enumFormOpeningMode)
            MyBase.Mode = value

            ' Name and Text are reset on every Mode assignment, so changing Mode later also
            ' updates the title.
            If value = enumFormOpeningMode.SELECT_LISTBOX Then
                Name = "frmFunctionListbox"
                Text = "Function"
            Else
                Name = "frmFunctionListing"
                Text = "Function - Listing"
            End If
        End Set
    End Property

#End Region

#Region " Form Methods "

    Private Sub frmFunctionListing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Initialise()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Initialise()
        Try
            ' Assigned before the base Initialise call so both are in place when it runs.
            MyBase.CentralHandler = gchlHandler
            MyBase.PrintObject = New clsPrintingClass

            ' to call generic form load...
            MyBase.Initialise()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
