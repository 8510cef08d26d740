' Loads [MELNEREX_Report] rows through one private query, GetReports, which both public readers
' call with a lite flag. Each row is mapped by the shared field populator, and its ID and type are
' then copied to the _Orig_ fields. On a full read, LoadDetail adds the report's criteria and
' columns in stored order, its builder and its task schedule. Deletion removes the child rows
' before the report row through one transaction helper. Read errors are reported through the
' connection's handler and give an empty or shorter list.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Reads and deletes the Data Wizard reports ([MELNEREX_Report] with their criteria
''' [MELNEREX_Report_Criteria] and columns [MELNEREX_Report_Column]). A full read also loads the
''' builder the report runs and its schedule.
''' </summary>
Public Class clsMELNEREX_Report

    Private Shared Function GetReports(ByVal sWhere As String, ByVal bLite As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As List(Of cls_MELNEREX_Report)
        Dim lstReports As New List(Of cls_MELNEREX_Report)
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MELNEREX_Report] " & sWhere, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    For Each drwReport As DataRow In dtsData.Tables(0).Rows
                        Dim typReport As New cls_MELNEREX_Report(typConnection)
                        clsMELNEREX_Builder.PopulateFields(typReport, drwReport)
                        ' ExportFilePath is set separately after the generic populate, and only
                        ' when the column exists and is not NULL; otherwise it keeps its default.
                        If drwReport.Table.Columns.Contains("ExportFilePath") AndAlso Not IsDBNull(drwReport("ExportFilePath")) Then typReport.ExportFilePath = drwReport("ExportFilePath").ToString
                        typReport._Orig_ID = typReport.ID
                        typReport._Orig_TypeID = typReport.TypeID
                        ' Detail queries run once per row, so a full read of three reports makes
                        ' three separate sets of criteria, column, builder and schedule lookups.
                        If Not bLite Then LoadDetail(typReport, typConnection)
                        lstReports.Add(typReport)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstReports
    End Function

    ''' <summary>
    ''' There is no Try here. An exception is caught by GetReports' handler, which stops the loop
    ''' and returns the reports added so far; the current report is not added.
    ''' </summary>
    Private Shared Sub LoadDetail(ByVal typReport As cls_MELNEREX_Report, ByVal typConnection As IConnectionVars)
        Dim dtsCriteria As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MELNEREX_Report_Criteria] WHERE [MELNEREXReportID] = @MELNEREXReportID ORDER BY [ID]", "Table", New Hashtable From {{"@MELNEREXReportID", typReport.ID}})
        ' Only the False result (rows present) fills the list. A True or Error result leaves
        ' ReportCriteria as the new report created it.
        If typConnection.dbcConnector.DatasetIsEmpty(dtsCriteria) = TrueFalseErrorType._False Then
            For Each drwCriteria As DataRow In dtsCriteria.Tables(0).Rows
                Dim typCriteria As New cls_MELNEREX_Report_Criteria(typConnection)
                clsMELNEREX_Builder.PopulateFields(typCriteria, drwCriteria)
                typReport.ReportCriteria.Add(typCriteria)
            Next
        End If
        ' Columns are ordered by AbsoluteIndex, with ID breaking ties, so two columns at index 3
        ' with IDs 8 and 5 load as 5 and then 8.
        Dim dtsColumns As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MELNEREX_Report_Column] WHERE [MELNEREXReportID] = @MELNEREXReportID ORDER BY [AbsoluteIndex], [ID]", "Table", New Hashtable From {{"@MELNEREXReportID", typReport.ID}})
        If typConnection.dbcConnector.DatasetIsEmpty(dtsColumns) = TrueFalseErrorType._False Then
            For Each drwColumn As DataRow In dtsColumns.Tables(0).Rows
                Dim typColumn As New cls_MELNEREX_Report_Column
                clsMELNEREX_Builder.PopulateFields(typColumn, drwColumn)
                typReport.MELNEREXReportColumns.Add(typColumn)
            Next
        End If
        If typReport.MELNEREXBuilderID > 0 Then typReport._MELNEREXBuilder = clsMELNEREX_Builder.GetMELNEREXBuilder(typReport.MELNEREXBuilderID, typConnection)
        typReport._TaskSchedule = clsTaskSchedule.GetTaskSchedule(eTaskType.DataWizardReport, typReport.ID, typConnection, True)
        typReport._Orig_TaskSchedule = CType(typReport._TaskSchedule.Clone, cls_TaskSchedule)
    End Sub

    ''' <summary>The report fully loaded; a new report (ID 0) when none is found.</summary>
    Public Shared Function GetMELNEREXReport(ByVal lID As Long, ByVal typConnection As IConnectionVars) As cls_MELNEREX_Report
        ' An ID that matches no row falls through to a fresh report built on the same connection.
        Dim lstReports As List(Of cls_MELNEREX_Report) = GetReports(" WHERE [ID] = @ID", False, typConnection, New Hashtable From {{"@ID", lID}})
        If lstReports.Count > 0 Then Return lstReports(0)
        Return New cls_MELNEREX_Report(typConnection)
    End Function

    ''' <summary>The reports sWhere (a complete clause with its own WHERE) finds, with their stored columns only.</summary>
    Public Shared Function GetReports_Lite(ByVal sWhere As String, ByVal typConnection As IConnectionVars) As List(Of cls_MELNEREX_Report)
        Return GetReports(sWhere, True, typConnection)
    End Function

    ''' <summary>Deletes the report with its criteria and columns, in one transaction. Its builder stays.</summary>
    Public Shared Function DeleteReport(ByVal lID As Long, ByVal typConnection As IConnectionVars) As Boolean
        ' The statements are given in order: criteria, then columns, then the report row. All
        ' three bind the same @ID.
        Return clsMELNEREX_Builder.DeleteInTransaction(lID, {"DELETE FROM [MELNEREX_Report_Criteria] WHERE [MELNEREXReportID] = @ID", "DELETE FROM [MELNEREX_Report_Column] WHERE [MELNEREXReportID] = @ID", "DELETE FROM [MELNEREX_Report] WHERE [ID] = @ID"}, typConnection)
    End Function

End Class
