' Stand-in for DevExpress on plain Windows Forms: DevExpress.Pdf, DevExpress.XtraPdfViewer, DevExpress.XtraRichEdit, DevExpress.XtraScheduler and
' DevExpress.DataAccess. The PDF processor and the scheduler are renderers and are not rebuilt: the processor loads and
' saves the document's bytes as they are, its bitmaps are blank pages and Print has no device; the scheduler control
' holds its storage, mappings and work days. The rich edit control is a RichTextBox (RTF and plain text), and
' SqlDataSource keeps its connection and queries and fills them through the ADO.NET provider of its connection string.
Imports System.ComponentModel.Design

Namespace DevExpress.Pdf

    Public Class PdfPrinterSettings
        Public Property Settings As New Printing.PrinterSettings
    End Class

    Public Class PdfPage
        Public Property Index As Integer
    End Class

    Public Class PdfDocument
        Public ReadOnly Property Pages As New List(Of PdfPage)
    End Class

    ''' <summary>Opens and saves PDF files as bytes (no rendering: see the file's top).</summary>
    Public Class PdfDocumentProcessor
        Implements IDisposable
        Private _bytes As Byte()
        Private _document As PdfDocument

        Public ReadOnly Property Document As PdfDocument
            Get
                Return _document
            End Get
        End Property

        Public Sub LoadDocument(ByVal sPath As String)
            _bytes = IO.File.ReadAllBytes(sPath)
            ParsePages()
        End Sub
        Public Sub LoadDocument(ByVal stream As IO.Stream)
            Using ms As New IO.MemoryStream
                stream.CopyTo(ms)
                _bytes = ms.ToArray()
            End Using
            ParsePages()
        End Sub
        ''' <summary>
        ''' The flag is ignored here. The stream is read to its end and copied at once, so it can be
        ''' closed afterwards either way. DevExpress, when told not to detach, keeps reading from
        ''' the stream while the document stays open.
        ''' </summary>
        Public Sub LoadDocument(ByVal stream As IO.Stream, ByVal bDetach As Boolean)
            LoadDocument(stream)
        End Sub

        ''' <summary>Counts the page objects of the file.</summary>
        Private Sub ParsePages()
            _document = New PdfDocument
            Dim s = Text.Encoding.ASCII.GetString(_bytes)
            ' Pages are counted by matching page objects in the raw bytes. Any file therefore
            ' loads, and a file with no match still gets one page. Pages stored inside compressed
            ' object streams are not counted. DevExpress, by contrast, parses the PDF structure
            ' and throws for a file it cannot read.
            Dim n = Text.RegularExpressions.Regex.Matches(s, "/Type\s*/Page(?![s\w])").Count
            For i = 1 To Math.Max(1, n)
                _document.Pages.Add(New PdfPage With {.Index = i})
            Next
        End Sub

        Public Sub SaveDocument(ByVal sPath As String)
            If _bytes Is Nothing Then Throw New InvalidOperationException("No document is loaded.")
            IO.File.WriteAllBytes(sPath, _bytes)
        End Sub
        Public Sub SaveDocument(ByVal stream As IO.Stream)
            If _bytes Is Nothing Then Throw New InvalidOperationException("No document is loaded.")
            stream.Write(_bytes, 0, _bytes.Length)
        End Sub

        ''' <summary>A blank page image of the size asked for (the page is not rendered).</summary>
        Public Function CreateBitmap(ByVal iPageNumber As Integer, ByVal iLargestEdgeLength As Integer) As Bitmap
            If _document Is Nothing OrElse iPageNumber < 1 OrElse iPageNumber > _document.Pages.Count Then Throw New ArgumentOutOfRangeException(NameOf(iPageNumber))
            Dim iEdge = Math.Max(1, iLargestEdgeLength)
            ' The width is always the A4 portrait ratio of the edge, so an edge of 842 gives a 595
            ' by 842 image whatever the page's real size. DevExpress sizes the bitmap from the
            ' page's own dimensions.
            Dim bmp As New Bitmap(CInt(iEdge * 595 / 842), iEdge)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            Return bmp
        End Function

        ''' <summary>Printing needs a device, which this stand-in has not.</summary>
        Public Sub Print(ByVal settings As PdfPrinterSettings)
            If _bytes Is Nothing Then Throw New InvalidOperationException("No document is loaded.")
        End Sub

        Public Sub CloseDocument()
            _bytes = Nothing : _document = Nothing
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            CloseDocument()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraPdfViewer

    ''' <summary>The PDF viewer control: it loads, prints and closes documents through DevExpress.Pdf.PdfDocumentProcessor
    ''' (the pages are not drawn: see the file's top).</summary>
    Public Class PdfViewer
        Inherits Control
        Private ReadOnly _processor As New DevExpress.Pdf.PdfDocumentProcessor
        ''' <summary>
        ''' Nothing here reads this property, so setting it changes nothing.
        ''' </summary>
        Public Property ShowPrintStatusDialog As Boolean = True
        Public Sub LoadDocument(ByVal stream As IO.Stream)
            _processor.LoadDocument(stream)
        End Sub
        Public Sub LoadDocument(ByVal sPath As String)
            _processor.LoadDocument(sPath)
        End Sub
        Public Sub Print(ByVal settings As DevExpress.Pdf.PdfPrinterSettings)
            _processor.Print(settings)
        End Sub
        Public Sub CloseDocument()
            _processor.CloseDocument()
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _processor.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraRichEdit

    Public Enum DocumentFormat
        Undefined = 0
        PlainText = 1
        Rtf = 2
        Html = 3
        OpenXml = 4
        Mht = 5
        WordML = 6
        OpenDocument = 7
        ePub = 8
        Doc = 9
    End Enum

    ''' <summary>A rich text editor over a RichTextBox: RTF and plain text documents.</summary>
    Public Class RichEditControl
        Inherits RichTextBox

        ''' <summary>
        ''' Every format other than PlainText is written as RTF, and loading does the same.
        ''' DevExpress writes and reads each named format, such as HTML, OpenXml and Doc.
        ''' </summary>
        Public Sub SaveDocument(ByVal stream As IO.Stream, ByVal eFormat As DocumentFormat)
            If eFormat = DocumentFormat.PlainText Then
                SaveFile(stream, RichTextBoxStreamType.PlainText)
            Else
                SaveFile(stream, RichTextBoxStreamType.RichText)
            End If
        End Sub
        Public Sub SaveDocument(ByVal sPath As String, ByVal eFormat As DocumentFormat)
            Using fs As New IO.FileStream(sPath, IO.FileMode.Create)
                SaveDocument(fs, eFormat)
            End Using
        End Sub
        Public Sub LoadDocument(ByVal stream As IO.Stream, ByVal eFormat As DocumentFormat)
            If eFormat = DocumentFormat.PlainText Then
                LoadFile(stream, RichTextBoxStreamType.PlainText)
            Else
                LoadFile(stream, RichTextBoxStreamType.RichText)
            End If
        End Sub
        Public Sub LoadDocument(ByVal sPath As String, ByVal eFormat As DocumentFormat)
            Using fs As New IO.FileStream(sPath, IO.FileMode.Open, IO.FileAccess.Read)
                LoadDocument(fs, eFormat)
            End Using
        End Sub
        Public Sub LoadDocument(ByVal sPath As String)
            ' Only a .txt extension selects plain text; a .docx or .html file is read as RTF too.
            ' DevExpress picks the matching format from the extension.
            LoadDocument(sPath, If(sPath.EndsWith(".txt", StringComparison.OrdinalIgnoreCase), DocumentFormat.PlainText, DocumentFormat.Rtf))
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraScheduler

    Public Enum UsedAppointmentType
        None = 0
        All = 1
        [Custom] = 2
        NonRecurring = 3
        Recurring = 4
    End Enum

    Public Enum TimeMarkerVisibility
        [Auto] = 0
        Always = 1
        Never = 2
        TodayView = 3
    End Enum

    <Flags>
    Public Enum WeekDays
        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64
        WeekendDays = 65
        WorkDays = 62
        EveryDay = 127
        AllWeek = 127
    End Enum

    Public Class TimeInterval
        Public Sub New()
        End Sub
        Public Sub New(ByVal dtStart As DateTime, ByVal dtEnd As DateTime)
            Start = dtStart : [End] = dtEnd
        End Sub
        Public Property Start As DateTime
        Public Property [End] As DateTime
        Public ReadOnly Property Duration As TimeSpan
            Get
                Return [End] - Start
            End Get
        End Property
    End Class

    ''' <summary>An appointment: its times, texts and custom fields.</summary>
    Public Class Appointment
        Public Property Id As Object
        Public Property Start As DateTime
        Public Property [End] As DateTime
        Public Property Subject As String = ""
        Public Property Description As String = ""
        Public Property Location As String = ""
        Public Property AllDay As Boolean
        Friend Property LabelKey As Object
        Friend Property StatusKey As Object
        Public Property ResourceId As Object
        Public Property PercentComplete As Integer
        Public ReadOnly Property CustomFields As New CustomFieldCollection
    End Class

    Public Class CustomFieldCollection
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Default Public Property Item(ByVal sName As String) As Object
            Get
                Dim o As Object = Nothing
                _values.TryGetValue(sName, o)
                Return o
            End Get
            Set(value As Object)
                _values(sName) = value
            End Set
        End Property
    End Class

    Public Class AppointmentLabel
        Public Sub New(ByVal sDisplayName As String)
            DisplayName = sDisplayName : MenuCaption = sDisplayName
        End Sub
        Public Property DisplayName As String
        Public Property MenuCaption As String
        Public Property Color As Color
        Public Property Id As Object
    End Class

    Public Class AppointmentLabelCollection
        Inherits ObjectModel.Collection(Of AppointmentLabel)
        ''' <summary>Adds a label with the caption and returns it.</summary>
        Public Function CreateNewLabel(ByVal sDisplayName As String) As AppointmentLabel
            Dim l As New AppointmentLabel(sDisplayName) With {.Id = Count}
            Add(l)
            Return l
        End Function
    End Class

    Public Class AppointmentCustomFieldMapping
        Public Sub New()
        End Sub
        Public Sub New(ByVal sName As String, ByVal sMember As String)
            Name = sName : Member = sMember
        End Sub
        Public Property Name As String = ""
        Public Property Member As String = ""
    End Class

    Public Class AppointmentCustomFieldMappingCollection
        Inherits ObjectModel.Collection(Of AppointmentCustomFieldMapping)
        Public Sub AddRange(ByVal items As AppointmentCustomFieldMapping())
            For Each i In items
                Add(i)
            Next
        End Sub
    End Class

    Public Class AppointmentMappingInfo
        Public Property Start As String = ""
        Public Property [End] As String = ""
        Public Property Description As String = ""
        Public Property Label As String = ""
        Public Property Subject As String = ""
        Public Property Status As String = ""
        Public Property Type As String = ""
        Public Property PercentComplete As String = ""
        Public Property AllDay As String = ""
        Public Property Location As String = ""
        Public Property ResourceId As String = ""
        Public Property AppointmentId As String = ""
        Public Property TimeZoneId As String = ""
    End Class

    Public Class ResourceMappingInfo
        Public Property Id As String = ""
        Public Property Caption As String = ""
        Public Property Color As String = ""
        Public Property Image As String = ""
        Public Property ParentId As String = ""
    End Class

    ''' <summary>The appointments of a storage, made from the rows of DataSource through Mappings.</summary>
    Public Class AppointmentStorage
        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property CommitIdToDataSource As Boolean = True
        Public ReadOnly Property Mappings As New AppointmentMappingInfo
        Public ReadOnly Property CustomFieldMappings As New AppointmentCustomFieldMappingCollection
        Public ReadOnly Property Labels As New AppointmentLabelCollection
        Public ReadOnly Property Statuses As New List(Of Object)

        Public ReadOnly Property Items As List(Of Appointment)
            Get
                Dim lst As New List(Of Appointment)
                For Each r In Rows()
                    Dim a As New Appointment With {
                        .Id = Field(r, Mappings.AppointmentId), .Subject = Convert.ToString(Field(r, Mappings.Subject)),
                        .Description = Convert.ToString(Field(r, Mappings.Description)), .Location = Convert.ToString(Field(r, Mappings.Location)),
                        .LabelKey = Field(r, Mappings.Label), .StatusKey = Field(r, Mappings.Status), .ResourceId = Field(r, Mappings.ResourceId)}
                    If IsDate(Field(r, Mappings.Start)) Then a.Start = CDate(Field(r, Mappings.Start))
                    If IsDate(Field(r, Mappings.End)) Then a.End = CDate(Field(r, Mappings.End))
                    For Each m In CustomFieldMappings
                        a.CustomFields(m.Name) = Field(r, m.Member)
                    Next
                    lst.Add(a)
                Next
                Return lst
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Rows().Count
            End Get
        End Property

        Private Function Rows() As List(Of DataRow)
            Dim ds = DataSource
            If TypeOf ds Is BindingSource Then ds = CType(ds, BindingSource).List
            ' DataMember is never used here: a DataSet always yields its first table, while
            ' DevExpress takes the table that DataMember names.
            If TypeOf ds Is DataSet AndAlso CType(ds, DataSet).Tables.Count > 0 Then ds = CType(ds, DataSet).Tables(0)
            If TypeOf ds Is DataTable Then Return CType(ds, DataTable).Rows.Cast(Of DataRow).ToList()
            If TypeOf ds Is DataView Then Return CType(ds, DataView).Cast(Of DataRowView).Select(Function(v) v.Row).ToList()
            Return New List(Of DataRow)
        End Function
        Private Shared Function Field(ByVal r As DataRow, ByVal sMember As String) As Object
            If String.IsNullOrEmpty(sMember) OrElse Not r.Table.Columns.Contains(sMember) Then Return Nothing
            Return r(sMember)
        End Function
    End Class

    Public Class ResourceStorage
        Public Property DataSource As Object
        Public Property Filter As String = ""
        Public Property DataMember As String = ""
        Public ReadOnly Property Mappings As New ResourceMappingInfo
        Public ReadOnly Property CustomFieldMappings As New AppointmentCustomFieldMappingCollection
    End Class

    Public Class AppointmentDependencyMappingInfo
        Public Property DependentId As String = ""
        Public Property ParentId As String = ""
        Public Property Type As String = ""
    End Class

    Public Class AppointmentDependencyStorage
        Public Property DataSource As Object
        Public ReadOnly Property Mappings As New AppointmentDependencyMappingInfo
    End Class

    ''' <summary>The data of a scheduler: appointments and resources.</summary>
    Public Class SchedulerStorage
        Inherits Component
        Implements ISupportInitialize
        Public ReadOnly Property Appointments As New AppointmentStorage
        Public ReadOnly Property Resources As New ResourceStorage
        Public ReadOnly Property AppointmentDependencies As New AppointmentDependencyStorage
        Public Property TimeZoneId As String = ""
        ''' <summary>
        ''' These do nothing here. Because Items reads the rows anew each time, changed data appears
        ''' on the next read without any refresh.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
        Public Sub RefreshData()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class Holiday
        Public Sub New(ByVal dtDate As DateTime, ByVal sName As String)
            [Date] = dtDate : DisplayName = sName
        End Sub
        Public Property [Date] As DateTime
        Public Property DisplayName As String
    End Class

    ''' <summary>The work days of the scheduler and its holidays.</summary>
    Public Class WorkDaysCollection
        Inherits List(Of Object)
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
        Public Overloads Sub Add(ByVal eDays As WeekDays)
            MyBase.Add(eDays)
        End Sub
        Public Sub AddHoliday(ByVal dtDate As DateTime, ByVal sName As String)
            MyBase.Add(New Holiday(dtDate, sName))
        End Sub
    End Class

    Public Class SchedulerOptionsCustomization
        Public Property AllowAppointmentResize As UsedAppointmentType = UsedAppointmentType.All
        Public Property AllowAppointmentEdit As UsedAppointmentType = UsedAppointmentType.All
        Public Property AllowInplaceEditor As UsedAppointmentType = UsedAppointmentType.All
    End Class

    Public Class SchedulerOptionsBehavior
        Public Property ClientTimeZoneId As String = ""
    End Class

    Public Class SchedulerOptionsView
        Public Property ShowOnlyResourceAppointments As Boolean
    End Class

    Public Class SchedulerViewRepository
        Public ReadOnly Property GanttView As New SchedulerViewBase
        Public ReadOnly Property DayView As New DayView
    End Class

    Public Class TimeRuler
        Public Property TimeMarkerVisibility As TimeMarkerVisibility
        Public Property Caption As String = ""
        Public Property Visible As Boolean = True
    End Class

    Public Class AppointmentDisplayOptions
        Public Property ShowRecurrence As Boolean = True
        Public Property ShowReminder As Boolean = True
    End Class

    Public Class SchedulerViewBase
        Public ReadOnly Property AppointmentDisplayOptions As New AppointmentDisplayOptions
        Public Property ResourcesPerPage As Integer
        Public Property Enabled As Boolean = True
        Public Sub LayoutChanged()
        End Sub
    End Class

    Public Class DayView
        Inherits SchedulerViewBase
        Public ReadOnly Property TimeRulers As New List(Of TimeRuler) From {New TimeRuler}
        Public Property ShowAllDayArea As Boolean = True
    End Class

    ''' <summary>The scheduler view (appointments are not drawn: see the file's top).</summary>
    Public Class SchedulerControl
        Inherits Panel
        Implements ISupportInitialize
        Private ReadOnly _services As New ServiceContainer
        Public Sub New()
            BorderStyle = BorderStyle.FixedSingle
            BackColor = SystemColors.Window
        End Sub
        Public Property Storage As SchedulerStorage
        Public ReadOnly Property OptionsCustomization As New SchedulerOptionsCustomization
        Public ReadOnly Property DayView As New DayView
        Public ReadOnly Property GanttView As New SchedulerViewBase
        ''' <summary>
        ''' This is always DayView here, while DevExpress returns whichever view is currently
        ''' active, which ActiveViewType can change.
        ''' </summary>
        Public ReadOnly Property ActiveView As SchedulerViewBase
            Get
                Return DayView
            End Get
        End Property
        Public ReadOnly Property WorkDays As New WorkDaysCollection
        Public ReadOnly Property LimitInterval As New TimeInterval(DateTime.MinValue, DateTime.MaxValue)
        Public ReadOnly Property OptionsBehavior As New SchedulerOptionsBehavior
        Public ReadOnly Property OptionsView As New SchedulerOptionsView
        ''' <summary>
        ''' Views holds its own DayView and GanttView, separate from the DayView and GanttView
        ''' properties above, so a setting made through one is not seen through the other. In
        ''' DevExpress both paths give the same view object.
        ''' </summary>
        Public ReadOnly Property Views As New SchedulerViewRepository
        Public Property Start As DateTime = DateTime.Today
        Public Sub BeginUpdate()
            SuspendLayout()
        End Sub
        Public Sub EndUpdate()
            ResumeLayout()
        End Sub
        Public Sub RefreshData()
        End Sub
        Public Shadows Function GetService(ByVal serviceType As Type) As Object
            Return _services.GetService(serviceType)
        End Function
        Public Sub AddService(ByVal serviceType As Type, ByVal serviceInstance As Object)
            _services.RemoveService(serviceType)
            _services.AddService(serviceType, serviceInstance)
        End Sub
        Public Sub RemoveService(ByVal serviceType As Type)
            _services.RemoveService(serviceType)
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraScheduler.Drawing
    Public Class AppointmentViewInfo
        Public Sub New(ByVal apt As Appointment, ByVal interval As TimeInterval)
            Appointment = apt : Me.Interval = interval
        End Sub
        Public ReadOnly Property Appointment As Appointment
        Public ReadOnly Property Interval As TimeInterval
        Public Property Bounds As Rectangle
    End Class
End Namespace

Namespace DevExpress.XtraScheduler.Services
    ''' <summary>Gives the texts of the scheduler's headers (the stand-in draws no headers).</summary>
    Public Interface IHeaderCaptionService
    End Interface
    ''' <summary>Gives the tool tips of the scheduler's headers (the stand-in draws no headers).</summary>
    Public Interface IHeaderToolTipService
    End Interface
    ''' <summary>Moves the scheduler's dates (the stand-in has no navigation buttons).</summary>
    Public Interface IDateTimeNavigationService
    End Interface
End Namespace

Namespace DevExpress.DataAccess.ConnectionParameters

    Public Enum MsSqlAuthorizationType
        Windows = 0
        SqlServer = 1
    End Enum

    Public Class DataConnectionParametersBase
    End Class

    Public Class MsSqlConnectionParameters
        Inherits DataConnectionParametersBase
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property AuthorizationType As MsSqlAuthorizationType
        ''' <summary>The connection string these parameters stand for.</summary>
        Public Function GetConnectionString() As String
            Dim b As New Common.DbConnectionStringBuilder
            b("Data Source") = ServerName
            b("Initial Catalog") = DatabaseName
            If AuthorizationType = MsSqlAuthorizationType.SqlServer Then
                b("User ID") = UserName : b("Password") = Password
            Else
                b("Integrated Security") = "True"
            End If
            Return b.ConnectionString
        End Function
    End Class

End Namespace

Namespace DevExpress.DataAccess.Sql

    Public Class QueryParameter
        Public Property Name As String = ""
        Public Property Type As Type = GetType(String)
        Public Property Value As Object
    End Class

    Public Class SqlQuery
        Public Property Name As String = ""
        Public ReadOnly Property Parameters As New List(Of QueryParameter)
    End Class

    Public Class CustomSqlQuery
        Inherits SqlQuery
        Public Property Sql As String = ""
    End Class

    Public Class SqlQueryCollection
        Inherits ObjectModel.Collection(Of SqlQuery)
        Default Public Overloads ReadOnly Property Item(ByVal sName As String) As SqlQuery
            Get
                Return Me.FirstOrDefault(Function(q) String.Equals(q.Name, sName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public Function ContainsName(ByVal sName As String) As Boolean
            Return Item(sName) IsNot Nothing
        End Function
        Public Sub AddRange(ByVal items As SqlQuery())
            For Each q In items
                Add(q)
            Next
        End Sub
    End Class

    Public Class ConnectionOptions
        Public Property DbCommandTimeout As Integer? = Nothing
        Public Property CloseConnection As Boolean = True
    End Class

    ''' <summary>The connection of a SqlDataSource, opened through the ADO.NET provider named by ProviderName.</summary>
    Public Class SqlDataConnection
        Implements IDisposable
        Private _conn As Common.DbConnection
        Public Property Name As String = ""
        Public Property ConnectionString As String = ""
        Friend Property ProviderName As String = "System.Data.SqlClient"
        Public Property ConnectionParameters As DevExpress.DataAccess.ConnectionParameters.DataConnectionParametersBase
        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _conn IsNot Nothing AndAlso _conn.State = ConnectionState.Open
            End Get
        End Property
        Friend Function GetConnectionString() As String
            If ConnectionString <> "" Then Return ConnectionString
            If TypeOf ConnectionParameters Is DevExpress.DataAccess.ConnectionParameters.MsSqlConnectionParameters Then Return CType(ConnectionParameters, DevExpress.DataAccess.ConnectionParameters.MsSqlConnectionParameters).GetConnectionString()
            Return ""
        End Function
        Public Function Open() As Common.DbConnection
            If IsConnected Then Return _conn
            _conn = Common.DbProviderFactories.GetFactory(ProviderName).CreateConnection()
            _conn.ConnectionString = GetConnectionString()
            _conn.Open()
            Return _conn
        End Function
        Public Sub Close()
            If _conn IsNot Nothing Then _conn.Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If _conn IsNot Nothing Then _conn.Dispose() : _conn = Nothing
        End Sub
    End Class

    Public Class ConfigureDataConnectionEventArgs
        Inherits EventArgs
        Public Sub New(ByVal sConnectionName As String, ByVal oParameters As DevExpress.DataAccess.ConnectionParameters.DataConnectionParametersBase)
            ConnectionName = sConnectionName : ConnectionParameters = oParameters
        End Sub
        Friend ReadOnly Property ConnectionName As String
        Public Property ConnectionParameters As DevExpress.DataAccess.ConnectionParameters.DataConnectionParametersBase
    End Class
    Public Delegate Sub ConfigureDataConnectionEventHandler(ByVal sender As Object, ByVal e As ConfigureDataConnectionEventArgs)

    ''' <summary>A report's SQL data: its connection and queries; Fill runs the custom queries into Result.</summary>
    Public Class SqlDataSource
        Inherits Component
        ''' <summary>
        ''' Nothing here reads this, and Fill runs custom SQL as written. DevExpress validates
        ''' custom queries and refuses statements other than SELECT unless this is set.
        ''' </summary>
        Public Shared Property DisableCustomQueryValidation As Boolean
        Public Event ConfigureDataConnection As ConfigureDataConnectionEventHandler

        Public Property Name As String = ""
        Friend Property ConnectionName As String
            Get
                Return Connection.Name
            End Get
            Set(value As String)
                Connection.Name = value
            End Set
        End Property
        Public Property ConnectionParameters As DevExpress.DataAccess.ConnectionParameters.DataConnectionParametersBase
            Get
                Return Connection.ConnectionParameters
            End Get
            Set(value As DevExpress.DataAccess.ConnectionParameters.DataConnectionParametersBase)
                Connection.ConnectionParameters = value
            End Set
        End Property
        Public ReadOnly Property Connection As New SqlDataConnection
        Public ReadOnly Property ConnectionOptions As New ConnectionOptions
        Public ReadOnly Property Queries As New SqlQueryCollection
        Public ReadOnly Property Result As New DataSet

        ''' <summary>Runs each custom query into a table of Result named after the query.</summary>
        Public Sub Fill()
            Dim e As New ConfigureDataConnectionEventArgs(Connection.Name, If(Connection.ConnectionParameters, New DevExpress.DataAccess.ConnectionParameters.MsSqlConnectionParameters))
            RaiseEvent ConfigureDataConnection(Me, e)
            Connection.ConnectionParameters = e.ConnectionParameters
            Dim conn = Connection.Open()
            Result.Tables.Clear()
            ' Only CustomSqlQuery items run, and any other query in Queries is skipped without
            ' error. DevExpress also runs its built select and stored-procedure queries. An "@" is
            ' prefixed to any parameter name lacking one, and a null value is sent as DBNull.
            For Each q In Queries.OfType(Of CustomSqlQuery)()
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = q.Sql
                    If ConnectionOptions.DbCommandTimeout.HasValue Then cmd.CommandTimeout = ConnectionOptions.DbCommandTimeout.Value
                    For Each p In q.Parameters
                        Dim dp = cmd.CreateParameter()
                        dp.ParameterName = If(p.Name.StartsWith("@"), p.Name, "@" & p.Name)
                        dp.Value = If(p.Value, DBNull.Value)
                        cmd.Parameters.Add(dp)
                    Next
                    Dim dt As New DataTable(q.Name)
                    Using rdr = cmd.ExecuteReader()
                        dt.Load(rdr)
                    End Using
                    Result.Tables.Add(dt)
                End Using
            Next
            If ConnectionOptions.CloseConnection Then Connection.Close()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Connection.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
