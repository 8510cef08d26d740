' Stand-in for DevExpress on plain Windows Forms: DevExpress.XtraReports (XtraReport, bands, XR controls, parameters,
' ReportPrintTool). The report engine is a renderer and is not rebuilt: CreateDocument lays the report's texts (its
' controls' texts, and the rows of a DataTable/DataView or SqlDataSource data source) onto one page; the exports write those texts
' (see DevExpress.XtraPrinting.PlainExport); print and preview only raise their events.
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters

Namespace DevExpress.XtraReports.UI

    Public Enum ReportUnit
        HundredthsOfAnInch = 0
        TenthsOfAMillimeter = 1
        Pixels = 2
    End Enum

    Public Class ExpressionBinding
        Public Sub New()
        End Sub
        Public Sub New(ByVal sPropertyName As String, ByVal sExpression As String)
            PropertyName = sPropertyName : Expression = sExpression
        End Sub
        Public Sub New(ByVal sEventName As String, ByVal sPropertyName As String, ByVal sExpression As String)
            EventName = sEventName : PropertyName = sPropertyName : Expression = sExpression
        End Sub
        Friend Property EventName As String = "BeforePrint"
        Friend Property PropertyName As String = ""
        Public Property Expression As String = ""
    End Class

    ''' <summary>The controls or bands of a report control: each one added takes the owner as its parent.</summary>
    Public Class XRControlCollection(Of T As XRControl)
        Inherits ObjectModel.Collection(Of T)
        Private ReadOnly _owner As XRControl
        Public Sub New(ByVal owner As XRControl)
            _owner = owner
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As T)
            item.Parent = _owner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    ''' <summary>A control of a report: its text, font, bounds and child controls.</summary>
    Public Class XRControl
        Inherits Component
        Private ReadOnly _controls As XRControlCollection(Of XRControl)
        Public Event BeforePrint As EventHandler

        Public Sub New()
            _controls = New XRControlCollection(Of XRControl)(Me)
        End Sub
        Public ReadOnly Property Controls As XRControlCollection(Of XRControl)
            Get
                Return _controls
            End Get
        End Property
        Public Property Parent As XRControl
        Public Property Name As String = ""
        Public Overridable Property Text As String = ""
        Public Property Tag As Object
        Public Property Visible As Boolean = True
        Public Property Font As Font
        Public Property ForeColor As Color = Color.Black
        Public Property BackColor As Color = Color.Transparent
        Public Property Borders As BorderSide
        Public Property Padding As New DevExpress.XtraPrinting.PaddingInfo
        Public Property TextAlignment As TextAlignment = TextAlignment.TopLeft
        Public Property TextFormatString As String = ""
        Public Property WordWrap As Boolean = True
        Public Property Multiline As Boolean
        Public Property Dpi As Single = 100
        Public Property LocationF As PointF
        Public Property SizeF As SizeF = New SizeF(100, 23)
        Public ReadOnly Property ExpressionBindings As New List(Of ExpressionBinding)
        Friend ReadOnly Property StylePriority As New StylePriority
        Public Property WidthF As Single
            Get
                Return SizeF.Width
            End Get
            Set(value As Single)
                SizeF = New SizeF(value, SizeF.Height)
            End Set
        End Property
        Public Property HeightF As Single
            Get
                Return SizeF.Height
            End Get
            Set(value As Single)
                SizeF = New SizeF(SizeF.Width, value)
            End Set
        End Property
        Public Property LeftF As Single
            Get
                Return LocationF.X
            End Get
            Set(value As Single)
                LocationF = New PointF(value, LocationF.Y)
            End Set
        End Property
        Public Property TopF As Single
            Get
                Return LocationF.Y
            End Get
            Set(value As Single)
                LocationF = New PointF(LocationF.X, value)
            End Set
        End Property
        Public ReadOnly Property Report As XtraReport
            Get
                Dim p = Me
                While p IsNot Nothing AndAlso Not TypeOf p Is XtraReport
                    p = p.Parent
                End While
                Return TryCast(p, XtraReport)
            End Get
        End Property
        Friend Sub RaiseBeforePrint()
            RaiseEvent BeforePrint(Me, EventArgs.Empty)
            For Each c In _controls.ToList()
                c.RaiseBeforePrint()
            Next
        End Sub
        ''' <summary>The texts this control puts on the page.</summary>
        Friend Overridable Sub CollectText(ByVal lines As List(Of String))
            If Not Visible Then Exit Sub
            If Not String.IsNullOrEmpty(Text) Then lines.Add(Text)
            For Each c In _controls
                c.CollectText(lines)
            Next
        End Sub
        Public Sub BeginInit()
        End Sub
        Public Sub EndInit()
        End Sub
    End Class

    Friend Class StylePriority
        Public Property UseFont As Boolean = True
        Public Property UseBackColor As Boolean = True
        Public Property UseForeColor As Boolean = True
    End Class

    Public Class XRLabel
        Inherits XRControl
        Public ReadOnly Property Summary As New XRSummary
    End Class

    Public Class XRSummary
        Public Property Running As Integer
        Public Property FormatString As String = ""
    End Class

    Public Class XRPageInfo
        Inherits XRLabel
        Public Property PageInfo As PageInfo = PageInfo.NumberOfTotal
        Friend Overrides Sub CollectText(lines As List(Of String))
        End Sub
    End Class

    Public Class XRLine
        Inherits XRControl
        Public Property LineWidth As Single = 1
        Friend Overrides Sub CollectText(lines As List(Of String))
        End Sub
    End Class

    Public Class XRTableRow
        Inherits XRControl
    End Class

    Public Class XRTable
        Inherits XRControl
    End Class

    ''' <summary>A band of a report (header, detail, footer ...).</summary>
    Public Class Band
        Inherits XRControl
        Public Property KeepTogetherWithDetailReports As Boolean
    End Class

    Public Class PageHeaderBand
        Inherits Band
    End Class
    Public Class DetailBand
        Inherits Band
    End Class

    ''' <summary>A report: bands, data source, parameters, page settings and exports (texts only; see the file's top).</summary>
    Public Class XtraReport
        Inherits XRControl
        Private ReadOnly _bands As XRControlCollection(Of Band)
        Private ReadOnly _ps As New PrintingSystem
        Private ReadOnly _parameters As New ParameterCollection

        Public Sub New()
            _bands = New XRControlCollection(Of Band)(Me)
        End Sub

        Public ReadOnly Property Bands As XRControlCollection(Of Band)
            Get
                Return _bands
            End Get
        End Property
        Public ReadOnly Property PrintingSystem As PrintingSystemBase
            Get
                Return _ps
            End Get
        End Property
        Public ReadOnly Property Pages As PageList
            Get
                Return _ps.Pages
            End Get
        End Property
        Public ReadOnly Property Parameters As ParameterCollection
            Get
                Return _parameters
            End Get
        End Property
        Public ReadOnly Property ExportOptions As ExportOptions
            Get
                Return _ps.ExportOptions
            End Get
        End Property
        Public ReadOnly Property Watermark As Watermark
            Get
                Return _ps.Watermark
            End Get
        End Property
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property FilterString As String = ""
        Public Property Landscape As Boolean
        Public Property Margins As New Printing.Margins(100, 100, 100, 100)
        Public Property ReportUnit As ReportUnit
        Public Property PrinterName As String = ""
        Public Property RequestParameters As Boolean = True
        Public Property ShowPrintMarginsWarning As Boolean = True
        Public Property ShowPrintStatusDialog As Boolean = True
        Public Property DisplayName As String = ""
        Public Property Version As String = ""

        ''' <summary>Lays the report's texts onto a page (and a line per data row for each detail band).</summary>
        Public Sub CreateDocument()
            CreateDocument(False)
        End Sub
        Public Sub CreateDocument(ByVal bBuildPagesInBackground As Boolean)
            RaiseBeforePrint()
            Dim lines As New List(Of String)
            For Each b In _bands.Where(Function(x) Not TypeOf x Is DetailBand)
                b.CollectText(lines)
            Next
            Dim rows = DataRows()
            For Each b In _bands.OfType(Of DetailBand)()
                If rows.Count = 0 Then
                    b.CollectText(lines)
                Else
                    For Each r In rows
                        lines.Add(String.Join(vbTab, r.ItemArray.Select(Function(o) Convert.ToString(o))))
                    Next
                End If
            Next
            If Not _ps.ContinuousPageNumbering OrElse _ps.Pages.Count = 0 Then _ps.Pages.Clear()
            _ps.Pages.Add(New Page(lines) With {.Index = _ps.Pages.Count})
        End Sub

        Private Function DataRows() As List(Of DataRow)
            Dim ds = DataSource
            If TypeOf ds Is DevExpress.DataAccess.Sql.SqlDataSource Then
                CType(ds, DevExpress.DataAccess.Sql.SqlDataSource).Fill()
                ds = CType(ds, DevExpress.DataAccess.Sql.SqlDataSource).Result
            End If
            If TypeOf ds Is DataSet Then
                Dim dst = CType(ds, DataSet)
                ds = If(DataMember <> "" AndAlso dst.Tables.Contains(DataMember), dst.Tables(DataMember), If(dst.Tables.Count > 0, dst.Tables(0), Nothing))
            End If
            If TypeOf ds Is DataTable Then Return CType(ds, DataTable).Rows.Cast(Of DataRow).ToList()
            If TypeOf ds Is DataView Then Return CType(ds, DataView).Cast(Of DataRowView).Select(Function(v) v.Row).ToList()
            Return New List(Of DataRow)
        End Function

        Private Sub EnsureDocument()
            If _ps.Pages.Count = 0 Then CreateDocument()
        End Sub

        Public Sub ExportToPdf(ByVal sPath As String)
            EnsureDocument() : PlainExport.WritePdf(sPath, _ps.Pages)
        End Sub
        Public Sub ExportToPdf(ByVal stream As IO.Stream)
            EnsureDocument() : PlainExport.WritePdf(stream, _ps.Pages)
        End Sub
        Public Sub ExportToHtml(ByVal sPath As String)
            Using fs As New IO.FileStream(sPath, IO.FileMode.Create)
                ExportToHtml(fs)
            End Using
        End Sub
        Public Sub ExportToHtml(ByVal stream As IO.Stream)
            EnsureDocument() : PlainExport.WriteHtml(stream, _ps.Pages)
        End Sub
        Public Sub ExportToHtml(ByVal stream As IO.Stream, ByVal options As HtmlExportOptions)
            ExportToHtml(stream)
        End Sub
        Public Sub ExportToImage(ByVal sPath As String, ByVal options As ImageExportOptions)
            Using fs As New IO.FileStream(sPath, IO.FileMode.Create)
                ExportToImage(fs, options)
            End Using
        End Sub
        Public Sub ExportToImage(ByVal stream As IO.Stream, ByVal options As ImageExportOptions)
            EnsureDocument() : PlainExport.WriteImage(stream, If(options, New ImageExportOptions).Format)
        End Sub
        Public Sub ExportToText(ByVal stream As IO.Stream, ByVal options As TextExportOptions)
            EnsureDocument()
            Dim opt = If(options, New TextExportOptions)
            Dim pages = _ps.Pages.Select(Function(p) New Page(p.Lines.Select(Function(s) s.Replace(vbTab, opt.Separator)))).ToList()
            PlainExport.WriteText(stream, pages, opt.Encoding)
        End Sub
        Public Sub ExportToXls(ByVal stream As IO.Stream, ByVal options As XlsExportOptions)
            ExportToText(stream, New TextExportOptions)
        End Sub
        Public Sub ExportToXlsx(ByVal stream As IO.Stream)
            ExportToText(stream, New TextExportOptions)
        End Sub
        Public Sub ExportToRtf(ByVal stream As IO.Stream)
            ExportToText(stream, New TextExportOptions)
        End Sub

        ''' <summary>Printing needs a device: only StartPrint is raised.</summary>
        Public Sub Print()
            EnsureDocument() : _ps.RaisePrint()
        End Sub
        Friend Sub ShowPreview()
            EnsureDocument()
        End Sub
        Public Function ShowPreviewDialog() As DialogResult
            EnsureDocument()
            Return DialogResult.OK
        End Function

        ''' <summary>
        ''' The stand-in's own plain layout, XML: a root element holding a SqlDataSource (Name; its
        ''' Query elements, each a custom query by Name, the first the report's data member) and the
        ''' bands (PageHeaderBand, DetailBand) with their XRLabel texts. The data source reaches the
        ''' database through the program's provider (appSettings DBProvider, as DBConnector's).
        ''' </summary>
        Public Sub LoadLayout(ByVal stream As IO.Stream)
            Dim xmlLayout = XDocument.Load(stream).Root
            For Each xmlItem In xmlLayout.Elements()
                Select Case xmlItem.Name.LocalName
                    Case "SqlDataSource"
                        Dim sqlSource As New DevExpress.DataAccess.Sql.SqlDataSource With {.Name = CStr(xmlItem.Attribute("Name"))}
                        sqlSource.Connection.ProviderName = If(Configuration.ConfigurationSettings.AppSettings("DBProvider"), sqlSource.Connection.ProviderName)
                        For Each xmlQuery In xmlItem.Elements("Query")
                            sqlSource.Queries.Add(New DevExpress.DataAccess.Sql.CustomSqlQuery With {.Name = CStr(xmlQuery.Attribute("Name"))})
                        Next
                        DataSource = sqlSource
                        DataMember = sqlSource.Queries.Select(Function(q) q.Name).FirstOrDefault
                    Case "PageHeaderBand", "DetailBand"
                        Dim bndItem As Band = If(xmlItem.Name.LocalName = "DetailBand", New DetailBand, CType(New PageHeaderBand, Band))
                        For Each xmlLabel In xmlItem.Elements("XRLabel")
                            bndItem.Controls.Add(New XRLabel With {.Text = CStr(xmlLabel.Attribute("Text"))})
                        Next
                        Bands.Add(bndItem)
                End Select
            Next
        End Sub
        Public Shared Function FromStream(ByVal stream As IO.Stream, ByVal bLoadState As Boolean) As XtraReport
            Return New XtraReport
        End Function
    End Class

    ''' <summary>Prints or previews a report (the preview form shows nothing of the document).</summary>
    Public Class ReportPrintTool
        Implements IDisposable
        Private ReadOnly _report As XtraReport
        Private _preview As DevExpress.XtraPrinting.Preview.PrintPreviewFormEx

        Public Sub New(ByVal report As XtraReport)
            _report = report
        End Sub
        Public Sub New(ByVal report As XtraReport, ByVal bCreateDocument As Boolean)
            _report = report
            If bCreateDocument AndAlso report IsNot Nothing Then report.CreateDocument()
        End Sub

        Public ReadOnly Property Report As XtraReport
            Get
                Return _report
            End Get
        End Property
        Public ReadOnly Property PrintingSystem As PrintingSystemBase
            Get
                Return _report.PrintingSystem
            End Get
        End Property
        Public ReadOnly Property PreviewForm As DevExpress.XtraPrinting.Preview.PrintPreviewFormEx
            Get
                If _preview Is Nothing Then _preview = New DevExpress.XtraPrinting.Preview.PrintPreviewFormEx With {.PrintingSystem = PrintingSystem, .Text = _report.DisplayName}
                Return _preview
            End Get
        End Property
        Public ReadOnly Property PreviewRibbonForm As DevExpress.XtraPrinting.Preview.PrintPreviewFormEx
            Get
                Return PreviewForm
            End Get
        End Property
        Public Property PrinterSettings As New Printing.PrinterSettings

        Public Sub Print()
            _report.Print()
        End Sub
        Friend Sub ShowPreview()
            _report.ShowPreview()
        End Sub
        Public Sub ShowPreviewDialog()
            _report.ShowPreviewDialog()
        End Sub
        Public Sub ShowRibbonPreview()
            _report.ShowPreview()
        End Sub
        Public Sub ShowRibbonPreviewDialog()
            _report.ShowPreviewDialog()
        End Sub
        Friend Sub ClosePreview()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If _preview IsNot Nothing Then _preview.Dispose()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraPrinting
    Public Class PaddingInfo
        Public Sub New()
        End Sub
        Public Sub New(ByVal iLeft As Integer, ByVal iRight As Integer, ByVal iTop As Integer, ByVal iBottom As Integer)
            Left = iLeft : Right = iRight : Top = iTop : Bottom = iBottom
        End Sub
        Public Sub New(ByVal iLeft As Integer, ByVal iRight As Integer, ByVal iTop As Integer, ByVal iBottom As Integer, ByVal sngDpi As Single)
            Me.New(iLeft, iRight, iTop, iBottom)
        End Sub
        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Top As Integer
        Public Property Bottom As Integer
        Public Property All As Integer
            Get
                Return Left
            End Get
            Set(value As Integer)
                Left = value : Right = value : Top = value : Bottom = value
            End Set
        End Property
    End Class
End Namespace

Namespace DevExpress.XtraReports.Parameters

    Public Class Parameter
        Inherits Component
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Value As Object
        Public Property Type As Type = GetType(String)
        Public Property Visible As Boolean = True
    End Class

    Public Class ParameterCollection
        Inherits ObjectModel.Collection(Of Parameter)
        Default Public Overloads ReadOnly Property Item(ByVal sName As String) As Parameter
            Get
                Return Me.FirstOrDefault(Function(p) String.Equals(p.Name, sName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public Sub AddRange(ByVal items As Parameter())
            For Each p In items
                Add(p)
            Next
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraReports.Security

    Public Enum ExecutionMode
        Unrestricted = 0
        Deny = 1
    End Enum

    ''' <summary>Whether report scripts may run; the stand-in runs no report scripts, it holds the setting.</summary>
    Public Class ScriptPermissionManager
        Public Sub New(ByVal eMode As ExecutionMode)
            Mode = eMode
        End Sub
        Public ReadOnly Property Mode As ExecutionMode
        Public Shared Property GlobalInstance As ScriptPermissionManager
    End Class

End Namespace
