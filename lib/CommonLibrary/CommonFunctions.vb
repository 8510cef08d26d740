Imports System.Globalization

''' <summary>
''' General helpers of the screens and the data layer: values from key=value lists, numbers,
''' dates, colours, dataset defaults and form/grid handling. Grids and editors are taken as
''' Object (late bound), since they come from the UI libraries.
''' </summary>
Public Class CommonFunctions

    ''' <summary>The culture in which numbers are read and written (the user's language's).</summary>
    Public Property CurrentCulture As CultureInfo = CultureInfo.CurrentCulture

#Region " Values "
    ''' <summary>
    ''' The text after sKey in the first element that starts with it (ignoring case and leading
    ''' blanks), for example "localhost" from {"SERVER=localhost", ...} and "SERVER="; "" when no
    ''' element has the key.
    ''' </summary>
    Public Function GetValueFromArray(ByVal sArray() As String, ByVal sKey As String) As String
        If sArray Is Nothing Then Return ""
        For Each sElement As String In sArray
            If sElement Is Nothing Then Continue For
            Dim sTrimmed As String = sElement.Trim(" "c, """"c, vbTab(0), vbCr(0), vbLf(0))
            If sTrimmed.StartsWith(sKey, StringComparison.OrdinalIgnoreCase) Then
                Return sTrimmed.Substring(sKey.Length).Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The number in sValue (current culture, currency signs and grouping allowed), rounded to
    ''' iDecimals places; a negative iDecimals leaves it unrounded. Text that is no number is 0.
    ''' </summary>
    Public Function GetValue(ByVal sValue As String, ByVal iDecimals As Integer) As Decimal
        Dim decValue As Decimal = 0
        If Not Decimal.TryParse(If(sValue, "").Trim, NumberStyles.Any, CurrentCulture, decValue) Then
            If Not Decimal.TryParse(If(sValue, "").Trim, NumberStyles.Any, CultureInfo.InvariantCulture, decValue) Then decValue = 0
        End If
        If iDecimals >= 0 Then decValue = RoundNumber(decValue, iDecimals)
        Return decValue
    End Function

    ''' <summary>
    ''' Rounds half away from zero, as amounts are rounded on paper; a negative iDecimals leaves the
    ''' value unrounded, as GetValue does.
    ''' </summary>
    Public Function RoundNumber(ByVal decValue As Decimal, Optional ByVal iDecimals As Integer = 2) As Decimal
        If iDecimals < 0 Then Return decValue
        Return Math.Round(decValue, Math.Min(iDecimals, 28), MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' The value with as few of the given numbers of decimals as show it exactly (after rounding
    ''' to the largest), e.g. with 0, 2, 4: 5 gives "5", 5.5 gives "5.50", 5.125 gives "5.1250".
    ''' </summary>
    Private Function FormatSteps(ByVal decValue As Decimal, ByVal iSteps() As Integer) As String
        Dim decRounded As Decimal = RoundNumber(decValue, iSteps(iSteps.Length - 1))
        For Each iDecimals As Integer In iSteps
            If RoundNumber(decRounded, iDecimals) = decRounded Then Return decRounded.ToString("N" & iDecimals, CurrentCulture)
        Next
        Return decRounded.ToString("N" & iSteps(iSteps.Length - 1), CurrentCulture)
    End Function

    Public Function FormatCurrency(ByVal decValue As Decimal, ByVal iMinDecimals As Integer, ByVal iMaxDecimals As Integer) As String
        Return FormatSteps(decValue, {iMinDecimals, iMaxDecimals})
    End Function

    Public Function FormatQuantity(ByVal decValue As Decimal, ByVal iMinDecimals As Integer, ByVal iMidDecimals As Integer, ByVal iMaxDecimals As Integer) As String
        Return FormatSteps(decValue, {iMinDecimals, iMidDecimals, iMaxDecimals})
    End Function

    ''' <summary>
    ''' True when the value (a date, or a picker or editor holding one) is a real date: set, and
    ''' later than 1 January 1900.
    ''' </summary>
    Public Function ValidDate(ByVal objValue As Object) As Boolean
        Dim objDate As Object = GetControlValue(objValue)
        If objDate Is Nothing OrElse IsDBNull(objDate) OrElse Not IsDate(objDate) Then Return False
        Return CDate(objDate) > New Date(1900, 1, 1)
    End Function

    ''' <summary>The date part of a date picker's or date editor's value.</summary>
    Public Function GetCalendarDate(ByVal objPicker As Object) As Date
        Dim objDate As Object = GetControlValue(objPicker)
        If objDate Is Nothing OrElse IsDBNull(objDate) OrElse Not IsDate(objDate) Then Return Date.MinValue
        Return CDate(objDate).Date
    End Function

    ''' <summary>A DateTimePicker's Value, an editor's EditValue, or the value itself.</summary>
    Private Function GetControlValue(ByVal objValue As Object) As Object
        If TypeOf objValue Is DateTimePicker Then Return DirectCast(objValue, DateTimePicker).Value
        If TypeOf objValue Is Control Then
            Try
                Return objValue.EditValue
            Catch ex As MissingMemberException
                Return DirectCast(objValue, Control).Text
            End Try
        End If
        Return objValue
    End Function

    ''' <summary>
    ''' A colour from "RGB(r,g,b)" or a colour name; Color.Empty for an empty or unreadable text.
    ''' </summary>
    Public Function GetColour(ByVal sColour As String) As Color
        Try
            If String.IsNullOrEmpty(sColour) Then Return Color.Empty
            If sColour.Length > 3 AndAlso sColour.Substring(0, 3).ToUpper() = "RGB" Then
                Dim sParts() As String = sColour.Substring(4).Replace(")", "").Split(","c)
                Return Color.FromArgb(CInt(sParts(0)), CInt(sParts(1)), CInt(sParts(2)))
            End If
            Return Color.FromName(sColour)
        Catch ex As Exception
            Return Color.Empty
        End Try
    End Function

    ''' <summary>
    ''' At least 6 characters, with at least one letter and one digit.
    ''' </summary>
    Public Function ValidPassword(ByVal sPassword As String) As Boolean
        If sPassword Is Nothing OrElse sPassword.Length < 6 Then Return False
        Return sPassword.Any(Function(c) Char.IsLetter(c)) AndAlso sPassword.Any(Function(c) Char.IsDigit(c))
    End Function
#End Region

#Region " Datasets "
    Private Function GetTables(ByVal dtsDataset As DataSet, ByVal sTableName As String) As IEnumerable(Of DataTable)
        If dtsDataset Is Nothing Then Return New DataTable() {}
        If sTableName <> "" AndAlso dtsDataset.Tables.Contains(sTableName) Then Return {dtsDataset.Tables(sTableName)}
        Return dtsDataset.Tables.Cast(Of DataTable)()
    End Function

    Private Function GetDefaultValue(ByVal typType As Type) As Object
        If typType Is GetType(String) Then Return ""
        If typType Is GetType(Boolean) Then Return False
        If typType Is GetType(Date) Then Return DBNull.Value
        If typType Is GetType(Guid) OrElse typType Is GetType(Byte()) OrElse typType Is GetType(Object) Then Return DBNull.Value
        If typType.IsValueType Then Return Convert.ChangeType(0, typType)
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Gives every column of the table sTableName (all tables when "") the empty value of its
    ''' type as the default for new rows: "" for text, 0 for numbers, False for flags.
    ''' </summary>
    Public Sub SetDefault(ByVal dtsDataset As DataSet, Optional ByVal sTableName As String = "")
        For Each dtbTable As DataTable In GetTables(dtsDataset, sTableName)
            For Each dclColumn As DataColumn In dtbTable.Columns
                If Not dclColumn.AutoIncrement AndAlso Not dclColumn.ReadOnly Then dclColumn.DefaultValue = GetDefaultValue(dclColumn.DataType)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Replaces the nulls in the rows of sTableName (all tables when "") with the empty value of
    ''' the column's type, leaving dates and binary values null.
    ''' </summary>
    Public Sub MakeDefault(ByVal dtsDataset As DataSet, Optional ByVal sTableName As String = "")
        For Each dtbTable As DataTable In GetTables(dtsDataset, sTableName)
            For Each dclColumn As DataColumn In dtbTable.Columns
                Dim objDefault As Object = GetDefaultValue(dclColumn.DataType)
                If IsDBNull(objDefault) OrElse dclColumn.ReadOnly Then Continue For
                For Each drwRow As DataRow In dtbTable.Rows
                    If drwRow.RowState <> DataRowState.Deleted AndAlso IsDBNull(drwRow(dclColumn)) Then drwRow(dclColumn) = objDefault
                Next
            Next
        Next
    End Sub
#End Region

#Region " Grids and forms "
    ''' <summary>
    ''' Sets a grid column style's mapping name, header, width (0 hides it), alignment and null
    ''' text.
    ''' </summary>
    Public Sub SetGridCol(ByVal objColumn As Object, ByVal sMappingName As String, ByVal sHeaderText As String, ByVal iWidth As Integer,
                          ByVal eAlignment As HorizontalAlignment, Optional ByVal sNullText As String = "", Optional ByVal iStyle As Integer = 1)
        objColumn.MappingName = sMappingName
        objColumn.HeaderText = sHeaderText
        objColumn.Width = iWidth
        objColumn.Alignment = eAlignment
        objColumn.NullText = If(sNullText, "")
    End Sub

    ''' <summary>
    ''' As above, for a column of grid objGrid: the column joins the grid's table style (made with
    ''' the grid's first column), and the grid lays its columns out again.
    ''' </summary>
    Public Sub SetGridCol(ByVal objColumn As Object, ByVal sMappingName As String, ByVal sHeaderText As String, ByVal iWidth As Integer, ByVal objGrid As Object,
                          ByVal eAlignment As HorizontalAlignment, Optional ByVal sNullText As String = "", Optional ByVal iStyle As Integer = 1)
        SetGridCol(objColumn, sMappingName, sHeaderText, iWidth, eAlignment, sNullText, iStyle)
        If objGrid.TableStyles.Count = 0 Then objGrid.TableStyles.Add(Activator.CreateInstance(objGrid.TableStyles.GetType().BaseType.GetGenericArguments()(0), objGrid))
        objGrid.TableStyles(0).GridColumnStyles.Add(objColumn)
        objGrid.ReApplyGridColumnStyles()
    End Sub

    ''' <summary>As above, with the alignment named by LANTAVIA.Enums (same values).</summary>
    Public Sub SetGridCol(ByVal objColumn As Object, ByVal sMappingName As String, ByVal sHeaderText As String, ByVal iWidth As Integer,
                          ByVal eAlignment As LANTAVIA.Enums.HorizontalAlignment, Optional ByVal sNullText As String = "", Optional ByVal iStyle As Integer = 1)
        SetGridCol(objColumn, sMappingName, sHeaderText, iWidth, CType(CInt(eAlignment), HorizontalAlignment), sNullText, iStyle)
    End Sub

    ''' <summary>
    ''' Widens or narrows column iColumn of the grid's main view so that its visible columns fill
    ''' the grid's client width, never below iMinWidth.
    ''' </summary>
    Public Sub ResizeGrid(ByVal objGrid As Object, ByVal iColumn As Integer, ByVal iMinWidth As Integer)
        If objGrid Is Nothing OrElse objGrid.MainView Is Nothing OrElse iColumn < 0 Then Exit Sub
        Dim objColumns As Object = objGrid.MainView.Columns
        If iColumn >= CInt(objColumns.Count) Then Exit Sub
        Dim iOthers As Integer = 0
        For iIndex As Integer = 0 To CInt(objColumns.Count) - 1
            If iIndex <> iColumn AndAlso CBool(objColumns(iIndex).Visible) Then iOthers += CInt(objColumns(iIndex).Width)
        Next
        objColumns(iColumn).Width = Math.Max(iMinWidth, CInt(objGrid.ClientSize.Width) - iOthers - SystemInformation.VerticalScrollBarWidth)
    End Sub

    ''' <summary>True for the keys that open a look-up list: F4, or Alt+Down.</summary>
    Public Function IsBrowseKeyPressed(ByVal e As KeyEventArgs) As Boolean
        Return e.KeyCode = Keys.F4 OrElse (e.Alt AndAlso e.KeyCode = Keys.Down)
    End Function

    ''' <summary>On Enter, moves the focus from sender to the next control of the form.</summary>
    Public Sub GotoNextField(ByVal e As KeyEventArgs, ByVal sender As Object, ByVal frmForm As Form)
        If e.KeyCode <> Keys.Enter OrElse e.Shift OrElse e.Control Then Exit Sub
        frmForm.SelectNextControl(DirectCast(sender, Control), True, True, True, True)
        e.Handled = True
    End Sub

    ''' <summary>Makes every input control of the form read-only (or editable again).</summary>
    Public Sub ChangeReadonlyForm(ByVal frmForm As Control, ByVal bReadonly As Boolean)
        For Each ctlControl As Control In frmForm.Controls
            If TypeOf ctlControl Is TextBoxBase Then
                DirectCast(ctlControl, TextBoxBase).ReadOnly = bReadonly
            ElseIf TypeOf ctlControl Is ButtonBase OrElse TypeOf ctlControl Is ListControl OrElse TypeOf ctlControl Is DateTimePicker OrElse TypeOf ctlControl Is NumericUpDown Then
                If Not TypeOf ctlControl Is Button Then ctlControl.Enabled = Not bReadonly
            ElseIf ctlControl.HasChildren Then
                ChangeReadonlyForm(ctlControl, bReadonly)
            Else
                Try
                    Dim objControl As Object = ctlControl
                    objControl.ReadOnly = bReadonly
                Catch ex As MissingMemberException
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Asks for a file to save to, starting at sDefaultFilename; sFilename gets the chosen name.
    ''' False when the user cancels.
    ''' </summary>
    Public Function GetSaveAsFilename(ByVal dlgSave As Object, ByRef sFilename As String, ByVal sDefaultFilename As String, ByVal sFilter As String) As Boolean
        dlgSave.Filter = sFilter
        dlgSave.FileName = IO.Path.GetFileName(If(sDefaultFilename, ""))
        Dim sFolder As String = If(sDefaultFilename <> "", IO.Path.GetDirectoryName(sDefaultFilename), "")
        If sFolder <> "" Then dlgSave.InitialDirectory = sFolder
        If dlgSave.ShowDialog() <> DialogResult.OK Then Return False
        sFilename = CStr(dlgSave.FileName)
        Return True
    End Function
#End Region

End Class
