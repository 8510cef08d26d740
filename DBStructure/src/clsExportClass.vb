' Exports the rows behind a grid to a tab-separated UTF-16 text file that the user picks.
' ExportFile checks the grid, turns a caller-supplied title into a usable default file name, shows
' a save dialog, removes any existing file and passes the opened stream to WriteFile. WriteFile
' writes a header of visible column captions and then one line per row of the grid's DataView. It
' uses the same column filter for both, so values stay under their captions. Exceptions in either
' method are routed to the connection's error handler.
Option Explicit On

Imports LANTAVIAGrid
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary.Handler
Imports System.Text

Public Class clsExportClass
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only grids that have table styles and a data source are exported; if either check fails, a
    ''' message is shown and the method returns before any dialog opens.
    ''' </summary>
    Public Shared Sub ExportFile(ByVal dgrGrid As XtraDBGrid, ByVal frmFileName As String, ByVal typConnection As IConnectionVars)
        Try
            Dim dlgExport As New SaveFileDialog
            Dim fstFileStream As System.IO.Stream
            ' The two patterns remove a parenthesised number of exactly one or two digits, e.g.
            ' "Orders(3)" and "Orders(12)" both become "Orders", while "(123)" is left in place;
            ' "Prices (12)" keeps its space and is suggested as "Prices .csv".
            Dim oBracketRegexOne As RegularExpressions.Regex = New RegularExpressions.Regex("(\(\d\))", RegularExpressions.RegexOptions.ExplicitCapture)
            Dim oBracketRegexTwo As RegularExpressions.Regex = New RegularExpressions.Regex("(\(\d\d\))", RegularExpressions.RegexOptions.ExplicitCapture)

            If dgrGrid.TableStyles.Count = 0 Then
                System.Windows.Forms.MessageBox.Show("Export only supported on grid using the DataGridTableStyles.")
                Return
            End If

            If dgrGrid.DataSource Is Nothing Then
                System.Windows.Forms.MessageBox.Show("No data to be exported.")
                Return
            End If

            frmFileName = oBracketRegexOne.Replace(frmFileName, "")
            frmFileName = oBracketRegexTwo.Replace(frmFileName, "")

            ' Characters that Windows forbids in file names are stripped rather than rejected, so
            ' the suggested name never contains them.
            frmFileName = Replace(frmFileName, "\", "")
            frmFileName = Replace(frmFileName, "/", "")
            frmFileName = Replace(frmFileName, "?", "")
            frmFileName = Replace(frmFileName, ":", "")
            frmFileName = Replace(frmFileName, "*", "")
            frmFileName = Replace(frmFileName, "|", "")
            frmFileName = Replace(frmFileName, ">", "")
            frmFileName = Replace(frmFileName, "<", "")
            frmFileName = Replace(frmFileName, """", "")

            ' A title made only of stripped characters falls back to today's date, written as
            ' two-digit day, two-digit month and four-digit year with no separators.
            If frmFileName.Trim = "" Then frmFileName = Date.Today.ToString("ddMMyyyy")


            ' The first filter is preselected, so the default name gets the .csv extension even
            ' though the content is tab-delimited rather than comma-separated.
            dlgExport.Filter = "Unicode Tab Delimited (*.csv)|*.csv|Unicode Text Files (*.txt)|*.txt|All files (*.*)|*.*"
            dlgExport.FileName = frmFileName & ".csv"
            dlgExport.FilterIndex = 1
            dlgExport.RestoreDirectory = True

            If dlgExport.ShowDialog = DialogResult.OK Then
                ' The existing file is deleted before OpenFile; if the delete throws, a message
                ' keyed clsExportClass_1 is raised with the path and the export stops without
                ' writing anything.
                If IO.File.Exists(dlgExport.FileName) Then
                    Try
                        IO.File.Delete(dlgExport.FileName)
                    Catch ex As Exception
                        typConnection.chlHandler.MLMsg_Handler("clsExportClass_1", vbExclamation, dlgExport.FileName)
                        Exit Sub
                    End Try
                End If

                fstFileStream = dlgExport.OpenFile

                ' WriteFile takes over the stream: closing its StreamWriter also closes this
                ' stream.
                If Not fstFileStream Is Nothing Then
                    WriteFile(fstFileStream, dgrGrid, typConnection)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a DataView or a DataSet source is understood. A DataSet contributes just its first
    ''' table, through a new unfiltered view. A DataView is used as it is, so its current sort and
    ''' row filter decide which rows are written and in what order.
    ''' </summary>
    Private Shared Sub WriteFile(ByVal fstFileStream As System.IO.Stream, ByVal dgrGrid As XtraDBGrid, ByVal typConnection As IConnectionVars)
        Dim strHeader As String, strLine As String
        Dim objObjectStream As System.IO.StreamWriter = Nothing
        Dim strData As String
        Dim lngCounter As Long
        Dim dtaView As DataView = Nothing
        Dim dtsDataSet As DataSet
        Dim drwRow As dataRowView
        Dim strTempData As String = ""

        Try
            strHeader = ""
            strLine = ""

            ' UnicodeEncoding writes UTF-16 little-endian with a byte-order mark, which matches
            ' the Unicode entries in the save dialog's filter.
            objObjectStream = New System.IO.StreamWriter(fstFileStream, New System.Text.UnicodeEncoding)

            If dgrGrid.DataSource.GetType.Name = "DataView" Then
                dtaView = DirectCast(dgrGrid.DataSource, dataView)
            ElseIf dgrGrid.DataSource.GetType.Name = "DataSet" Then
                dtsDataSet = DirectCast(dgrGrid.DataSource, DataSet)
                dtaView = New DataView(dtsDataSet.Tables(0))
            End If
            ' The stream was already opened by ExportFile, so the writer is closed here to release
            ' the file before leaving.
            If dtaView Is Nothing Then
                System.Windows.Forms.MessageBox.Show("Grid datasource is not a supported one for exporting.")
                objObjectStream.Close()
                objObjectStream = Nothing
                Exit Sub
            End If
            'write header line
            For Each clmColumn As DevExpress.XtraGrid.Columns.GridColumn In CType(dgrGrid.MainView, XtraDBGridView).Columns
                If clmColumn.Visible Then
                    If Not dtaView.Table.Columns(clmColumn.FieldName) Is Nothing Then
                        strHeader &= clmColumn.Caption & vbTab
                    End If
                End If
            Next clmColumn
            ' Each field is followed by a tab, so the final tab is trimmed; a grid with no
            ' exportable columns writes an empty header line.
            If strHeader.EndsWith(vbTab) Then
                strHeader = strHeader.Substring(0, strHeader.Length - 1)
            End If
            objObjectStream.WriteLine(strHeader)
            'write datalines
            For Each drwRow In dtaView
                strLine = ""
                For Each clmColumn As DevExpress.XtraGrid.Columns.GridColumn In CType(dgrGrid.MainView, XtraDBGridView).Columns
                    If clmColumn.Visible Then
                        If Not dtaView.Table.Columns(clmColumn.FieldName) Is Nothing Then
                            ' Formatting is chosen by the runtime type of each cell value, not by
                            ' the column's declared type.
                            Select Case drwRow.Item(clmColumn.FieldName).GetType.Name
                                Case "String"
                                    strTempData = CStr(drwRow.Item(clmColumn.FieldName))
                                    ' Strings are wrapped in double quotes and embedded quotes are
                                    ' doubled, e.g. She said "hi" becomes "She said ""hi""", so a
                                    ' reader that honours quoting keeps the text as one field.
                                    strTempData = strTempData.Replace("""", """""")
                                    strLine &= """" & strTempData & """"
                                Case "DateTime"
                                    ' When the column sets a display format string, dates are
                                    ' written with it, so the file matches what the grid shows;
                                    ' otherwise the value's default string conversion is used.
                                    If Not clmColumn.DisplayFormat Is Nothing AndAlso clmColumn.DisplayFormat.FormatString <> "" Then
                                        Dim datTmp As Date = DirectCast(drwRow.Item(clmColumn.FieldName), Date)
                                        strLine &= datTmp.ToString(clmColumn.DisplayFormat.FormatString)
                                    Else
                                        strLine &= drwRow.Item(clmColumn.FieldName)
                                    End If
                                Case "DBNull"
                                    ' Null cells are written as a single space, not as an empty
                                    ' field.
                                    strLine &= " "
                                Case Else
                                    If Not clmColumn.DisplayFormat Is Nothing AndAlso clmColumn.DisplayFormat.FormatString <> "" Then
                                        ' Other values with a display format are converted to
                                        ' Decimal by passing their string form to
                                        ' gcmlFunction.GetValue, then formatted with the column's
                                        ' format string; values without a format use their default
                                        ' string conversion.
                                        Dim decTmp As Decimal = gcmlFunction.GetValue(drwRow.Item(clmColumn.FieldName).ToString, 6)
                                        strLine &= decTmp.ToString(clmColumn.DisplayFormat.FormatString)
                                    Else
                                        strLine &= drwRow.Item(clmColumn.FieldName)
                                    End If
                            End Select
                            strLine &= vbTab
                        End If
                    End If
                Next clmColumn
                If strLine.EndsWith(vbTab) Then
                    strLine = strLine.Substring(0, strLine.Length - 1)
                End If
                objObjectStream.WriteLine(strLine)
            Next drwRow

            objObjectStream.Close()
            objObjectStream = Nothing
        Catch ex As Exception
            ' On failure the writer is closed if it was created, which flushes it and releases the
            ' file; lines already written stay in it.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            If Not IsNothing(objObjectStream) Then
                objObjectStream.Close()
            End If
        End Try
    End Sub
End Class
