' Shared operations for data-wizard builders, the reports built on them, and the forms that sit on
' reports or directly on builders. Before an edit or delete, methods look up dependent reports and
' forms and ask the user to confirm, and they decide whether a standard item may be overwritten or
' must become a user copy. A report export runs the report's SQL, appends a totals row, loads the
' rows into an in-memory grid laid out like the report, and hands that grid to
' BuildExportXtraGrid, which may strip the header line from text output. A form export goes
' through BuildExportMELNEREXForm instead, which points the form's XtraReport data source at the
' application's database before rendering. The only shared state is the connection object passed
' to the constructor, which every method uses for queries, prompts and error reporting; on an
' exception each method reports through its handler and returns its default value.
#Region "Imports"
Imports CentralHandlerLibrary
Imports System.IO
Imports System.Net.Mail
Imports DevExpress.DataAccess.ConnectionParameters
Imports Microsoft.Data.SqlClient
Imports System.ComponentModel
#End Region

''' <summary>
''' Holds one connection object and no other working state, so one instance can serve any number of
''' builders, reports and forms in turn.
''' </summary>
Public Class clsMELNEREX_Common
    Implements IDisposable

#Region "Declarations"
    ''' <summary>
    ''' Column name kept as a public constant so other code can refer to the natural display order
    ''' column by one shared spelling.
    ''' </summary>
    Public Const ksNaturalOrderColumnName As String = "NaturalDisplayOrder"
    ''' <summary>
    ''' Set once in the constructor and used by every instance method for database access, parameter
    ''' lookups, user prompts, security checks and error reporting. A Nothing here would make each
    ''' method fail into its own catch block.
    ''' </summary>
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

#End Region
    ''' <summary>
    ''' Only stores the connection. The catch reports through the same connection, so if that report
    ''' itself fails, the second exception goes up to the caller.
    ''' </summary>
    Public Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a builder may be saved. A builder that is not of the standard forms type, or
    ''' has not been saved yet (ID 0), can always be saved. A saved standard builder can be saved
    ''' only when the current user is a super user and answers Yes to the warning. Every other path
    ''' leaves the result at False, including any exception.
    ''' </summary>
    Public Function SavingCopyOfStandard(typBuilder As cls_MELNEREX_Builder) As Boolean
        SavingCopyOfStandard = False

        Try
            ' Resolves the parameter ID that marks the standard forms type, so the comparison
            ' below works on stored IDs and not on the enum value itself.
            Dim lFormsType As Long = clsParamVar.GetValue(_typConnection, "LANTAVIA_FORMS_TYPE", LANTAVIA.Enums.ReturnTypes.NumField1, LANTAVIA.Enums.enumLANTAVIAFormsType.Standard, LANTAVIA.Enums.ReturnTypes.ID)

            ' The original type ID is used, not the current one, so a builder that began as
            ' standard is still treated as standard even if its type was changed in memory. VB's
            ' And evaluates both sides here.
            If typBuilder._Orig_TypeID = lFormsType And typBuilder.ID > 0 Then
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    ' Shows the message registered under this key and accepts only a Yes answer.
                    ' No and any other answer leave the result False.
                    If _typConnection.chlHandler.MLMsg_Handler("frmMELNEREXBuilder_1", vbYesNo + vbCritical + vbQuestion) = Windows.Forms.DialogResult.Yes Then
                        SavingCopyOfStandard = True
                        Exit Function
                    End If
                End If

            Else
                ' Non-standard or unsaved builders skip every prompt.
                SavingCopyOfStandard = True
                Exit Function
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' The report version of the save rule, which also offers a way out: a standard report can be
    ''' turned into a new user copy. The first prompt lets a super user save over the standard
    ''' report. The second prompt is shown to every user and, on Yes, turns the object in memory
    ''' into an unsaved user report. For example, a super user who answers Yes then No saves over
    ''' the standard report, while one who answers No then Yes gets a new copy.
    ''' </summary>
    Public Function SavingCopyOfStandard(typReport As cls_MELNEREX_Report) As Boolean
        SavingCopyOfStandard = False

        Try
            ' Same standard-type lookup as the builder overload, made through the parameter
            ' collection and not through clsParamVar.
            Dim lFormsType As Long = _typConnection.prmParameters.GetParamID("LANTAVIA_FORMS_TYPE", LANTAVIA.Enums.SearchParam_Types.Code_1, LANTAVIA.Enums.enumLANTAVIAFormsType.Standard, LANTAVIA.Enums.SearchParam_SortByTypes.Code1)

            If typReport._Orig_TypeID = lFormsType And typReport.ID > 0 Then
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    ' Sets True but does not exit, so the super user still sees the save-as-new
                    ' prompt below.
                    If _typConnection.chlHandler.MLMsg_Handler("frmMELNEREXReport_1", vbYesNo + vbCritical + vbQuestion) = Windows.Forms.DialogResult.Yes Then
                        SavingCopyOfStandard = True
                    End If
                End If
                ' Runs whether or not the super-user prompt was shown or answered, so a No here
                ' keeps whatever result the first prompt set.
                If _typConnection.chlHandler.MLMsg_Handler("frmMELNEREXReport_2", vbYesNo + vbCritical + vbQuestion) = Windows.Forms.DialogResult.Yes Then
                    ' ID 0 makes the following save insert a new record in place of updating the
                    ' standard one.
                    typReport.ID = 0
                    typReport._AffirmedSaveAsNew = True 'don't warn again
                    ' Moves the copy to the user forms type so it no longer matches lFormsType,
                    ' and later calls take the non-standard branch.
                    typReport.TypeID = _typConnection.prmParameters.GetParamID("LANTAVIA_FORMS_TYPE", LANTAVIA.Enums.SearchParam_Types.Code_1, LANTAVIA.Enums.enumLANTAVIAFormsType.User, LANTAVIA.Enums.SearchParam_SortByTypes.Code1)

                    ' The copy gets a fresh task schedule of the report-build task type. Its clone
                    ' becomes the original, so the schedule starts with no pending difference.
                    typReport._TaskSchedule = New LANTAVIA.Entities.cls_TaskSchedule(LANTAVIA.Enums.eTaskType.Tist_BuildMELNEREXReportExcelbE)
                    typReport._Orig_TaskSchedule = typReport._TaskSchedule.Clone

                    SavingCopyOfStandard = True

                    ' Releases the lock held on the standard report through _Orig_ID, because ID
                    ' has just been cleared and the copy will be saved as a different record.
                    clsRecordLock.UnLockRecord(LANTAVIA.Enums.eRecordLockType.MELNEREXReports, typReport._Orig_ID, _typConnection)
                End If
            Else
                ' Non-standard or unsaved reports need no confirmation.
                SavingCopyOfStandard = True
                Exit Function
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the builder by ID and applies the builder dependency check. It returns True when
    ''' saving can go ahead, and False when the user declined or an error occurred.
    ''' </summary>
    Public Function WarnBuilderChanges(lBuilderID As Long) As Boolean
        WarnBuilderChanges = False

        Try
            ' The full builder is loaded, but the dependency check only reads its ID.
            Dim typBuilder As cls_MELNEREX_Builder = clsMELNEREX_Builder.GetMELNEREXBuilder(lBuilderID, _typConnection)
            Return ChangesCanBreakOthers(typBuilder)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Report counterpart of WarnBuilderChanges, used by DeleteMELNEREXReport as its first gate.
    ''' </summary>
    Public Function WarnReportChanges(lReportID As Long) As Boolean
        WarnReportChanges = False

        Try
            ' The report is loaded from the database, so the check reflects stored dependants and
            ' not unsaved edits.
            Dim typReport As cls_MELNEREX_Report = clsMELNEREX_Report.GetMELNEREXReport(lReportID, _typConnection)
            Return ChangesCanBreakOthers(typReport)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when it is fine to go ahead: the builder is unsaved, no report uses it, or the
    ''' user confirmed the warning. It returns False when the user declines or an error occurs. When
    ''' reports exist, the prompt is shown even if none of them has a form.
    ''' </summary>
    Public Function ChangesCanBreakOthers(typBuilder As cls_MELNEREX_Builder) As Boolean
        'This function checks if any modification or removal of this 
        'Data Wizard Builder will affect existing Reports or Forms.
        ChangesCanBreakOthers = False

        Try
            Dim typReportList As New List(Of cls_MELNEREX_Report)
            Dim typFormList As New List(Of cls_MELNEREX_Form)

            Dim sReportIDs As String = ""
            Dim sReportLabels As String = ""
            Dim sFormLabels As String = ""

            Dim clsForms As New clsMELNEREX_Form(_typConnection)

            ' An unsaved builder cannot yet be referenced by any report.
            If typBuilder.ID = 0 Then
                Return True
            End If

            ' Finds reports by builder ID, using the lite loader because only name, description
            ' and ID are read.
            typReportList = clsMELNEREX_Report.GetReports_Lite(" WHERE MELNEREXBuilderID = " & typBuilder.ID, _typConnection)

            ' With no dependent report there is also no form reached through one, so no prompt is
            ' needed.
            If typReportList.Count = 0 Then
                Return True
            End If

            ' One line per report, for example "Name: Sales, Desc: Monthly totals", joined with CR
            ' LF for the message.
            sReportLabels = String.Join(vbCrLf, typReportList.Select(Function(x) "Name: " & x.Name & ", Desc: " & x.Description).ToArray)
            ' Builds the ID list used in the IN clause below. For example, reports 4 and 9 give
            ' "4,9", which makes the form filter MELNEREXReportID IN (4,9). The list cannot be
            ' empty here, because the zero-count case has already returned.
            sReportIDs = String.Join(",", typReportList.Select(Function(x) x.ID.ToString()).ToArray)

            'check forms
            typFormList = clsForms.GetForms_Lite(" WHERE MELNEREXReportID IN (" & sReportIDs & ") ")
            ' Only forms reached through this builder's reports are listed here. Forms tied
            ' straight to the builder are checked in DeleteMELNEREXBuilder.
            sFormLabels = String.Join(vbCrLf, typFormList.Select(Function(x) "Name: " & x.Name & ", Desc: " & x.Description).ToArray)

            ' Both label strings are passed to the message, and only an exact Yes counts as
            ' permission to proceed.
            Return _typConnection.chlHandler.MLMsg_Handler("clsMELNEREX_Builder_1", vbYesNo + vbCritical + vbQuestion,
                                                            {sReportLabels, sFormLabels}) = vbYes

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Report counterpart of the builder check: it returns True when the report is unsaved, no form
    ''' uses it, or the user confirms the warning listing those forms.
    ''' </summary>
    Public Function ChangesCanBreakOthers(typReport As cls_MELNEREX_Report) As Boolean
        'This function checks if any modification or removal of this 
        'Data Wizard Report will affect existing Forms.
        ChangesCanBreakOthers = False

        Try
            Dim typFormList As New List(Of cls_MELNEREX_Form)
            Dim sFormLabels As String = ""
            Dim clsForms As New clsMELNEREX_Form(_typConnection)

            ' An unsaved report cannot have dependent forms.
            If typReport.ID = 0 Then
                Return True
            End If

            'check forms
            typFormList = clsForms.GetForms_Lite(" WHERE MELNEREXReportID IN (" & typReport.ID & ") ")

            ' No prompt is shown when no form refers to this report.
            If typFormList.Count = 0 Then
                Return True
            End If
            ' Same "Name: …, Desc: …" line format as the builder check, one line per form.
            sFormLabels = String.Join(vbCrLf, typFormList.Select(Function(x) "Name: " & x.Name & ", Desc: " & x.Description).ToArray)

            ' Only a Yes answer returns True. No, or an exception, leaves the default False.
            Return _typConnection.chlHandler.MLMsg_Handler("clsMELNEREX_Report_1", vbYesNo + vbCritical + vbQuestion,
                                                            {sFormLabels}) = vbYes

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function


    ''' <summary>
    ''' Fills newConnPM with the server, database, user name and password taken from a fresh
    ''' connection's connection string, creating the object when the caller passes Nothing. The
    ''' caller's variable is updated in place because the parameter is ByRef. It returns True on
    ''' success and False after reporting any error.
    ''' </summary>
    Public Function GetConnectionParametersFromDBConnector(ByRef newConnPM As MsSqlConnectionParameters) As Boolean
        'Strange things happen with the DBConnector connection and I didn't want to mess with it.
        'so create two more copies (one for the print engine, one for the export engine)
        Try
            'Return newConnPM of the connection string from _typconnection
            If newConnPM Is Nothing Then
                ' Makes sure the caller gets a usable parameter object even when it had none.
                newConnPM = New MsSqlConnectionParameters()
            End If
            ' A new connection is opened only to read its connection string, and the Using block
            ' disposes it straight afterwards.
            Using conCleanConnection As SqlConnection = _typConnection.dbcConnector.GetNewConnection()

                Dim connString As String = conCleanConnection.ConnectionString
                ' The generic builder parses the key/value pairs without needing to know the
                ' provider.
                Dim bldrConnProperties As New System.Data.Common.DbConnectionStringBuilder(False)
                bldrConnProperties.ConnectionString = connString

                ' Always SQL Server authentication. User name and password come from the
                ' connection string, not from the Windows login.
                newConnPM.AuthorizationType = MsSqlAuthorizationType.SqlServer
                ' The DbConnectionStringBuilder indexer throws when a key is absent, so a
                ' connection string without these four keys ends in the catch block and the method
                ' returns False.
                newConnPM.UserName = CStr(bldrConnProperties.Item("user id"))
                newConnPM.Password = CStr(bldrConnProperties.Item("password"))
                newConnPM.DatabaseName = CStr(bldrConnProperties.Item("initial catalog"))
                newConnPM.ServerName = CStr(bldrConnProperties.Item("data source"))

            End Using
            ' Reached only when all four values were read.
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the data source has the two extra queries that report templates bind to: "Company
    ''' Info", and a freshly regenerated "Print Info". It returns True when something new was added,
    ''' meaning Company Info was added or Print Info was not there before. It returns False when
    ''' only an existing Print Info was rebuilt, or on error.
    ''' </summary>
    Public Function EnsureExtraTablesAdded(ByRef sqlDBSource As DevExpress.DataAccess.Sql.SqlDataSource) As Boolean
        'in LANTAVIA the report templates use 'company info' and 'print info'.  Ensure the DBSchema has the right tables
        EnsureExtraTablesAdded = False
        Try
            Dim bPrintInfoRemoved As Boolean = False
            ' Company Info is added once and then left alone on later calls.
            If Not sqlDBSource.Queries.ContainsName("Company Info") Then
                Dim commandText As New DevExpress.DataAccess.Sql.CustomSqlQuery()
                commandText.Name = "Company Info"

                ' The Bookstore module switches the company query to the Thai view. The False
                ' argument is passed through to the module check as it stands.
                If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Bookstore_Module, _typConnection, False) Then
                    commandText.Sql = " SELECT TOP 1 * FROM [_ivCompanyInfo_Thai] "
                Else
                    commandText.Sql = " SELECT TOP 1 * FROM [_ivCompanyInfo] "
                End If
                sqlDBSource.Queries.Add(commandText)
                ' The caller learns that the source gained a query.
                EnsureExtraTablesAdded = True
            End If
            'remove the object each time!!  So we concatenate the IDS to the end of this query
            If sqlDBSource.Queries.ContainsName("Print Info") Then
                ' Dropped on every call so the next block can rebuild it with the current user's
                ' ID in its WHERE clause.
                sqlDBSource.Queries.Remove(sqlDBSource.Queries("Print Info"))
                ' Remembers that the query below replaces an existing one rather than adding
                ' something new.
                bPrintInfoRemoved = True
            End If

            ' After the removal above this condition always holds, so Print Info is added on every
            ' call.
            If Not sqlDBSource.Queries.ContainsName("Print Info") Then
                Dim commandText As New DevExpress.DataAccess.Sql.CustomSqlQuery()
                commandText.Name = "Print Info"

                commandText.Sql = GetSQL_PrintInfo()

                sqlDBSource.Queries.Add(commandText)
                ' A rebuilt Print Info does not count as a change on its own. For example, if both
                ' queries already existed the result is False, and if neither existed it is True.
                EnsureExtraTablesAdded = EnsureExtraTablesAdded Or Not bPrintInfoRemoved
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function
    ''' <summary>Each report always has a _ivPrintInfo table!  But this table is a bit like the PrintInfo table during the printing process.  eg.  it gets the copy number and total numbers so we can do the 'Original/Copy' thing on the report.  This table is prepopulated in LANTAVIA during the print process
    ''' It is actually prepopulated with one query for each of the copy numbers/header/watermarks.
    ''' </summary>
    Public Function GetSQL_PrintInfo(Optional ByRef typCopyDetail As clsLANTAVIAForms.CopyDetail = Nothing, Optional ByRef lstCopyControl As List(Of clsLANTAVIAForms.CopyDetail) = Nothing) As String
        ' An empty string is returned if building the SQL throws.
        GetSQL_PrintInfo = ""
        Try
            ' Without both a copy detail and its list, the query carries placeholder text and copy
            ' 1 of 1, which is enough for the designer schema. Passing only one of the two also
            ' selects this branch.
            If typCopyDetail Is Nothing OrElse lstCopyControl Is Nothing Then
                GetSQL_PrintInfo = " SELECT TOP 1 * "

                'Shared columns
                GetSQL_PrintInfo &= " ,'Copy Header' as CopyHeader "
                GetSQL_PrintInfo &= " ,'Copy Watermark' as CopyWatermark "
                GetSQL_PrintInfo &= " ,CAST(1 AS INT) as CopyNumber "
                GetSQL_PrintInfo &= " ,CAST(1 AS INT) as TotalCopies "

                ' The first _ivPrintInfo row for the current user supplies the base columns.
                GetSQL_PrintInfo &= " FROM [_ivPrintInfo] WHERE UserID = " & _typConnection.chlHandler.UserID
            Else
                ' The copy number is the detail's one-based position in the list. For example, the
                ' second of three entries gives CopyNumber 2, and TotalCopies is 3 from the line
                ' below. A detail that is not in the list gives IndexOf -1, so CopyNumber is 0.
                Dim iCopyNumber As Integer = lstCopyControl.IndexOf(typCopyDetail) + 1

                GetSQL_PrintInfo = " SELECT TOP 1 * "
                'Shared columns
                GetSQL_PrintInfo &= " ," & _typConnection.dbcConnector.Str2SQL(typCopyDetail.CopyHeader) & " as CopyHeader "
                GetSQL_PrintInfo &= " ," & _typConnection.dbcConnector.Str2SQL(typCopyDetail.CopyWatermark) & " as CopyWatermark "
                GetSQL_PrintInfo &= " ," & iCopyNumber.ToString & " as CopyNumber "
                GetSQL_PrintInfo &= " ," & lstCopyControl.Count.ToString & " as TotalCopies "

                GetSQL_PrintInfo &= " FROM [_ivPrintInfo] WHERE UserID = " & _typConnection.chlHandler.UserID
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Asks once, then deletes the form only. It returns the result of DeleteForm on Yes, and False
    ''' on No or on error.
    ''' </summary>
    Public Function DeleteMELNEREXForm(lFormID As Long) As Boolean
        'Deletes the Form but NOT the assoc Report or Builder

        Try
            'Delete MELNEREX object, which should cascade delete all the selected fields, user parameters, events and other danger bit. Leaving a Report.
            Dim clsForms As New clsMELNEREX_Form(_typConnection)
            ' Unlike report and builder deletion, there is no dependency check, because the form
            ' is the end of the chain.
            If _typConnection.chlHandler.MLMsg_Handler("clsMELNEREX_Form_1", vbYesNo + vbCritical + vbQuestion) = vbYes Then

                Return clsForms.DeleteForm(lFormID)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
        ' Reached on No and after an exception.
        Return False
    End Function
    ''' <summary>
    ''' Two gates must pass before deleting: the dependency check (no form uses the report, or the
    ''' user accepted the warning), then a separate delete confirmation. Declining either one
    ''' returns False.
    ''' </summary>
    Public Function DeleteMELNEREXReport(lReportID As Long) As Boolean

        ' Errors from either prompt or the delete itself end here and give False.
        Try
            'warn if there are other forms that reference the report
            If WarnReportChanges(lReportID) Then

                'OK, nothing is using it. Delete it;
                If _typConnection.chlHandler.MLMsg_Handler("clsMELNEREX_Report_2", vbYesNo + vbCritical + vbQuestion) = vbYes Then

                    'Delete MELNEREX Repot object, which should cascade delete all the selected fields, user parameters, events and other danger bit. Leaving a Builder Object
                    Return clsMELNEREX_Report.DeleteReport(lReportID, _typConnection)
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
        ' Reached on any declined prompt or error.
        Return False
    End Function
    ''' <summary>
    ''' Deletion is refused outright while any report uses the builder, or any form uses it directly
    ''' or through one of those reports. In that case the names are listed in a message box and the
    ''' method returns False. Only an unused builder reaches the confirmation and the delete.
    ''' </summary>
    Public Function DeleteMELNEREXBuilder(lBuilderID As Long) As Boolean

        Try
            Dim typReportList As New List(Of cls_MELNEREX_Report)
            Dim typFormList As New List(Of cls_MELNEREX_Form)

            Dim sReportIDs As String = ""
            Dim sReportLabels As String = ""
            Dim sFormLabels As String = ""
            Dim sErrMsg As String = ""

            Dim clsForms As New clsMELNEREX_Form(_typConnection)
            ' Report lookup by builder ID, as in ChangesCanBreakOthers.
            typReportList = clsMELNEREX_Report.GetReports_Lite(" WHERE MELNEREXBuilderID = " & lBuilderID, _typConnection)
            If typReportList.Count > 0 Then
                ' Each name already ends in CR LF and the join adds another, so the names appear
                ' separated by blank lines: "- A", blank line, "- B".
                sReportLabels = String.Join(vbCrLf, typReportList.Select(Function(x) "- " & x.Name & vbCrLf).ToArray)
                ' ID list for the IN clause, for example "4,9". It is built only when there is at
                ' least one report, so the IN list is never empty.
                sReportIDs = String.Join(",", typReportList.Select(Function(x) x.ID.ToString()).ToArray)

                'check reports for forms
                typFormList = clsForms.GetForms_Lite(" WHERE MELNEREXReportID IN (" & sReportIDs & ") ")
            End If
            'check builders for forms
            typFormList.AddRange(clsForms.GetForms_Lite(" WHERE MELNEREXBuilderID = " & lBuilderID))

            ' Forms from both lookups share one list and one label block.
            If typFormList.Count > 0 Then
                sFormLabels = String.Join(vbCrLf, typFormList.Select(Function(x) "- " & x.Name & vbCrLf).ToArray)
            End If

            ' Any dependant at all blocks the delete, and no confirmation is offered in that case.
            If typReportList.Count <> 0 Or typFormList.Count <> 0 Then
                sErrMsg = "You cannot delete a Builder that is currently in use." & vbCrLf & vbCrLf
                If sReportLabels <> "" Then
                    sErrMsg &= "This Data Wizard Builder is used in the following Reports:" & vbCrLf
                    sErrMsg &= sReportLabels
                End If
                If sFormLabels <> "" Then
                    sErrMsg &= vbCrLf & "This Data Wizard Builder is used in the following Forms:" & vbCrLf
                    sErrMsg &= sFormLabels
                End If

                ' A plain message box with built-in English text, not a message key.
                System.Windows.Forms.MessageBox.Show(sErrMsg, "Cannot Delete Builder", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
            Else
                'OK, nothing is using it. Delete it;
                If _typConnection.chlHandler.MLMsg_Handler("clsMELNEREX_Builder_2", vbYesNo + vbCritical + vbQuestion) = vbYes Then

                    'Delete MELNEREX object, which should cascade delete all the selected fields, user parameters, events and other danger bit.
                    Return clsMELNEREX_Builder.DeleteBuilder(lBuilderID, _typConnection)
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
        ' Reached when the delete was blocked, the user said No, or an error occurred.
        Return False
    End Function

    ''' <summary>
    ''' Renders a form's XtraReport into msStream in the requested format. The report's connection
    ''' parameters are filled from the application's connection first. It returns True when the
    ''' stream is non-empty afterwards, and False on error.
    ''' </summary>
    Public Function BuildExportMELNEREXForm(Report As DevExpress.XtraReports.UI.XtraReport, eAttachType As eEmailAttachFileType, ByRef msStream As MemoryStream) As Boolean

        Try
            'We have to force a 'createDocument' before we can export the form..
            'This will set a number of properties in the report we need (exportoptions, printoptions.pdfssecurityoptions)

            Dim newConnPM As MsSqlConnectionParameters = CType(Report.DataSource.Connection.ConnectionParameters, MsSqlConnectionParameters)
            ' The report's own parameter object is passed ByRef and filled in place. If it was
            ' Nothing, a new one is created and the next line attaches it.
            GetConnectionParametersFromDBConnector(newConnPM)
            ' The connection parameters are reassigned so the report holds the updated object,
            ' whether it was filled in place or newly created.
            Report.DataSource.Connection.ConnectionParameters = newConnPM

            ' The document has to be created before exporting, because creation sets the export
            ' and print options that the exports below depend on.
            Report.CreateDocument()
            ' A type not listed here writes nothing, so the result depends only on what the stream
            ' held already.
            Select Case eAttachType
                Case eEmailAttachFileType.textCSV
                    Dim textOptions As New DevExpress.XtraPrinting.TextExportOptions
                    textOptions.QuoteStringsWithSeparators = True
                    textOptions.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                    textOptions.Separator = ","
                    ' CSV uses the plain text exporter with a comma separator and quotes fields
                    ' that contain the separator.
                    Report.ExportToText(msStream, textOptions)

                Case eEmailAttachFileType.textPlain
                    Dim textOptions As New DevExpress.XtraPrinting.TextExportOptions
                    textOptions.QuoteStringsWithSeparators = True
                    textOptions.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                    textOptions.Separator = vbTab
                    Report.ExportToText(msStream, textOptions)

                Case eEmailAttachFileType.xls
                    ' Nothing is passed for the XLS options.
                    Report.ExportToXls(msStream, Nothing)

                Case eEmailAttachFileType.xlsx
                    Report.ExportToXlsx(msStream)

                Case eEmailAttachFileType.html
                    Report.ExportToHtml(msStream)

                Case eEmailAttachFileType.rtf
                    Report.ExportToRtf(msStream)

                Case eEmailAttachFileType.pdf
                    Report.ExportToPdf(msStream)


            End Select

            ' The check is on total stream length, so content already in the stream also counts as
            ' success.
            Return msStream.Length > 0

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the grid's main view to msStream in the chosen format. Returns False when the grid
    ''' is Nothing or nothing was written. The separator defaults to comma for CSV and tab for text.
    ''' </summary>
    Public Function BuildExportXtraGrid(grdGrid As DevExpress.XtraGrid.GridControl, eAttachType As eEmailAttachFileType, ByRef msStream As MemoryStream, Optional sSeperator As String = "", Optional bIncludeHeaders As Boolean = True) As Boolean
        'EXPORT THE RECORDS THEN ATTACH THEM TO THE FORM
        Try
            ' With no grid the function falls through and returns its default False.
            If Not grdGrid Is Nothing Then
                Dim grdGridView As LANTAVIAGrid.XtraDBGridView

                ' The main view is assigned to the application's grid view type, which the export
                ' calls below run on.
                grdGridView = grdGrid.MainView

                Select Case eAttachType
                    Case eEmailAttachFileType.textCSV
                        Dim csvOptions As New DevExpress.XtraPrinting.CsvExportOptions
                        csvOptions.QuoteStringsWithSeparators = True
                        csvOptions.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                        ' Separator choice for CSV: an empty string gives a comma, "TAB" in any
                        ' letter case gives a tab, and any other text is used as given. For
                        ' example, ";" produces semicolon-separated output.
                        If sSeperator <> "" Then
                            csvOptions.Separator = sSeperator
                        Else
                            csvOptions.Separator = ","
                        End If
                        ' Runs after the assignment above, so "TAB" is first set as literal text
                        ' and then replaced here by a real tab.
                        If sSeperator.ToUpper = "TAB" Then
                            csvOptions.Separator = vbTab
                        End If
                        grdGridView.ExportToCsv(msStream, csvOptions)
                        ' The header line is removed after export. msStream is replaced by a new
                        ' stream, so the caller's variable points at the stripped copy.
                        If Not bIncludeHeaders Then
                            msStream = StripHeaderFromMemoryStream(msStream)
                        End If
                    Case eEmailAttachFileType.textPlain
                        ' Plain text defaults to a tab separator when none is given. A supplied
                        ' separator, including "TAB", is used as the literal text.
                        Dim csvOptions As New DevExpress.XtraPrinting.CsvExportOptions
                        csvOptions.QuoteStringsWithSeparators = True
                        csvOptions.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                        If sSeperator <> "" Then
                            csvOptions.Separator = sSeperator
                        Else
                            csvOptions.Separator = vbTab
                        End If

                        ' Rewrites the bound rows before export so embedded CR LF pairs become
                        ' spaces, which keeps each record on one line of the text file.
                        For Each rowItem As DataRowView In grdGridView.DataSource
                            ' avoid this error being reported, breaking the chain of this code: Object reference not set to an instance of an object. occurs in the grdGridView.ExportToCsv
                            ' Example of where the data has markers Chr(13) & Chr(10), which is CrLf. These markers are causing the data to break over/across records
                            ' for TEXT files, must replace those Crlf with a space - This replaces a break in the file.
                            Dim objRow As DataRow = rowItem.Row
                            ' Every column of every row is converted to its string form for the
                            ' test, so a DBNull gives an empty string and is left unchanged.
                            For Each column As DataColumn In objRow.Table.Columns
                                If objRow(column.ColumnName).ToString().Contains(vbCrLf) Then
                                    objRow(column.ColumnName) = objRow(column.ColumnName).ToString().Replace(vbCrLf, " ")
                                    ' Commits the edit at once so the row state is not left
                                    ' modified. The change is made to the grid's actual data rows,
                                    ' not to a copy.
                                    objRow.AcceptChanges()
                                End If
                            Next
                        Next

                        ' Exported after cleaning so the text output reflects the rewritten
                        ' values.
                        grdGridView.ExportToCsv(msStream, csvOptions)
                        If Not bIncludeHeaders Then
                            msStream = StripHeaderFromMemoryStream(msStream)
                        End If

                    Case eEmailAttachFileType.xls
                        grdGridView.ExportToXls(msStream)

                    Case eEmailAttachFileType.xlsx
                        grdGridView.ExportToXlsx(msStream)

                    Case eEmailAttachFileType.html
                        grdGridView.ExportToHtml(msStream)

                    Case eEmailAttachFileType.rtf
                        grdGridView.ExportToRtf(msStream)

                    Case eEmailAttachFileType.pdf
                        grdGridView.ExportToPdf(msStream)

                End Select

                ' Success means the stream ended up non-empty.
                Return msStream.Length > 0
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies every line after the first into a new stream, positioned at 0 and ready to read. For
    ''' example, "A,B / 1,2 / 3,4" becomes "1,2 / 3,4". An empty input gives an empty stream. On
    ''' error it reports and returns Nothing.
    ''' </summary>
    Private Function StripHeaderFromMemoryStream(strMemoryStream As MemoryStream) As MemoryStream
        Try
            'Convert the memory stream to a string
            strMemoryStream.Position = 0
            Dim stringContent As String
            Dim MemoryStreamReader As StreamReader = New StreamReader(strMemoryStream)
            ' The whole content is read into a string. The line copy below then rereads the stream
            ' through the parser.
            stringContent = MemoryStreamReader.ReadToEnd()

            Dim bFirstLine As Boolean = False

            Dim fp As FileIO.TextFieldParser = Nothing
            ' Rewound again because ReadToEnd left the position at the end.
            strMemoryStream.Position = 0

            ' The delimiter settings do not affect ReadLine, which returns each raw line, so
            ' quoted fields are copied unchanged.
            fp = New FileIO.TextFieldParser(strMemoryStream)
            fp.SetDelimiters(",")
            fp.HasFieldsEnclosedInQuotes = True
            fp.TextFieldType = FileIO.FieldType.Delimited

            Dim newMemoryStream As New System.IO.MemoryStream
            Dim sw As New StreamWriter(newMemoryStream)

            Dim currentLine As String
            ' Primed with the first line so the loop can drop it before writing anything.
            currentLine = fp.ReadLine
            ' The flag is False only on the first pass. That pass skips writing the header, and
            ' every later pass writes the current line before reading the next one.
            Do
                If bFirstLine Then
                    'copy string to new string.
                    sw.WriteLine(currentLine)
                Else
                    ' From the next pass on, lines are copied.
                    bFirstLine = True
                End If

                currentLine = fp.ReadLine
                ' ReadLine returns Nothing at the end of the data, which ends the copy.
                If currentLine Is Nothing Then
                    Exit Do
                End If
            Loop

            ' Without the flush, the writer's buffered lines would not reach newMemoryStream.
            sw.Flush()
            ' Rewound so the caller can read or attach the stream from the start.
            newMemoryStream.Position = 0

            Return newMemoryStream

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Runs the report's SQL, loads the rows into an in-memory grid laid out like the report, and
    ''' exports that grid. Returns False when typReport or msStream is Nothing, the SQL is empty,
    ''' the query fails, or no rows come back. sContentType is set before the query runs, even if
    ''' the export later fails.
    ''' </summary>
    Public Function BuildExportDocument(typReport As cls_MELNEREX_Report, eAttachType As eEmailAttachFileType, ByRef msStream As MemoryStream, ByRef sAttachmentName As String, ByRef sContentType As String,
                                        Optional sWhere As String = "", Optional sFields As String = "") As Boolean
        'Purpose : Get the attachmentfile as long as it's of the correct type AND It contains information
        'Check attachment CAN be found, and check attachment type is correct (has the right file extension; But return content type)
        ' - sFields - this is a list of the fields we are interested in. if empty the SELECT only a few of them 
        Try
            ' Without a matching branch below, the function returns its default False: missing
            ' report or stream, empty SQL, a query error or no rows.
            Dim sSQL As String = ""
            Dim ds As DataSet
            Dim sFileExt As String = String.Empty
            If typReport IsNot Nothing Then
                If msStream IsNot Nothing Then
                    ' With a field list, the report's full query becomes a derived table that is
                    ' then narrowed. For example, sFields "Code,Qty" gives SELECT Code,Qty FROM (
                    ' <report SQL> <sWhere> ) AS Lines, and the closing part is added further
                    ' down.
                    If sFields <> "" Then
                        'this code is very redundant - but additional performance benefit for big exports where we only need some fields
                        sSQL = "SELECT " & sFields & " FROM ("
                        ' The report SQL is requested with no WHERE text here, because sWhere is
                        ' appended after it inside the derived table.
                        sSQL &= typReport.GetSQLStatement(0, 0, False, "")
                        sSQL &= sWhere 'Add the sql where (if passed one, ignored on the popup form)
                    Else
                        'The original pathway.
                        'sWhere = type popup where clause ("Pop In Parameters" e.g. objclsReports.Report_Get_One(lReportID, sWhere, False)
                        sSQL &= typReport.GetSQLStatement(0, 0, False, sWhere)

                    End If
                    ' On the field-list path the text always starts with SELECT, so only the
                    ' report-only path can stop here.
                    If sSQL.Trim = "" Then
                        Return False
                    End If

                    ' Closes the derived table opened above. This must come after the empty check
                    ' so that a partial statement is never run.
                    If sFields <> "" Then
                        sSQL &= " ) AS Lines "
                    End If

                    ' The content type is written back before the query runs, so the caller
                    ' receives it even when the function later returns False.
                    Select Case eAttachType
                        Case eEmailAttachFileType.textCSV
                            sFileExt = "." & typReport.ExportFileExtension
                            ' An empty ExportFileExtension gives just ".", which is replaced by
                            ' the default. For example, an empty extension gives ".csv", while
                            ' "tsv" gives ".tsv".
                            If sFileExt = "." Then sFileExt = ".csv"
                            sContentType = "text/plain; charset=us-ascii"
                        Case eEmailAttachFileType.textPlain
                            sFileExt = "." & typReport.ExportFileExtension
                            If sFileExt = "." Then sFileExt = ".txt"
                            sContentType = "text/plain; charset=us-ascii"
                        Case eEmailAttachFileType.xls
                            sFileExt = ".xls"
                            sContentType = "application/xls"
                        Case eEmailAttachFileType.xlsx
                            sFileExt = ".xlsx"
                            sContentType = "application/xlsx"
                        Case eEmailAttachFileType.html
                            sFileExt = ".html"
                            sContentType = "application/html"
                        Case eEmailAttachFileType.rtf
                            sFileExt = ".rtf"
                            sContentType = "application/rtf"
                        Case eEmailAttachFileType.pdf
                            sFileExt = ".pdf"
                            sContentType = "application/pdf"
                    End Select
                    ' The composed SQL runs as a single statement on the connector.
                    ds = _typConnection.dbcConnector.GetDataSet(sSQL)
                    If gDebugMode Then gLog.WriteLog("SQL executed for MELNEREX report " & sSQL)
                    If gDebugMode Then gLog.WriteLog("Number of rows returned:" & ds.Tables(0).Rows.Count)
                    ' Only a result with rows goes on. A query error is reported and returns
                    ' False, and an empty result or any other state returns False quietly.
                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(ds)
                        Case LANTAVIA.Enums.TrueFalseErrorType.Error
                            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, _typConnection.dbcConnector.GetErrorException())
                            Exit Function
                        Case LANTAVIA.Enums.TrueFalseErrorType.True_
                            'No data returned
                            Exit Function
                        Case LANTAVIA.Enums.TrueFalseErrorType.False_
                            'Data returned
                        Case Else
                            Exit Function
                    End Select

                    ' Totals are appended before the suppressed columns are removed and before
                    ' binding, so totals are computed on the full data.
                    DatasetTotals(ds, typReport)

                    Dim grdResult As New LANTAVIAGrid.XtraDBGrid
                    Dim grdViewResult As New LANTAVIAGrid.XtraDBGridView(grdResult)

                    ' Fields marked to be suppressed are dropped from the table, so they do not
                    ' appear in the grid or the export.
                    For Each objField In typReport._MELNEREXBuilder.Fields
                        If objField.SupressInReport = LANTAVIA.Enums.YesNoType.Yes Then
                            If ds.Tables(0).Columns.Contains(objField.FieldAlias) Then
                                ds.Tables(0).Columns.Remove(objField.FieldAlias)
                            End If
                        End If
                    Next

                    ' These names identify the in-memory grid and view. The grid is never shown on
                    ' screen.
                    grdResult.Name = "Grid1"
                    grdResult.DataSource = ds.Tables(0)
                    grdResult.MainView = grdViewResult
                    ' An unparented control has no binding context, so one is given before
                    ' ForceInitialize, which creates the columns from the table.
                    grdResult.BindingContext = New BindingContext
                    grdResult.ForceInitialize()

                    'For each column in the dataset, give it a format:
                    For Each objField In typReport._MELNEREXBuilder.Fields
                        ' Only fields with a display format get column formatting here.
                        If objField.DisplayFormat <> "" Then
                            Dim sColumnName As String = "" 'make sure we find the column by FieldAlias or FieldName
                            sColumnName = objField.FieldAlias
                            ' Columns are matched by alias, falling back to the field name when
                            ' there is no alias.
                            If sColumnName = "" Then
                                sColumnName = objField.Name
                            End If
                            If grdViewResult.Columns(sColumnName) IsNot Nothing Then

                                ' Date fields get a display format and a date editor that uses the
                                ' same pattern as its mask and display format.
                                If objField.SqlDataType = LANTAVIA.Enums.enumSQLDataType.DATETIME Then
                                    grdViewResult.Columns(sColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                                    grdViewResult.Columns(sColumnName).DisplayFormat.FormatString = objField.DisplayFormat

                                    Dim rpiCustomDTEdit As DevExpress.XtraEditors.Repository.RepositoryItemDateEdit
                                    rpiCustomDTEdit = New DevExpress.XtraEditors.Repository.RepositoryItemDateEdit
                                    rpiCustomDTEdit.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                                    rpiCustomDTEdit.DisplayFormat.FormatString = objField.DisplayFormat
                                    rpiCustomDTEdit.Mask.EditMask = objField.DisplayFormat
                                    rpiCustomDTEdit.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.DateTime
                                    rpiCustomDTEdit.Mask.UseMaskAsDisplayFormat = True
                                    grdResult.RepositoryItems.Add(rpiCustomDTEdit)
                                    grdViewResult.Columns(sColumnName).ColumnEdit = rpiCustomDTEdit

                                ElseIf objField.SqlDataType = LANTAVIA.Enums.enumSQLDataType.DECIMAL_ Then

                                    ' Decimal fields get a numeric display format and an editor
                                    ' with a matching edit format. Other data types keep the
                                    ' grid's defaults.
                                    grdViewResult.Columns(sColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                                    grdViewResult.Columns(sColumnName).DisplayFormat.FormatString = objField.DisplayFormat

                                    Dim rpiCustomNUMBEdit As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
                                    rpiCustomNUMBEdit = New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
                                    rpiCustomNUMBEdit.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                                    rpiCustomNUMBEdit.EditFormat.FormatString = objField.DisplayFormat
                                    grdResult.RepositoryItems.Add(rpiCustomNUMBEdit)
                                    grdViewResult.Columns(sColumnName).ColumnEdit = rpiCustomNUMBEdit
                                End If
                            End If
                        End If
                    Next

                    grdViewResult.Name = "GridView1"

                    ' Auto width is turned off so BestFitColumns can size each column to its
                    ' content.
                    grdViewResult.OptionsView.ColumnAutoWidth = False
                    grdViewResult.BestFitColumns()
                    'Report Configuration
                    grdViewResult.OptionsPrint.PrintFooter = False
                    grdViewResult.OptionsPrint.PrintDetails = True
                    grdViewResult.OptionsPrint.ExpandAllDetails = True
                    If typReport.ShowGroupFooters = LANTAVIA.Enums.YesNoType.Yes Then
                        grdViewResult.OptionsMenu.ShowGroupSummaryEditorItem = True
                        grdViewResult.OptionsView.ShowFooter = True
                        grdViewResult.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.VisibleAlways
                        grdViewResult.OptionsPrint.PrintFooter = True
                    End If

                    ' Applies the saved column order, grouping, sorting and summaries after the
                    ' format settings above.
                    LoadReportColumnsAttributesToForm(grdResult, typReport, _typConnection)

                    ' Refreshes the grid so the export sees the layout applied above.
                    grdResult.RefreshDataSource()

                    ' The report's text separator and header choice are passed on. The header flag
                    ' is True only when the report's setting is Yes.
                    BuildExportDocument = BuildExportXtraGrid(grdResult, eAttachType, msStream, typReport.ExportTXTFieldSeperator, typReport.ExportTXTFileIncludesHeaders = LANTAVIA.Enums.YesNoType.Yes)

                    If BuildExportDocument Then
                        ' An empty name defaults to the trimmed report name, for example "Sales" +
                        ' ".csv". A given name is trimmed and gets the extension appended, for
                        ' example "Monthly " becomes "Monthly.csv".
                        If sAttachmentName = "" Then
                            sAttachmentName = typReport.Name.Trim & sFileExt
                        Else
                            sAttachmentName = sAttachmentName.Trim & sFileExt
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one extra row at the end of the table holding a total for each field that has a total
    ''' function. Function codes 1 to 5 select SUM, AVG, MIN, MAX or COUNT. Nothing is added for an
    ''' empty result.
    ''' </summary>
    Private Sub DatasetTotals(ByRef dtsDataset As DataSet, typReport As cls_MELNEREX_Report)
        Try
            If _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = LANTAVIA.Enums.TrueFalseErrorType.True_ Then
                'No Totals to add at this stage
                Exit Sub
            End If
            ' The row is created from the table's schema but not yet added. It is added only if
            ' some field needs a total.
            Dim objRow As DataRow = dtsDataset.Tables(0).NewRow
            ' Remembers the data row count, which is both the index the total row gets and the
            ' signal that it has not been added yet.
            Dim iCount As Integer = dtsDataset.Tables(0).Rows.Count
            Dim sTotalFunction As String = ""
            Dim dTotalvalue As Decimal

            For Each objField In typReport._MELNEREXBuilder.Fields
                If objField.TotalFunction > 0 Then
                    ' Only the first totalled field inserts the row. After that, Rows.Count is
                    ' iCount + 1 and the test fails. For example, with 10 data rows the total row
                    ' goes in at index 10.
                    If iCount = dtsDataset.Tables(0).Rows.Count Then
                        dtsDataset.Tables(0).Rows.InsertAt(objRow, iCount)
                    End If
                    If objField.TotalFunction = 1 Then sTotalFunction = "SUM" 'Sum
                    If objField.TotalFunction = 2 Then sTotalFunction = "AVG" 'Average
                    If objField.TotalFunction = 3 Then sTotalFunction = "MIN" 'Min
                    If objField.TotalFunction = 4 Then sTotalFunction = "MAX" 'Max
                    If objField.TotalFunction = 5 Then sTotalFunction = "COUNT" 'Count
                    ' The alias is used as the expression column. For example, code 1 on alias Qty
                    ' gives "SUM(Qty)".
                    sTotalFunction &= "(" & objField.FieldAlias & ")"
                    ' Compute runs over the whole table, including the total row inserted above.
                    ' The result is converted to Decimal.
                    dTotalvalue = CDec(dtsDataset.Tables(0).Compute(sTotalFunction, ""))
                    ' The total is written as formatted text with thousands separators and up to
                    ' six decimals. For example, 1234.5 becomes "1,234.5".
                    dtsDataset.Tables(0).Rows(iCount)(objField.FieldAlias) = Format(dTotalvalue, "#,##0.######")
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each saved report column's layout onto the matching grid column: positions, grouping,
    ''' format, sort and summaries. Header summaries become group summaries in the group row, and
    ''' footer summaries are shown in the group footer under that column. Saved columns with no
    ''' matching data column are skipped.
    ''' </summary>
    Private Shared Sub LoadReportColumnsAttributesToForm(grdResult As LANTAVIAGrid.XtraDBGrid, typReport As cls_MELNEREX_Report, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' The grid's main view is assigned to the application's grid view type.
            Dim grdView As LANTAVIAGrid.XtraDBGridView = grdResult.MainView

            'Loop through type array and add columns to the form
            'combine into the one method (as we do in elite)
            grdView.GroupSummary.Clear()
            ' Group summaries are cleared first, so the summaries added below are the only ones on
            ' the view.
            Dim typReportColumn As New cls_MELNEREX_Report_Column
            Dim sColumnname As String = ""
            Dim typGroupSummary As New DevExpress.XtraGrid.GridGroupSummaryItem
            Dim typColSummary As New DevExpress.XtraGrid.GridColumnSummaryItem

            ' Works in the order of the saved report columns.
            For Each typReportColumn In typReport.MELNEREXReportColumns
                sColumnname = typReportColumn.ColumnName
                ' The test is against the bound table's columns, so saved columns whose field is
                ' no longer in the data are skipped.
                If grdView.DataSource.table.Columns.Contains(sColumnname) Then
                    Dim objColumn1 As DevExpress.XtraGrid.Columns.GridColumn
                    objColumn1 = grdView.Columns(sColumnname)
                    'Copy transform data into column.
                    With typReportColumn
                        objColumn1.AbsoluteIndex = .AbsoluteIndex
                        objColumn1.VisibleIndex = .VisibleIndex
                        objColumn1.GroupIndex = .GroupIndex
                        objColumn1.GroupInterval = .GroupInterval
                        ' The saved format string replaces the column's display format string.
                        objColumn1.DisplayFormat.FormatString = typReportColumn.FormatString

                        'Summaries...
                        If .ColumnSummaryType <> DevExpress.Data.SummaryItemType.None Then
                            ' The column summary is added with the column name and the saved
                            ' summary format.
                            objColumn1.Summary.Add(.ColumnSummaryType, sColumnname, .ColumnSummaryFormat)
                        End If

                        'Sort Order
                        If .Sortorder <> 0 Then
                            ' A sort order of 0 leaves the column's sort unchanged.
                            objColumn1.SortOrder = .Sortorder
                        End If

                    End With

                    ' A new summary item is created for each kind, so header and footer summaries
                    ' on one column stay separate entries.
                    If typReportColumn.FooterSummaryType <> DevExpress.Data.SummaryItemType.None Or typReportColumn.HeaderSummaryType <> DevExpress.Data.SummaryItemType.None Then
                        If typReportColumn.HeaderSummaryType <> DevExpress.Data.SummaryItemType.None Then
                            ' Without a footer column assignment, a group summary is shown in the
                            ' group row.
                            typGroupSummary = New DevExpress.XtraGrid.GridGroupSummaryItem
                            With typReportColumn
                                typGroupSummary.FieldName = .ColumnName
                                typGroupSummary.SummaryType = DirectCast(.HeaderSummaryType, DevExpress.Data.SummaryItemType)
                                typGroupSummary.DisplayFormat = .HeaderDisplayFormat
                                grdView.GroupSummary.Add(typGroupSummary)
                            End With
                        End If

                        If typReportColumn.FooterSummaryType <> DevExpress.Data.SummaryItemType.None Then
                            'Add the grid
                            typGroupSummary = New DevExpress.XtraGrid.GridGroupSummaryItem
                            ' The group summary is tied to this column's footer, with the saved
                            ' footer name and format.
                            With typReportColumn
                                typGroupSummary.FieldName = .ColumnName
                                ' The grid column itself is assigned, so a rename of the saved
                                ' column name would leave this lookup returning Nothing.
                                typGroupSummary.ShowInGroupColumnFooter = grdView.Columns(.ColumnName)
                                typGroupSummary.ShowInGroupColumnFooterName = typReportColumn.FooterName
                                typGroupSummary.SummaryType = DirectCast(.FooterSummaryType, DevExpress.Data.SummaryItemType)
                                typGroupSummary.DisplayFormat = .FooterFormat
                                grdView.GroupSummary.Add(typGroupSummary)
                            End With
                        End If
                    End If
                Else
                    'DANG - The lookup field has vanished!!!!
                    'Nothing we can do about it (surely not automatically delete them!!!!
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the form's XtraReport. Returns False when the form, its report or msStream is
    ''' Nothing. Extensions are fixed here, and ExportFileExtension is not used for forms.
    ''' </summary>
    Public Function BuildExportDocument(typForm As cls_MELNEREX_Form, eAttachType As eEmailAttachFileType, ByRef msStream As MemoryStream, ByRef sAttachmentName As String, ByRef sContentType As String) As Boolean
        'Purpose : Get the attachmentfile as long as it's of the correct type AND It contains information
        'Check attachment CAN be found, and check attachment type is correct (has the right file extension; But return content type)

        Try
            ' Fixed extensions are used for forms, so the report-level ExportFileExtension setting
            ' does not apply here.
            Dim sFileExt As String = String.Empty
            If typForm IsNot Nothing Then
                If typForm._XtraReport IsNot Nothing Then
                    If msStream IsNot Nothing Then


                        ' The content type is set before rendering, so the caller receives it even
                        ' if the export fails.
                        Select Case eAttachType
                            Case eEmailAttachFileType.textCSV
                                sFileExt = ".csv"
                                sContentType = "text/plain; charset=us-ascii"
                            Case eEmailAttachFileType.textPlain
                                sFileExt = ".txt"
                                sContentType = "text/plain; charset=us-ascii"
                            Case eEmailAttachFileType.xls
                                sFileExt = ".xls"
                                sContentType = "application/xls"
                            Case eEmailAttachFileType.xlsx
                                sFileExt = ".xlsx"
                                sContentType = "application/xlsx"
                            Case eEmailAttachFileType.html
                                sFileExt = ".html"
                                sContentType = "application/html"
                            Case eEmailAttachFileType.rtf
                                sFileExt = ".rtf"
                                sContentType = "application/rtf"
                            Case eEmailAttachFileType.pdf
                                sFileExt = ".pdf"
                                sContentType = "application/pdf"
                        End Select

                        ' BuildExportMELNEREXForm puts in the application's connection details before
                        ' building the document.
                        BuildExportDocument = BuildExportMELNEREXForm(typForm._XtraReport, eAttachType, msStream)

                        ' Debug output of the rendered size.
                        clsCommonFunctions.DebugWriteline("Stream length " & msStream.Length.ToString)
                        ' The attachment name is filled only after a successful render. An empty
                        ' name becomes the trimmed form name plus the extension, and a given name
                        ' is trimmed and gets the extension appended.
                        If BuildExportDocument = True Then
                            If sAttachmentName = "" Then
                                sAttachmentName = typForm.Name.Trim & sFileExt
                            Else
                                sAttachmentName = sAttachmentName.Trim & sFileExt
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks list items whose module is installed, reading each item's NumField1 as the
    ''' data-wizard module value. Each branch tests one installed module. Accounts is checked when
    ''' either the Manufacturing or the Warehousing module is installed. Standard is always checked.
    ''' Items are only ever checked, never unchecked, so earlier checks stay.
    ''' </summary>
    Public Shared Sub SelectDefaultModules(lstModules As System.Windows.Forms.CheckedListBox, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ''' <summary>
        '''  Rational is that Reports are pretty much well defined by modules in which they are in. For numeric values above 0 the number indicates which installed module the report will show up in. For the values below 0, we need to search down the chain - that how we get them to check if the next value in the chain is installed. 
        ''' </summary>
        Try
            ' Works by index because SetItemChecked takes the item position.
            For i As Integer = 0 To lstModules.Items.Count - 1
                ' Each item is read late-bound by the NumField1 key, and the value is compared as
                ' an object against the enum values below.
                Dim iEnum As Object = lstModules.Items(i)("NumField1")
                If iEnum = LANTAVIA.Enums.eDataWizardModule.LANTAVIA_Admin Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_ADMIN_MODULE, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Administration Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.AdministrationM, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Manufacturing Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Manufacturing_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.WareHousing Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Warehousing_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Accounts Then
                    ' The first module found is enough to check the item, so the second test runs
                    ' only when the first fails.
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Manufacturing_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    ElseIf clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Warehousing_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.LANTAVIA_Admin Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_ADMIN_MODULE, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.InvoiceToCash Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.InvoiceToCash_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.MRP Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.DistSystem_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Point_Of_Sale Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.MRP_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Other_FO Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Lead_Based_Sales_Module, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Bookstore Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Service_Module, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Service Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.CallCentre_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Distribution Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Distribution_Module, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Standard Then
                    ' Standard items need no installed module.
                    lstModules.SetItemChecked(i, True)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same selection rules for the application's checked list box control, whose items expose the
    ''' row through Value.
    ''' </summary>
    Public Shared Sub SelectDefaultModules(lstModules As LANTAVIA_DX_Controls.LANTAVIA_DX_CheckedListBox, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ''' <summary>
        '''  Rational is that Reports are pretty much well defined by modules in which they are in. For numeric values above 0 the number indicates which installed module the report will show up in. For the values below 0, we need to search down the chain - that how we get them to check if the next value in the chain is installed. 
        ''' </summary>
        Try
            For i As Integer = 0 To lstModules.Items.Count - 1
                ' Reads NumField1 through the item's Value, and the comparisons below follow the
                ' same rules as the other overload.
                Dim iEnum As Object = lstModules.Items(i).Value("NumField1")
                If iEnum = LANTAVIA.Enums.eDataWizardModule.LANTAVIA_Admin Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_ADMIN_MODULE, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Administration Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.AdministrationM, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Manufacturing Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Manufacturing_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.WareHousing Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Warehousing_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Accounts Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Manufacturing_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    ElseIf clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Warehousing_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.LANTAVIA_Admin Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_ADMIN_MODULE, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.InvoiceToCash Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.InvoiceToCash_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.MRP Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.DistSystem_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Point_Of_Sale Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.MRP_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Other_FO Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Lead_Based_Sales_Module, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Bookstore Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Service_Module, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Service Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.CallCentre_Modules, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Distribution Then
                    If clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.Distribution_Module, typConnection) Then
                        lstModules.SetItemChecked(i, True)
                    End If
                ElseIf iEnum = LANTAVIA.Enums.eDataWizardModule.Standard Then
                    lstModules.SetItemChecked(i, True)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler((System.Reflection.MethodInfo.GetCurrentMethod()).Name, ex)
        End Try
    End Sub

#Region " IDisposable Support "
    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Releases nothing, because the class holds no resource to free here.
        If Not Me.disposedValue Then
        End If
        ' Records that disposal has happened, so later calls find the flag already set.
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this instance.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
