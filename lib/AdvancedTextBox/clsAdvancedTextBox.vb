''' <summary>
''' The lookup behind the advanced text boxes (AdvancedTextBox here and
''' LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced): finds one record by ID, code or
''' description through the box's iGetDetails object, the [Param] rows of ParamName or else the
''' rows of the listing form named by MenuName, and lets the user browse for one in that listing.
''' </summary>
Public Class clsAdvancedTextBox

    Public Property CentralHandler As CentralHandlerLibrary.IHandler
    Public Property DetailsObject As iGetDetails
    Public Property MenuName As String = ""
    Public Property ParamName As String = ""
    Public Property SearchField1Value As String = ""
    Public Property SearchField2Value As String = ""
    ''' <summary>Values a listing form puts in place of its %NAME% markers.</summary>
    Public ReadOnly Property SearchConditions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ' Result of the last successful lookup
    Public Property ID As Long
    Public Property Code As String = ""
    Public Property Description As String = ""
    Public Property NumericValue As Double

    ''' <summary>
    ''' Looks up one record. eSearch says which of lID, sCode and sDescription is the key. True
    ''' when exactly one record was found; ID, Code and Description then hold it.
    ''' </summary>
    Public Function Find(ByVal lID As Long, ByVal sCode As String, ByVal sDescription As String, ByVal eSearch As eSearchField) As Boolean
        Try
            If DetailsObject IsNot Nothing Then
                Dim chlHandler As CentralHandlerLibrary.Handler = TryCast(CentralHandler, CentralHandlerLibrary.Handler)
                If DetailsObject.GetDetails(lID, sCode, sDescription, SearchField1Value, SearchField2Value, eSearch, chlHandler) Then
                    SetResult(lID, sCode, sDescription, NumericValue)
                    Return True
                End If
                Return False
            End If

            If ParamName <> "" Then
                Dim sCondition As String
                Dim oValue As Object
                Select Case eSearch
                    Case eSearchField.ID
                        sCondition = "[ID] = @Value"
                        oValue = lID
                    Case eSearchField.Description
                        sCondition = "[Description] = @Value"
                        oValue = If(sDescription, "")
                    Case Else
                        sCondition = "[Code] = @Value"
                        oValue = If(sCode, "")
                End Select
                Dim dtvRows As DataView = GetParamRows(sCondition, oValue)
                If dtvRows IsNot Nothing AndAlso dtvRows.Count = 1 Then
                    With dtvRows(0)
                        SetResult(CLng(.Item("ID")), .Item("Code").ToString, .Item("Description").ToString, Val(.Item("NumField1").ToString))
                    End With
                    Return True
                End If
                Return False
            End If

            If MenuName <> "" Then
                ' The rows of the listing that the browse opens: ID first, Code second
                Dim frmListing As Object = GetListing()
                If frmListing Is Nothing OrElse frmListing.GetType.GetProperty("dgListing") Is Nothing Then Return False
                Using CType(frmListing, Form)
                    frmListing.Initialise()
                    Dim dtvRows As DataView = TryCast(frmListing.dgListing.DataSource, DataView)
                    If dtvRows Is Nothing OrElse dtvRows.Table.Columns.Count < 2 Then Return False
                    Dim iDescription As Integer = dtvRows.Table.Columns.IndexOf("Description")
                    Dim iColumn As Integer = If(eSearch = eSearchField.ID, 0, If(eSearch = eSearchField.Description, iDescription, 1))
                    Dim sValue As String = If(eSearch = eSearchField.ID, lID.ToString, If(eSearch = eSearchField.Description, sDescription, sCode))
                    If iColumn < 0 Then Return False
                    Dim drvFound As DataRowView = Nothing
                    For Each drvRow As DataRowView In dtvRows
                        If Not String.Equals(drvRow(iColumn).ToString, If(sValue, ""), StringComparison.OrdinalIgnoreCase) Then Continue For
                        If drvFound IsNot Nothing Then Return False
                        drvFound = drvRow
                    Next
                    If drvFound Is Nothing Then Return False
                    ' As the browse: the listing hands back the ID and the code
                    SetResult(CLng(Val(drvFound(0).ToString)), drvFound(1).ToString, "", NumericValue)
                    Return True
                End Using
            End If
        Catch ex As Exception
            ReportError(ex)
        End Try
        Return False
    End Function

    ''' <summary>The listing form of MenuName, holding the lookup's conditions for its query; Nothing when there is none.</summary>
    Private Function GetListing() As Object
        If CentralHandler Is Nothing Then Return Nothing
        Dim oHandler As Object = CentralHandler
        Dim frmListing As Object = oHandler.ApplicationObject.GetForm(MenuName)
        If frmListing Is Nothing Then Return Nothing
        ' A listing takes the lookup's conditions for its query
        If frmListing.GetType.GetProperty("SearchConditions") IsNot Nothing Then
            frmListing.SearchConditions = New Dictionary(Of String, Object)(SearchConditions, StringComparer.OrdinalIgnoreCase)
            frmListing.SearchField1Value = SearchField1Value
            frmListing.SearchField2Value = SearchField2Value
        End If
        Return frmListing
    End Function

    ''' <summary>
    ''' Lets the user pick a record: the listing form of MenuName, or for ParamName a list of its
    ''' [Param] rows that contain sFilter. True when one was chosen.
    ''' </summary>
    Public Function Browse(ByVal ctlOwner As Control, ByVal sFilter As String) As Boolean
        Try
            If MenuName <> "" Then
                Dim frmListing As Object = GetListing()
                If frmListing Is Nothing Then Return False
                Dim dlgResult As DialogResult
                If ctlOwner IsNot Nothing AndAlso ctlOwner.FindForm IsNot Nothing Then
                    dlgResult = CType(frmListing, Form).ShowDialog(ctlOwner.FindForm)
                Else
                    dlgResult = CType(frmListing, Form).ShowDialog()
                End If
                If dlgResult <> DialogResult.OK Then Return False
                Dim lChosen As Long = CLng(Val(frmListing.ID))
                If lChosen = 0 Then Return False
                If Find(lChosen, "", "", eSearchField.ID) Then Return True
                ' No details object: take what the listing returned
                SetResult(lChosen, CStr(frmListing.Code), "", NumericValue)
                Return True
            End If

            If ParamName <> "" Then
                Dim sCondition As String = ""
                If sFilter <> "" Then sCondition = "([Code] LIKE @Value OR [Description] LIKE @Value)"
                Dim dtvRows As DataView = GetParamRows(sCondition, "%" & sFilter & "%")
                If dtvRows Is Nothing Then Return False
                If dtvRows.Count = 0 AndAlso sCondition <> "" Then dtvRows = GetParamRows("", Nothing)
                If dtvRows Is Nothing OrElse dtvRows.Count = 0 Then Return False
                If dtvRows.Count = 1 AndAlso sCondition <> "" Then
                    ' A single row containing the text is taken without asking
                    With dtvRows(0)
                        SetResult(CLng(.Item("ID")), .Item("Code").ToString, .Item("Description").ToString, Val(.Item("NumField1").ToString))
                    End With
                    Return True
                End If
                Using frmPick As New frmSelect(ParamName, dtvRows)
                    If frmPick.ShowDialog() <> DialogResult.OK OrElse frmPick.SelectedRow Is Nothing Then Return False
                    With frmPick.SelectedRow
                        SetResult(CLng(.Item("ID")), .Item("Code").ToString, .Item("Description").ToString, Val(.Item("NumField1").ToString))
                    End With
                End Using
                Return True
            End If
        Catch ex As Exception
            ReportError(ex)
        End Try
        Return False
    End Function

    Public Sub Clear()
        SetResult(0, "", "", 0)
    End Sub

    Private Sub SetResult(ByVal lID As Long, ByVal sCode As String, ByVal sDescription As String, ByVal dNumericValue As Double)
        ID = lID
        Code = If(sCode, "")
        Description = If(sDescription, "")
        NumericValue = dNumericValue
    End Sub

    ''' <summary>The [Param] rows of ParamName that meet sCondition (none: all of them); @Value is oValue.</summary>
    Private Function GetParamRows(ByVal sCondition As String, ByVal oValue As Object) As DataView
        Dim oHandler As Object = CentralHandler
        If oHandler Is Nothing OrElse oHandler.DatabaseObject Is Nothing Then Return Nothing
        Dim sSQL As String = "SELECT [ID], [Code], [Description], [NumField1] FROM [Param] WHERE [Param] = @ParamName"
        If sCondition <> "" Then sSQL &= " AND " & sCondition
        sSQL &= " ORDER BY [Code]"
        Dim dtbRows As DataTable = clsGeneral.GetDataTable(oHandler.DatabaseObject, sSQL, "@ParamName", ParamName, "@Value", oValue)
        If dtbRows Is Nothing Then Return Nothing
        Return dtbRows.DefaultView
    End Function

    Private Sub ReportError(ByVal ex As Exception)
        If CentralHandler IsNot Nothing Then
            CentralHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Else
            Throw ex
        End If
    End Sub

End Class
