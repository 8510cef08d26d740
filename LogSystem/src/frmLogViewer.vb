Imports CommonLibrary
Imports LogSystem.clsGlobal

''' <summary>
''' Main log listing form. It lists [SystemLog] rows newest first and keeps the current selection,
''' which frmLogDetail uses for previous/next browsing.
''' </summary>
Public Class frmLogViewer

    Private cmlFunction As New CommonFunctions

#Region " Created Properties "
    ''' <summary>
    ''' Stores the Name of the log file.
    ''' </summary>
    ''' <remarks></remarks>
    Private _sDefaultLogFileName As String

    ''' <summary>
    ''' Property to set or get logs file name
    ''' </summary>
    ''' <value>Logs file name</value>
    ''' <returns>Logs file name</returns>
    ''' <remarks></remarks>
    Public Property DefaultLogFileName() As String
        Get
            Return _sDefaultLogFileName
        End Get
        Set(ByVal Value As String)
            _sDefaultLogFileName = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Initialise Form.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Initialise()
        Try
            ' The range runs from midnight today up to 23:59:59 today, so the inclusive bounds
            ' cover the whole current day.
            dtpFrom.Value = New System.DateTime(Now.Year, Now.Month, Now.Day)
            dtpTo.Value = New System.DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
            ' The range set here is the listing's filter (GetLog), so its pickers are shown with it.
            For Each ctlRange As Control In {Label1, Label2, dtpFrom, dtpTo}
                ctlRange.Visible = True
            Next
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A form Load event that connects to the log file and Listview initialisation.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event.</param>
    ''' <param name="e">Stores the forms's event data.</param>
    ''' <remarks></remarks>
    Private Sub frmLogViewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Establish a connection with log database.
            If IsNothing(_sDefaultLogFileName) Then
                ' Only Nothing falls back to "Log.dat". An empty string is not Nothing and is
                ' passed on as it is.
                ConnectToLogFile("Log.dat")
            Else
                ConnectToLogFile(_sDefaultLogFileName)
            End If

            ' Must come after the connection is made. Setting the picker values raises
            ' ValueChanged, and each of those handlers runs a Search against the database.
            Initialise()
            Search()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region " Log Query "
    ''' <summary>
    ''' Get SQL Statement to Get Log.
    ''' </summary>
    ''' <param name="sCondition">SQL Where Condition.</param>
    ''' <returns>String.</returns>
    ''' <remarks></remarks>
    Private Function GetSQL_GetLog(Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= " * "
            sSQL &= " FROM "
            sSQL &= " [SystemLog] "
            sSQL &= sCondition
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Get Log from DataBase
    ''' </summary>
    ''' <returns>Dataset</returns>
    ''' <remarks></remarks>
    Private Function GetLog() As DataSet
        ' Stays Nothing if the query or building the SQL fails.
        Dim dtsResult As DataSet = Nothing

        Try
            Dim sWhere As String = ""
            ' The designer creates both pickers with Visible = False; Initialise shows them. Until
            ' then no WHERE clause is added and the whole table is listed.
            If dtpFrom.Visible Or dtpTo.Visible Then
                sWhere = " WHERE " & vbCrLf
                sWhere &= " [DateTime] >= " & gdbcConnector.Date2SQL(dtpFrom.Value) & vbCrLf
                sWhere &= " AND " & vbCrLf
                sWhere &= " [DateTime] <= " & gdbcConnector.Date2SQL(dtpTo.Value) & vbCrLf
            End If
            ' Newest first. Index 0 is therefore the latest entry, and FirstLog, LastLog and
            ' previous/next all rely on this order.
            sWhere &= " ORDER BY ID DESC " & vbCrLf

            ' sWhere always starts with a space, so it joins cleanly after "[SystemLog]".
            Dim sSQL As String = GetSQL_GetLog(sWhere)
            dtsResult = gdbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsResult
    End Function
#End Region


#Region " Search Log "
    ''' <summary>
    ''' Display Log.
    ''' </summary>
    ''' <remarks>Search and fill out listview.</remarks>
    Private Sub Search()
        Try
            Cursor = Cursors.WaitCursor
            FillLogListView(lvwListing, GetLog())
            ResizeListview()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Kept outside the Try so the wait cursor is cleared even after an error.
        Cursor = Cursors.Default
    End Sub
#End Region


#Region " Design Window "
    ''' <summary>
    ''' Change Listview columns width.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResizeListview()
        Try
            Dim iTotalWidth As Integer = 0
            With lvwListing

                For iCount As Integer = 0 To .Columns.Count - 1
                    iTotalWidth += .Columns(iCount).Width
                Next

                ' Leaves room for a vertical scroll bar plus a small margin, so filling the width
                ' does not cause horizontal scrolling.
                iTotalWidth += SystemInformation.VerticalScrollBarWidth + 4

                ' Only column 2 is widened, to take up the spare width. For example, columns
                ' totalling 600 plus a 17 pixel scroll bar plus 4 gives 621; in a list 870 wide,
                ' column 2 grows by 249. The column never shrinks, and fewer than three columns
                ' leaves the widths as they are.
                If .Width > iTotalWidth And .Columns.Count > 2 Then
                    .Columns(2).Width += .Width - iTotalWidth
                End If

            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmLogViewer_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            ResizeListview()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " FORM Button Action "
    ''' <summary>
    ''' Exit Form
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event.</param>
    ''' <param name="e">Stores the forms's event data.</param>
    ''' <remarks></remarks>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Refresh Log Listing.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event.</param>
    ''' <param name="e">Stores the forms's event data.</param>
    ''' <remarks></remarks>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        Try
            Search()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Search Month Changed "
    ''' <summary>
    ''' Refresh log listing when Date From changes.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event</param>
    ''' <param name="e">Stores the event's data.</param>
    ''' <remarks></remarks>
    Private Sub dtpFrom_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpFrom.ValueChanged
        Try
            Search()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Refresh log listing when Date To changes.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event</param>
    ''' <param name="e">Stores the event's data.</param>
    ''' <remarks></remarks>
    Private Sub dtpTo_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpTo.ValueChanged
        Try
            Search()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " ContextMenu Action "
    ''' <summary>
    ''' View selected log as a dialog and does not let the user click on other log unless closes the dialog.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event</param>
    ''' <param name="e">Store the event's data.</param>
    ''' <remarks></remarks>
    Private Sub mnuView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView.Click
        Try
            ShowDetail()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Delete selected log.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event</param>
    ''' <param name="e">Store the event's data.</param>
    ''' <remarks></remarks>
    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Try
            DeleteSelectedLog()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Delete all logs.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event</param>
    ''' <param name="e">Store the event's data.</param>
    ''' <remarks></remarks>
    Private Sub mnuDeleteAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteAll.Click
        Try
            DeleteAllLog()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Refresh log listing.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event</param>
    ''' <param name="e">Store the event's data.</param>
    ''' <remarks></remarks>
    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        Try
            Search()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " ListView Actions "
    ''' <summary>
    ''' Double clicking on Listview displays log detail dialog.
    ''' </summary>
    ''' <param name="sender">A reference to the object that raised the event.</param>
    ''' <param name="e">Stores the event's data.</param>
    ''' <remarks></remarks>
    Private Sub lvwListing_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvwListing.DoubleClick
        Try
            ShowDetail()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Get Information of selected detail.
    ''' </summary>
    ''' <returns>Log Information.</returns>
    ''' <remarks></remarks>
    Friend Function GetLogInfo() As LogInformationType
        ' Returned in its default state if nothing is selected, because SelectedItems(0) then
        ' throws and the error is handled here.
        GetLogInfo = New LogInformationType
        Try
            ' The sub item positions must match the columns FillLogListView creates: 1 is the
            ' date, 2 the description, 3 the ID and 4 the source.
            GetLogInfo.ID = CLng(lvwListing.SelectedItems(0).SubItems(3).Text)
            GetLogInfo.Source = lvwListing.SelectedItems(0).SubItems(4).Text
            ' The image index doubles as the log type, so the ImageList1 order must match the
            ' eLogType values.
            GetLogInfo.LogType = CType(lvwListing.SelectedItems(0).ImageIndex, eLogType)
            GetLogInfo.DateAndTime = CDate(lvwListing.SelectedItems(0).SubItems(1).Text)
            GetLogInfo.Description = lvwListing.SelectedItems(0).SubItems(2).Text
            ' Index 0 is the newest entry, so FirstLog means newest and LastLog means oldest.
            GetLogInfo.LastLog = (lvwListing.SelectedItems(0).Index >= lvwListing.Items.Count - 1)
            GetLogInfo.FirstLog = (lvwListing.SelectedItems(0).Index < 1)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Show log detail in a dialog.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowDetail()
        Try
            Dim frmDetail As New frmLogDetail
            With frmDetail
                .LogInfo = GetLogInfo()
                .frmParentObject = Me
                ' Modal, so the list cannot be refreshed or deleted from while the detail dialog
                ' browses it through the selection.
                .ShowDialog(Me)
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the next log info.
    ''' </summary>
    ''' <returns>Log Information.</returns>
    ''' <remarks></remarks>
    Friend Function GetNextLogInfo() As LogInformationType
        GetNextLogInfo = New LogInformationType
        Try
            With lvwListing
                If .Items.Count > 0 Then
                    Dim iRowIndex As Integer = .SelectedItems(0).Index
                    ' Clears the selection first so that only one row is selected after moving.
                    .SelectedItems.Clear()
                    If iRowIndex < .Items.Count - 1 Then
                        ' At the last row no new row is selected.
                        .Items(iRowIndex + 1).Selected = True
                    End If
                End If
            End With
            GetNextLogInfo = GetLogInfo()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the previous log info.
    ''' </summary>
    ''' <returns>Log Information.</returns>
    ''' <remarks></remarks>
    Friend Function GetPreviousLogInfo() As LogInformationType
        GetPreviousLogInfo = New LogInformationType
        Try
            With lvwListing
                If .Items.Count > 0 Then
                    Dim iRowIndex As Integer = .SelectedItems(0).Index
                    .SelectedItems.Clear()
                    If iRowIndex > 0 Then
                        ' At the first row no new row is selected.
                        .Items(iRowIndex - 1).Selected = True
                    End If
                End If
            End With
            GetPreviousLogInfo = GetLogInfo()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delete selected Log from Database.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeleteSelectedLog()
        Try
            Dim sMsg As String
            ' Only the wording changes. The same question is asked for one or many rows.
            If lvwListing.SelectedItems.Count > 1 Then
                sMsg = "Are you sure you want to delete selected log(s)?"
            Else
                sMsg = "Are you sure you want to delete selected log?"
            End If
            ' DefaultButton2 makes No the default, so pressing Enter does not delete.
            If MsgBox(sMsg, MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim sSQL As String = ""
                Dim sIDs As String = ""

                With lvwListing
                    For Each LvItem As ListViewItem In .SelectedItems
                        ' Converting to Long and back means only numeric text goes into the IN
                        ' list. A non-numeric ID throws here, before anything is deleted.
                        sIDs &= ", " & CLng(LvItem.SubItems(3).Text).ToString() ' Add to delete later
                    Next
                    ' Removes the leading comma and space. For example, ", 12, 7" becomes "12, 7".
                    sIDs = Trim(Mid(sIDs, 2))
                End With

                ' Empty when no rows are selected, and then no DELETE is run.
                If sIDs <> "" Then
                    sSQL = " DELETE FROM [SystemLog] WHERE [ID] IN (" & sIDs & ") "
                    If gdbcConnector.ExecSQL(sSQL) Then
                        Search()
                    Else
                        ' ExecSQL reports failure through its return value. Throwing sends it to
                        ' the error handler and leaves the list as it was, without a refresh.
                        Throw gdbcConnector.GetErrorException
                    End If
                End If
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Delete All Logs from Database.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeleteAllLog()
        Try
            If MsgBox("Are you sure you want to delete all logs?", MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim sSQL As String = ""
                ' No WHERE clause, so every row is removed, including rows outside any date filter
                ' that is shown.
                sSQL = " DELETE FROM [SystemLog] "
                If gdbcConnector.ExecSQL(sSQL) Then
                    Search()
                Else
                    Throw gdbcConnector.GetErrorException
                End If
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
