' Loads rows of [MELNEREX_Form] into cls_MELNEREX_Form objects through one private query path. The
' public lookups build a WHERE clause and call GetForms, which runs the query, checks the result
' and hands each row to Populate_MELNEREX_Form. Populating always copies the stored columns.
' Unless the lite flag is set, it goes on to turn the layout bytes into the form's report and to
' load the linked report, builder and task schedule through their own classes. Errors are reported
' through the connection's handler rather than thrown, so callers get an empty list or a new form
' instead of an exception.
Imports System.IO

''' <summary>
''' Reads and deletes the Data Wizard forms (report layouts) stored in MELNEREX_Form. A full read
''' also loads the layout into the form's report, its data source type, report, builder and
''' schedule; the lite list carries the stored columns only.
''' </summary>
Public Class clsMELNEREX_Form

    ''' <summary>
    ''' Supplies the connector for every query and the handler for every error report; it is
    ''' assigned only in the constructor.
    ''' </summary>
    Private _typConnection As IConnectionVars

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    ''' <summary>
    ''' The form with this ID, fully loaded; a new form (ID 0) when none is found.
    ''' </summary>
    Public Function GetMELNEREX_Form(ByVal lID As Long) As cls_MELNEREX_Form
        ' The ID is bound as @ID rather than joined into the text, and this overload takes the
        ' full path, so the linked report, builder and schedule are loaded too.
        Return GetMELNEREX_Form(" WHERE [ID] = @ID", New Hashtable From {{"@ID", lID}})
    End Function

    ''' <summary>
    ''' The first form matching sWhere (a complete clause with its own WHERE), fully loaded; a new
    ''' form (ID 0) when none matches.
    ''' </summary>
    Public Function GetMELNEREX_Form(ByVal sWhere As String, Optional ByVal htParameters As Hashtable = Nothing) As cls_MELNEREX_Form
        Dim typForm As New cls_MELNEREX_Form
        Try
            ' Only the first match is kept, but GetForms fully loads every matching row, each with
            ' its own report, builder and schedule lookups.
            Dim lstForms As List(Of cls_MELNEREX_Form) = GetForms(sWhere, False, htParameters)
            If lstForms.Count > 0 Then typForm = lstForms(0)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typForm
    End Function

    ''' <summary>
    ''' The forms matching sWhere with their stored columns only (no layout, report or schedule).
    ''' </summary>
    Public Function GetForms_Lite(ByVal sWhere As String) As List(Of cls_MELNEREX_Form)
        ' No parameter table is passed, so any values must already be written into sWhere.
        Return GetForms(sWhere, True)
    End Function

    ''' <summary>
    ''' Deletes the form row. The report and builder it uses stay.
    ''' </summary>
    Public Function DeleteForm(ByVal lID As Long) As Boolean
        Try
            ' IDs of zero or below are refused before any SQL runs.
            If lID <= 0 Then Return False
            Dim htParameters As New Hashtable From {{"@ID", lID}}
            If _typConnection.dbcConnector.ExecSQL("DELETE FROM [MELNEREX_Form] WHERE [ID] = @ID", htParameters) Then Return True
            ' When ExecSQL returns False, the connector's stored error is reported and control
            ' falls through to return False.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Private Function GetForms(ByVal sWhere As String, ByVal bLite As Boolean, Optional ByVal htParameters As Hashtable = Nothing) As List(Of cls_MELNEREX_Form)
        Dim lstForms As New List(Of cls_MELNEREX_Form)
        Try
            ' sWhere is appended as given, so it can carry ORDER BY as well as WHERE. The result
            ' table is named "Table" and read back as Tables(0).
            Dim dtsForms As DataSet = _typConnection.dbcConnector.GetDataSet("SELECT * FROM [MELNEREX_Form] " & sWhere, "Table", htParameters)
            ' DatasetIsEmpty has three outcomes. Error is reported, False (rows present) is
            ' mapped, and True (no rows) matches no case, so an empty list is returned.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsForms)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drwForm As DataRow In dtsForms.Tables(0).Rows
                        lstForms.Add(Populate_MELNEREX_Form(drwForm, bLite))
                    Next
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstForms
    End Function

    ''' <summary>
    ''' Val turns each text value from ColumnValue into a number, reading leading digits and giving
    ''' 0 when there are none. For example, "12" gives 12 and "" gives 0.
    ''' </summary>
    Private Function Populate_MELNEREX_Form(ByVal drwForm As DataRow, ByVal bLite As Boolean) As cls_MELNEREX_Form
        Dim typForm As New cls_MELNEREX_Form
        Try
            With typForm
                .ID = Val(clsCommonFunctions.ColumnValue(drwForm, "ID"))
                .MELNEREXBuilderID = Val(clsCommonFunctions.ColumnValue(drwForm, "MELNEREXBuilderID"))
                .MELNEREXReportID = Val(clsCommonFunctions.ColumnValue(drwForm, "MELNEREXReportID"))
                .Name = clsCommonFunctions.ColumnValue(drwForm, "Name")
                .Description = clsCommonFunctions.ColumnValue(drwForm, "Description")
                .Code = clsCommonFunctions.ColumnValue(drwForm, "Code")
                .TypeID = Val(clsCommonFunctions.ColumnValue(drwForm, "TypeID"))
                .DataSourceTypeID = Val(clsCommonFunctions.ColumnValue(drwForm, "DataSourceTypeID"))
                .DataSourceName = clsCommonFunctions.ColumnValue(drwForm, "DataSourceName")
                .IsModified = Val(clsCommonFunctions.ColumnValue(drwForm, "IsModified"))
                .CreatedByID = Val(clsCommonFunctions.ColumnValue(drwForm, "CreatedByID"))
                .UpdatedByID = Val(clsCommonFunctions.ColumnValue(drwForm, "UpdatedByID"))
                ' A date is set only when its text is non-empty, so a NULL date leaves the
                ' property at its default. The value itself is converted from the row with CDate.
                If clsCommonFunctions.ColumnValue(drwForm, "DateCreated") <> "" Then .DateCreated = CDate(drwForm("DateCreated"))
                If clsCommonFunctions.ColumnValue(drwForm, "DateUpdated") <> "" Then .DateUpdated = CDate(drwForm("DateUpdated"))
                .Active = Val(clsCommonFunctions.ColumnValue(drwForm, "Active"))
                .ReportItemID = Val(clsCommonFunctions.ColumnValue(drwForm, "ReportItemID"))
                .DesignFilterString = clsCommonFunctions.ColumnValue(drwForm, "DesignFilterString")
                .DesignPreviewRows = Val(clsCommonFunctions.ColumnValue(drwForm, "DesignPreviewRows"))
                .NextFormID = Val(clsCommonFunctions.ColumnValue(drwForm, "NextFormID"))
                .ModuleID = Val(clsCommonFunctions.ColumnValue(drwForm, "ModuleID"))
                .AlwaysPrintNextForm = Val(clsCommonFunctions.ColumnValue(drwForm, "AlwaysPrintNextForm"))
                ._Orig_ID = .ID
                ._Orig_TypeID = .TypeID
                ' The lite path returns here, inside the With and the Try, so enums, layout,
                ' report, builder and schedule are all skipped.
                If bLite Then Return typForm

                ._eDataSourceType = clsParamVar.GetEnum(_typConnection, "MELNEREX_INPUT_DATASOURCE_TYPE", .DataSourceTypeID, ReturnTypes.NumField1, False)
                ._eReportItem = clsParamVar.GetEnum(_typConnection, "LANTAVIA_FORMS_REPORT_ITEM", .ReportItemID, ReturnTypes.NumField1, False)

                ' The layout is stored as bytes (VARBINARY); a text column is read as its UTF-8 bytes.
                Dim arrLayout() As Byte = Nothing
                ' A missing column or a NULL value leaves arrLayout Nothing, and the report layout
                ' is then not touched.
                If drwForm.Table.Columns.Contains("ReportLayout") AndAlso Not IsDBNull(drwForm("ReportLayout")) Then
                    If TypeOf drwForm("ReportLayout") Is Byte() Then
                        arrLayout = DirectCast(drwForm("ReportLayout"), Byte())
                    Else
                        arrLayout = System.Text.Encoding.UTF8.GetBytes(drwForm("ReportLayout").ToString)
                    End If
                End If
                ' An empty array is treated like NULL. ReportLayout and the stream are built from
                ' the same bytes, so the text and the loaded report match.
                If arrLayout IsNot Nothing AndAlso arrLayout.Length > 0 Then
                    .ReportLayout = System.Text.Encoding.UTF8.GetString(arrLayout)
                    ._mstrReportLayout = New MemoryStream(arrLayout)
                    ._XtraReport.LoadLayout(._mstrReportLayout)
                    ' Position is reset after LoadLayout so that a later reader of
                    ' _mstrReportLayout starts from the beginning rather than wherever loading
                    ' left it.
                    ._mstrReportLayout.Position = 0
                End If

                ' An ID of 0 or below skips the lookup and leaves the linked object as the new
                ' form created it.
                If .MELNEREXReportID > 0 Then ._MELNEREXReport = clsMELNEREX_Report.GetMELNEREXReport(.MELNEREXReportID, _typConnection)
                If .MELNEREXBuilderID > 0 Then ._MELNEREXBuilder = clsMELNEREX_Builder.GetMELNEREXBuilder(.MELNEREXBuilderID, _typConnection)
                ._TaskSchedule = clsTaskSchedule.GetTaskSchedule(eTaskType.DataWizardForm, .ID, _typConnection, True)
                ' _Orig_TaskSchedule is set only when a schedule comes back, from its Clone.
                If ._TaskSchedule IsNot Nothing Then ._Orig_TaskSchedule = ._TaskSchedule.Clone
            End With
        Catch ex As Exception
            ' An exception part way through returns the partly filled form, and the fields after
            ' the failing step keep their defaults.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typForm
    End Function


End Class
