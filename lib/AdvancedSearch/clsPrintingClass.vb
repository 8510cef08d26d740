' Prints a grid's rows as a plain multi-page table. Print accepts only the grid control, fills an
' empty title from the form's caption and passes on a landscape flag. PrintGrid takes the grid's
' DataView and column lists, asks for a printer and starts printing. PrintPage then runs once per
' page, resuming from the row where the last page stopped. The fields are shared between the two,
' so PrintGrid must set them before printing begins.
Imports System.Drawing.Printing

''' <summary>Prints the rows of a listing's grid as a plain table, one line a row.</summary>
Public Class clsPrintingClass
    Implements LANTAVIA.Interfaces.iPrintInterface

    Private _dtvRows As DataView
    Private _lstFields As List(Of String)
    Private _lstHeaders As List(Of String)
    Private _sTitle As String
    ''' <summary>
    ''' Index of the first row not yet printed. PrintPage advances it and it carries over from one
    ''' page to the next.
    ''' </summary>
    Private _iNextRow As Integer

    ''' <summary>Prints the grid ctlGrid (an XtraDBGrid) of frmParent under sTitle (the form's caption when empty) on paper of ePaperLayout.</summary>
    Public Sub Print(ByVal frmParent As Form, ByVal ctlGrid As Control, ByVal ePaperLayout As LANTAVIA.Enums.enumPaperLayoutType, ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal sTitle As String, ByVal oOptions As Object) Implements LANTAVIA.Interfaces.iPrintInterface.Print
        Dim grdGrid As LANTAVIAGrid.XtraDBGrid = TryCast(ctlGrid, LANTAVIAGrid.XtraDBGrid)
        If grdGrid Is Nothing Then Exit Sub
        ' If(sTitle, "") treats Nothing the same as an empty title.
        If If(sTitle, "") = "" AndAlso frmParent IsNot Nothing Then sTitle = frmParent.Text
        PrintGrid(grdGrid, sTitle, ePaperLayout = LANTAVIA.Enums.enumPaperLayoutType.LANDSCAPE)
    End Sub

    ''' <summary>Asks for a printer and prints the grid's visible columns under sTitle.</summary>
    Private Sub PrintGrid(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal sTitle As String, ByVal bLandscape As Boolean)
        _dtvRows = TryCast(grdGrid.DataSource, DataView)
        ' A grid bound to anything other than a DataView prints nothing.
        If _dtvRows Is Nothing Then Exit Sub
        _sTitle = sTitle
        _lstFields = New List(Of String)
        _lstHeaders = New List(Of String)
        Dim gdvView As DevExpress.XtraGrid.Views.Grid.GridView = TryCast(grdGrid.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
        If gdvView IsNot Nothing AndAlso gdvView.Columns.Count > 0 Then
            For Each colGrid As DevExpress.XtraGrid.Columns.GridColumn In gdvView.Columns
                If colGrid.Visible Then
                    _lstFields.Add(colGrid.FieldName)
                    ' A column with an empty caption is headed by its field name.
                    _lstHeaders.Add(If(colGrid.Caption = "", colGrid.FieldName, colGrid.Caption))
                End If
            Next
        Else
            ' When there is no grid view or it has no columns, every table column is printed, and
            ' the column name is used as the header.
            For Each dclColumn As DataColumn In _dtvRows.Table.Columns
                _lstFields.Add(dclColumn.ColumnName)
                _lstHeaders.Add(dclColumn.ColumnName)
            Next
        End If

        Using pdcDocument As New PrintDocument
            pdcDocument.DocumentName = sTitle
            pdcDocument.DefaultPageSettings.Landscape = bLandscape
            AddHandler pdcDocument.PrintPage, AddressOf PrintPage
            Using dlgPrint As New PrintDialog
                dlgPrint.Document = pdcDocument
                ' On cancel the Using blocks dispose the dialog and the document without printing.
                If dlgPrint.ShowDialog() <> DialogResult.OK Then Exit Sub
            End Using
            ' Reset here so each print starts at the first row.
            _iNextRow = 0
            pdcDocument.Print()
        End Using
    End Sub

    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Using fntText As New Font("Arial", 8), fntBold As New Font("Arial", 8, FontStyle.Bold), fntTitle As New Font("Arial", 12, FontStyle.Bold)
            Dim sngTop As Single = e.MarginBounds.Top
            ' Each column gets an equal share of the margin width, for example 650 / 5 fields =
            ' 130. Math.Max avoids dividing by zero when there are no fields.
            Dim sngWidth As Single = CSng(e.MarginBounds.Width / Math.Max(1, _lstFields.Count))
            e.Graphics.DrawString(_sTitle, fntTitle, Brushes.Black, e.MarginBounds.Left, sngTop)
            sngTop += fntTitle.GetHeight(e.Graphics) + 6
            For i As Integer = 0 To _lstHeaders.Count - 1
                e.Graphics.DrawString(_lstHeaders(i), fntBold, Brushes.Black, New RectangleF(e.MarginBounds.Left + i * sngWidth, sngTop, sngWidth, fntBold.GetHeight(e.Graphics)))
            Next
            sngTop += fntBold.GetHeight(e.Graphics) + 2
            Dim sngLine As Single = fntText.GetHeight(e.Graphics)
            ' A row is drawn only if its full line height still fits above the bottom margin.
            ' Otherwise it is left for the next page.
            Do While _iNextRow < _dtvRows.Count AndAlso sngTop + sngLine <= e.MarginBounds.Bottom
                For i As Integer = 0 To _lstFields.Count - 1
                    e.Graphics.DrawString(_dtvRows(_iNextRow)(_lstFields(i)).ToString, fntText, Brushes.Black, New RectangleF(e.MarginBounds.Left + i * sngWidth, sngTop, sngWidth, sngLine))
                Next
                sngTop += sngLine
                _iNextRow += 1
            Loop
        End Using
        ' Another page is requested while rows remain, and it repeats the title and headers.
        e.HasMorePages = _iNextRow < _dtvRows.Count
    End Sub

End Class
