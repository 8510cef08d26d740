' Shared helpers for forms, grids, printing and SQL text: they test a control's visibility, copy
' matching columns from a view row into a new row, convert between Boolean and the yes/no enum,
' and measure wrapped text heights for print layout. Others rewrite position placeholders in an
' XML string, size forms against the application's main form, and build SQL condition and IN
' fragments. The rest find the prior year's GL period, owner-draw tab headers, list printers and
' format numbers. The methods share no state. Each catches its own exceptions, passes them to the
' connection's error handler, then returns a fallback value.
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports LANTAVIA.ClientSpecificInterface
Imports LANTAVIA.DataLayer
Imports LANTAVIA.InterfacesWin
Imports LANTAVIA_DX_Controls
Imports LANTAVIA_DX_TreeList


Partial Public Class clsCommonFunctions

    ''' <summary>
    ''' Reads visibility through the control's non-public GetState method when its type has one,
    ''' passing the value 2 and converting the result with CBool. When no such method exists it
    ''' falls back to the Visible property, and any exception gives False.
    ''' </summary>
    Public Shared Function IsControlVisible(ctlControl As System.Windows.Forms.Control, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim method As MethodInfo

        Try
            ' Only non-public instance members are searched; if GetMethod finds more than one
            ' overload named GetState it throws AmbiguousMatchException, which lands in the Catch
            ' and yields False.
            method = ctlControl.[GetType].GetMethod("GetState", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            If method Is Nothing Then
                Return ctlControl.Visible
            End If
            Return CBool(method.Invoke(ctlControl, New Object() {2}))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Builds a row from the destination table's schema but does not add it to that table; the
    ''' caller must add it. Source columns are read by ordinal and written by name, so only names
    ''' present in both tables are copied, and destination-only columns keep their defaults.
    ''' </summary>
    Public Shared Function PopulateNewRow(dtvSource As DataView, iRow As Integer, tblDestination As DataTable, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataRow
        Dim dtrNew As DataRow = tblDestination.NewRow

        Try
            For iColumnCount As Integer = 0 To dtvSource.Table.Columns.Count - 1
                If tblDestination.Columns.Contains(dtvSource.Table.Columns(iColumnCount).ColumnName) = True Then
                    ' dtvSource(iRow) indexes the view, so iRow follows the view's sort and
                    ' filter, not the underlying table's row order.
                    dtrNew(dtvSource.Table.Columns(iColumnCount).ColumnName) = dtvSource(iRow)(iColumnCount)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' If a copy fails partway, the error is reported and the partly filled row is still
        ' returned.
        Return dtrNew
    End Function


    ''' <summary>
    ''' Only True maps to Yes; every other path, including an error, gives No.
    ''' </summary>
    Public Shared Function BooleanToYesNo(bValue As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Enums.YesNoType
        Try
            If bValue = True Then
                Return LANTAVIA.Enums.YesNoType.Yes
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return LANTAVIA.Enums.YesNoType.No
        End Try

        Return LANTAVIA.Enums.YesNoType.No
    End Function


    ''' <summary>
    ''' Only Yes maps to True; any other enum value gives False.
    ''' </summary>
    Public Shared Function YesNoToBoolean(ynValue As LANTAVIA.Enums.YesNoType, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            If ynValue = LANTAVIA.Enums.YesNoType.Yes Then
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' A missing view, a view without a table and a view whose filter leaves zero rows all count as
    ''' empty. On an exception the result is False, meaning not empty.
    ''' </summary>
    Public Shared Function IsDataViewEmpty(dtvView As DataView, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                Return True
            ElseIf dtvView.Count = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Measures trimmed text with GDI+ in millimetres on a throwaway 1x1 bitmap, limited to
    ''' fWidthMM wide. With fHeightPerLineMM at 0 the raw measured height is returned. Otherwise the
    ''' measured height is divided by the height of one sample line and multiplied by
    ''' fHeightPerLineMM, re-spacing the text at a caller-chosen line pitch. A Nothing string fails
    ''' at Trim and gives 0.
    ''' </summary>
    Public Shared Function GetWrappedTextHeight(sTextIn As String, fWidthMM As Single, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional fHeightPerLineMM As Single = 0,
                                                Optional fnFontName As String = "Verdana", Optional fsFontSize As Single = 9, Optional fstFontStyle As System.Drawing.FontStyle = Nothing) As Single
        Try
            Const fMaxHeight As Single = 5000 ' This value gives enough space over multiple pages
            Dim sizProposed As New SizeF(fWidthMM, fMaxHeight)
            Dim sizRequired As New SizeF
            ' fstFontStyle defaults to Nothing, which is the zero value of FontStyle, so the font
            ' is Regular unless a style is passed.
            Dim fntFont As Font = New Font(fnFontName, fsFontSize, fstFontStyle)
            Dim BmpDummy As Bitmap = New Bitmap(1, 1, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Dim g As Graphics = Graphics.FromImage(BmpDummy)
            Dim sizSingleCharacter As New SizeF
            ' PageUnit must be set before MeasureString so that both the proposed width and the
            ' returned sizes are in millimetres.
            g.PageUnit = GraphicsUnit.Millimeter
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            sizRequired = g.MeasureString(sTextIn.Trim,
                        fntFont, sizProposed)

            If fHeightPerLineMM = 0 Then
                g.Dispose()
                BmpDummy.Dispose()
                fntFont.Dispose()
                Return sizRequired.Height
            Else
                ' The height of the two-character sample in the same font and width stands in for
                ' the height of one rendered line.
                sizSingleCharacter = g.MeasureString("HI", fntFont, sizProposed)
                g.Dispose()
                BmpDummy.Dispose()
                fntFont.Dispose()
                ' Example: text measuring 12 mm with a 4 mm sample line is 3 lines, so with
                ' fHeightPerLineMM = 5 the result is 15 mm.
                Return (sizRequired.Height / sizSingleCharacter.Height) * fHeightPerLineMM
                ' Convert the returned height into the new line height by looking at the ratio of a single character to the full height returned
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception; a height of 0 is returned.
        Return 0
    End Function

    ''' <summary>
    ''' Works out how much height a wrapped block of text needs and whether it overflows the space
    ''' left. The three ByRef values are outputs: bMoreToCome flags overflow, iTextLength comes from
    ''' the wrap routine, and sRemainingText is passed on to it. Measuring uses a DevExpress
    ''' BrickGraphics in millimetres with Arial at iFontSize.
    ''' </summary>
    Public Shared Function GetLineHeight(typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef bMoreToCome As Boolean, ByRef sRemainingText As String, ByRef iTextLength As Integer, ByVal iWrapWidth As Integer, iAvailable As Integer, iOrigLineHeight As Integer, Optional iFontSize As Integer = 9) As Integer
        Dim iLineHeight As Integer = 0

        Try
            Dim sizMeasuredSize As New SizeF
            Dim fntArialFont As Font
            Dim psPrinting As New DevExpress.XtraPrinting.PrintingSystem
            Dim g As DevExpress.XtraPrinting.BrickGraphics = psPrinting.Graph

            g.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
            fntArialFont = New Font("Arial", iFontSize, FontStyle.Regular)

            ' When bMoreToCome is already True on entry, the loop never runs and 0 is returned. An
            ' empty sRemainingText also gives 0.
            If iWrapWidth > 0 Then
                ' The wrap width is set and if necessary the total probable print height must be increased to allow space for wrapped text
                iTextLength = 0

                ' The loop stops when iTextLength reaches the text length, when the wrap call
                ' leaves it at 0, or when overflow is flagged. The first pass adds one full
                ' original line height and each later pass adds 3.
                Do While iTextLength < sRemainingText.Length And bMoreToCome = False
                    If iLineHeight = 0 Then
                        iLineHeight += iOrigLineHeight
                    Else
                        iLineHeight += 3    ' Allow small shading block over line
                    End If

                    ' The running iLineHeight and iTextLength are handed to GetWrapText on every
                    ' pass, and only the values it leaves behind decide whether the loop
                    ' continues.
                    Print_Preview.PrintPreview_CommonFunction.GetWrapText(sizMeasuredSize, sRemainingText, iWrapWidth, iLineHeight, g, fntArialFont, iTextLength)

                    If iTextLength = 0 Then
                        Exit Do    ' Text no longer fits within the space available on this line
                    ElseIf iTextLength < sRemainingText.Length Then
                        ' Check to see if there will be another line available for the remaining text
                        If (iAvailable - iLineHeight) < iOrigLineHeight Then
                            bMoreToCome = True
                            Exit Do
                        End If
                    End If
                Loop
            Else
                ' Without a wrap width the text is treated as a single line of the original
                ' height.
                iLineHeight = iOrigLineHeight
            End If

            fntArialFont.Dispose()
            psPrinting.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return iLineHeight
    End Function

    ''' <summary>
    ''' Rewrites every placeholder of the form %&lt;prefix&gt;&lt;value&gt;% in the builder, matched
    ''' case-insensitively, into a number offset by iStartingPos. Percent signs are stripped from
    ''' the prefix first because they delimit the placeholder. The value part may be up to seven
    ''' characters of any kind.
    ''' </summary>
    Public Shared Sub SetXMLPosition(stbXML As StringBuilder, sPrefix As String, iStartingPos As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim mtcMatchCollection As MatchCollection
        Dim mtcMatch As Match
        Dim rgxRegex As Regex
        Dim dValueDecimal As Decimal
        Dim sValue As String

        Try
            sPrefix = sPrefix.Replace("%", "")      ' Remove any percentage signs
            rgxRegex = New Regex("%" & sPrefix & ".?.?.?.?.?.?.?%", RegexOptions.IgnoreCase)
            ' Matches are taken from a snapshot of the text, so replacements made in the loop do
            ' not affect which matches are visited.
            mtcMatchCollection = rgxRegex.Matches(stbXML.ToString)
            sValue = ""

            For Each mtcMatch In mtcMatchCollection
                ' Strips the leading percent sign and prefix and the trailing percent sign. For
                ' "%POS12%" with prefix "POS": start index 4, length 7 - 5 = 2, giving "12".
                sValue = mtcMatch.Value.Substring(1 + sPrefix.Length, (mtcMatch.Value.Length - (2 + sPrefix.Length)))
                ' The value is converted by gcmlFunction.GetValue with the argument 2 before
                ' iStartingPos is added. If that gives 12 and iStartingPos is 100, the placeholder
                ' becomes "112".
                dValueDecimal = gcmlFunction.GetValue(sValue, 2) + iStartingPos
                ' StringBuilder.Replace swaps every occurrence of the matched text, so a later
                ' identical match finds nothing left to replace.
                stbXML.Replace(mtcMatch.Value, CStr(dValueDecimal))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sizes and positions the form as a fraction of the application's main form, centred on it.
    ''' VB's And binds tighter than Or, so the test is "parent not minimised and (form smaller than
    ''' the target in both width and height, or shrinking allowed)". Without bShrinkIfNecessary a
    ''' form is only ever enlarged.
    ''' </summary>
    Public Shared Sub ResizeForm(ByRef frmThis As Form, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional dHeightRatio As Double = 0.8, Optional dWidthRatio As Double = 0.85, Optional bShrinkIfNecessary As Boolean = False)
        Dim frmParent As Form

        Try
            ' ApplicationObject is treated as a Form; if it is Nothing or not a Form the failure
            ' goes to the error handler and the form keeps its size.
            frmParent = typConnection.chlHandler.ApplicationObject
            If frmParent.WindowState <> FormWindowState.Minimized AndAlso (frmParent.Width * dWidthRatio > frmThis.Width And frmParent.Height * dHeightRatio > frmThis.Height Or bShrinkIfNecessary = True) Then
                ' Half of the unused fraction becomes the margin. Example: a parent at 0,0 sized
                ' 1000 x 800 with default ratios gives left 75, top 80, width 850, height 640.
                frmThis.Left = CInt(frmParent.Left + (frmParent.Width * ((1 - dWidthRatio) / 2)))
                frmThis.Top = CInt(frmParent.Top + (frmParent.Height * ((1 - dHeightRatio) / 2)))
                frmThis.Width = CInt(frmParent.Width * dWidthRatio)
                frmThis.Height = CInt(frmParent.Height * dHeightRatio)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only Listing forms in the CashReceiptListing mode are resized, with default ratios and no
    ''' shrinking; every other form is left untouched.
    ''' </summary>
    Public Shared Sub ReScaleListBox(ByRef frmThis As Form, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim frmList As AdvancedSearch.Listing

        Try
            If TypeOf (frmThis) Is AdvancedSearch.Listing Then
                frmList = frmThis
                If frmList.Mode = LANTAVIA.Enums.enumFormOpeningMode.CashReceiptListing Then
                    ResizeForm(frmThis, typConnection)
                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' A form cannot be shown modally while it is an MDI child, so MdiParent is cleared before
    ''' ShowDialog. The call blocks until the form closes, and the dialog result is not passed back.
    ''' </summary>
    Public Shared Function ShowMDIFormAsDialog(frmFormToShow As System.Windows.Forms.Form, winParent As System.Windows.Forms.IWin32Window, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            frmFormToShow.MdiParent = Nothing
            frmFormToShow.ShowDialog(winParent)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Joins the conditions with " AND " and no added parentheses; items are inserted verbatim.
    ''' Example: "A=1" and "B=2" give "A=1 AND B=2". An empty list gives "".
    ''' </summary>
    Public Shared Function CreateSQLConditionFromList(lstSearchCondition As List(Of String), typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sCondition As String = ""
        Try

            For itmCount As Integer = 0 To lstSearchCondition.Count - 1
                sCondition += lstSearchCondition(itmCount)
                If itmCount <> lstSearchCondition.Count - 1 Then sCondition += " AND "
            Next itmCount
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sCondition
    End Function

    ''' <summary>
    ''' Builds a quoted IN list, doubling single quotes inside each item. Example: items a'b and c
    ''' give " ( 'a''b','c')". An empty list gives "". After an exception the function falls through
    ''' and returns Nothing.
    ''' </summary>
    Shared Function CreateSQLINStatementFromList(lstInStatementData As List(Of String), typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            If lstInStatementData.Count = 0 Then Return ""

            Dim sSQL As String = " ( "
            For Each sData In lstInStatementData
                sSQL += "'" & sData.Replace("'", "''") & "',"
            Next sData
            ' Left drops the trailing comma left by the loop before the closing bracket is added.
            sSQL = Left(sSQL, sSQL.Length - 1) & ")"

            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Numeric IN list: each Long is converted to its string form and left unquoted. Example: 5 and
    ''' 12 give " ( 5,12)". An empty list gives "".
    ''' </summary>
    Shared Function CreateSQLINStatementFromList(lstInStatementData As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            If lstInStatementData.Count = 0 Then Return ""

            Dim sSQL As String = " ( "
            For Each sData As String In lstInStatementData
                sSQL += sData & ","
            Next sData
            sSQL = Left(sSQL, sSQL.Length - 1) & ")"

            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Finds the calendar entry for the same period one year earlier. An ID of 0 returns an empty
    ''' calendar object, and a failed lookup returns the empty object created at the start.
    ''' </summary>
    Public Shared Function GetLastYearPeriod(typGLPeriod As LANTAVIA.Entities.cls_FMS_GL_Calendar, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_GL_Calendar
        Dim typReturn As New LANTAVIA.Entities.cls_FMS_GL_Calendar

        Try
            If typGLPeriod.ID = 0 Then Return New LANTAVIA.Entities.cls_FMS_GL_Calendar

            Dim sLastYearPeriod As String = ""
            ' The year is taken 15 days after the period start, so a period beginning late in a
            ' calendar year counts as belonging to the following year.
            Dim dtmPeriodDate As Date = typGLPeriod.PeriodStartDate.AddDays(15)
            ' Every occurrence of that year's digits in the GLPeriod text is replaced by the
            ' previous year. The result is placed unquoted in the WHERE clause of the lookup.
            sLastYearPeriod = typGLPeriod.GLPeriod.Replace(dtmPeriodDate.Year, dtmPeriodDate.Year - 1)
            typReturn = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [GLPeriod] = " & sLastYearPeriod, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' DrawItem helper for a WinForms TabControl that draws only the header text, with no
    ''' background fill. The text is centred in regular style, in clSelectedText for the given page
    ''' and black for all others. The function returns no value.
    ''' </summary>
    Public Shared Function TabControlDrawTabs(ByVal sendingTabControl As TabControl, ByVal e As System.Windows.Forms.DrawItemEventArgs, tabpageToChangeColor As TabPage,
                                              ByVal clSelectedText As Color, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim g As Graphics = e.Graphics
        Dim tp As TabPage = sendingTabControl.TabPages(e.Index)
        Dim br As Brush
        Dim sf As New StringFormat()
        Dim r As New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height)
        Dim sTabName As String = tp.Text
        Dim fnFont As Font
        Dim clDrawColor As Color = Color.Black

        Try
            ' Inflating by 10 on each side grows the rectangle by 20 in each dimension around the
            ' same centre, so the text stays centred but has room past the tab edges.
            r.Inflate(10, 10)
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center

            If sendingTabControl.TabPages(e.Index).Equals((tabpageToChangeColor)) Then
                fnFont = New Font(sendingTabControl.Font, FontStyle.Regular)
                br = New SolidBrush(clSelectedText)
                g.DrawString(sTabName, fnFont, br, r, sf)
                fnFont.Dispose()
            Else
                fnFont = New Font(sendingTabControl.Font, FontStyle.Regular)
                br = New SolidBrush(clDrawColor)
                g.DrawString(sTabName, fnFont, br, r, sf)
                fnFont.Dispose()
            End If

            br.Dispose()
            sf.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same drawing as the TabControl version, for the DevExpress-based tab control; a tab is
    ''' highlighted when it equals the given page.
    ''' </summary>
    Public Shared Function TabControlDrawTabs(ByVal sendingTabControl As LANTAVIA_DX_Tab, ByVal e As System.Windows.Forms.DrawItemEventArgs, tabpageToChangeColor As LANTAVIA_DX_TabPage,
                                              ByVal clSelectedText As Color, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim g As Graphics = e.Graphics
        Dim tp As DevExpress.XtraTab.XtraTabPage = sendingTabControl.TabPages(e.Index)
        Dim br As Brush
        Dim sf As New StringFormat()
        Dim r As New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height)
        Dim sTabName As String = tp.Text
        Dim fnFont As Font
        Dim clDrawColor As Color = Color.Black

        Try
            r.Inflate(10, 10)
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center

            If sendingTabControl.TabPages(e.Index).Equals((tabpageToChangeColor)) Then
                fnFont = New Font(sendingTabControl.Font, FontStyle.Regular)
                br = New SolidBrush(clSelectedText)
                g.DrawString(sTabName, fnFont, br, r, sf)
                fnFont.Dispose()
            Else
                fnFont = New Font(sendingTabControl.Font, FontStyle.Regular)
                br = New SolidBrush(clDrawColor)
                g.DrawString(sTabName, fnFont, br, r, sf)
                fnFont.Dispose()
            End If

            br.Dispose()
            sf.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Colours the header text by whether the tab being drawn is the selected tab, not by a given
    ''' page; no background is filled.
    ''' </summary>
    Public Shared Function TabControlDrawTabs(ByVal sendingTabControl As TabControl, ByVal e As System.Windows.Forms.DrawItemEventArgs, ByVal clUnselectedText As Color,
                                              ByVal clSelectedText As Color, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim g As Graphics = e.Graphics
        Dim tp As TabPage = sendingTabControl.TabPages(e.Index)
        Dim br As Brush
        Dim sf As New StringFormat()
        Dim r As New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height)
        Dim sTabName As String = tp.Text
        Dim fnFont As Font

        Try
            r.Inflate(10, 10)
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center

            If sendingTabControl.SelectedIndex = e.Index Then
                fnFont = New Font(sendingTabControl.Font, FontStyle.Regular)
                br = New SolidBrush(clSelectedText)
                g.DrawString(sTabName, fnFont, br, r, sf)
                br.Dispose()
                fnFont.Dispose()
            Else
                fnFont = New Font(sendingTabControl.Font, FontStyle.Regular)
                br = New SolidBrush(clUnselectedText)
                g.DrawString(sTabName, fnFont, br, r, sf)
                br.Dispose()
                fnFont.Dispose()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills the tab's own bounds with the selected or unselected back colour, then draws the text
    ''' in bold on top. The fill must come first or it would cover the text.
    ''' </summary>
    Public Shared Function TabControlDrawTabs(ByVal sendingTabControl As TabControl, ByVal e As System.Windows.Forms.DrawItemEventArgs, ByVal clUnselectedBack As Color,
                                              ByVal clUnselectedText As Color, ByVal clSelectedBack As Color, ByVal clSelectedText As Color, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim g As Graphics = e.Graphics
        Dim tp As TabPage = sendingTabControl.TabPages(e.Index)
        Dim br As Brush
        Dim sf As New StringFormat()
        Dim r As New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height)
        Dim sTabName As String = tp.Text
        Dim fnFont As Font

        Try
            r.Inflate(10, 10)
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            If sendingTabControl.SelectedIndex = e.Index Then
                fnFont = New Font(sendingTabControl.Font, FontStyle.Bold)
                br = New SolidBrush(clSelectedBack)
                g.FillRectangle(br, e.Bounds)
                br.Dispose()
                br = New SolidBrush(clSelectedText)
                g.DrawString(sTabName, fnFont, br, r, sf)
                br.Dispose()
                fnFont.Dispose()
            Else
                fnFont = New Font(sendingTabControl.Font, FontStyle.Bold)
                br = New SolidBrush(clUnselectedBack)
                g.FillRectangle(br, e.Bounds)
                br.Dispose()
                br = New SolidBrush(clUnselectedText)
                g.DrawString(sTabName, fnFont, br, r, sf)
                br.Dispose()
                fnFont.Dispose()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Lists printer names from the WMI Win32_Printer class, leaving out any whose WorkOffline
    ''' value reads "true" in any letter case. An exception ends the scan, and the names collected
    ''' so far are returned.
    ''' </summary>
    Public Shared Function GetInstalledPrinterList(typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of String)
        Dim sPrinterList As New List(Of String)

        Try
            Dim wmiPrinters As New System.Management.ManagementObjectSearcher("Select * from Win32_Printer")
            Dim printer As System.Management.ManagementObject
            Dim sPrinterName As String

            Dim colPrinters As System.Management.ManagementObjectCollection = wmiPrinters.Get()
            For Each printer In colPrinters
                sPrinterName = printer("Name")

                If printer("WorkOffline").ToString.ToLower().Equals("true") Then
                    ' don't add network printers that are offline (i.e. disconnected) to list 
                Else
                    sPrinterList.Add(sPrinterName)
                End If
                printer.Dispose()
            Next
            colPrinters.Dispose()
            wmiPrinters.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sPrinterList
    End Function

    ''' <summary>
    ''' Whole numbers are formatted with group separators and no decimals by the current culture,
    ''' for example 1234 becomes "1,234" under en-US. Fractional values go to the connection's
    ''' number formatter with sFormatString.
    ''' </summary>
    Public Shared Function WholeOrFormat(dobjNumberIn As Decimal, sFormatString As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturn As String = ""

        Try
            ' Convert.ToInt64 rounds, so equality holds only when there is no fraction. Values
            ' outside the Int64 range throw, are reported, and give "".
            If Convert.ToInt64(dobjNumberIn) = dobjNumberIn Then
                ' No decimal places so format as whole number
                sReturn = String.Format("{0:n0}", dobjNumberIn)
            Else
                sReturn = typConnection.mlpProcessor.FormatNumber(CDbl(dobjNumberIn), sFormatString)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

End Class
