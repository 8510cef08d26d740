Imports System.IO
Imports LANTAVIA.Interfaces

''' <summary>
''' The one connection to the log file (an MS Access database, Log.dat by default) shared by
''' Processor and frmLogViewer, and the listing of its rows.
''' </summary>
Public Class clsGlobal
    Public Shared gdbcConnector As IDatabaseInterface

    ''' <summary>
    ''' Opens the log file, unless it is the one already open. A name without a folder is looked
    ''' for beside the program.
    ''' </summary>
    Public Shared Sub ConnectToLogFile(ByVal sLogFileName As String)
        Try
            Dim sPath As String = sLogFileName
            If Not Path.IsPathRooted(sPath) Then sPath = Path.Combine(Path.GetDirectoryName(GetType(clsGlobal).Assembly.Location), sPath)

            If gdbcConnector IsNot Nothing Then
                If gdbcConnector.DatabaseName = sPath AndAlso gdbcConnector.ConnectionStatus = LANTAVIA.Enums.EConnectStatusType.Connected Then Exit Sub
                gdbcConnector.CloseDatabase()
            End If

            Dim dbcConnector As New DBConnector.MSAccess
            If dbcConnector.OpenConnection(sDatabase:=sPath) = False Then Throw dbcConnector.GetErrorException()
            gdbcConnector = dbcConnector
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Compacts the log file with the Access database engine (JRO), then reopens it.
    ''' </summary>
    Public Shared Sub CompactLogFile()
        Dim sPath As String = gdbcConnector.DatabaseName
        Dim sTempPath As String = sPath & ".compact"
        Try
            gdbcConnector.CloseDatabase()
            Dim objEngine As Object = CreateObject("JRO.JetEngine")
            objEngine.CompactDatabase("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & sPath, "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & sTempPath)
            File.Delete(sPath)
            File.Move(sTempPath, sPath)
        Catch ex As Exception
            Throw ex
        Finally
            gdbcConnector.OpenConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Lists the log rows: the type (its icon index is the eLogType value), date and time,
    ''' description, ID and source, in the order of the dataset. No dataset lists nothing.
    ''' </summary>
    Public Shared Sub FillLogListView(ByVal lvwListView As ListView, ByVal dtsLog As DataSet)
        Try
            With lvwListView
                .BeginUpdate()
                .Items.Clear()
                If .Columns.Count = 0 Then
                    .Columns.Add("Type", 80)
                    .Columns.Add("Date/Time", 130)
                    .Columns.Add("Description", 250)
                    .Columns.Add("ID", 60)
                    .Columns.Add("Source", 80)
                End If

                If dtsLog IsNot Nothing AndAlso dtsLog.Tables.Count > 0 Then
                    For Each drwLog As DataRow In dtsLog.Tables(0).Rows
                        Dim eType As eLogType = CType(CInt(Val(drwLog("LogType").ToString)), eLogType)
                        Dim lviItem As New ListViewItem(GetLogTypeDescription(eType), CInt(eType))
                        lviItem.SubItems.Add(CDate(drwLog("DateTime")).ToString())
                        lviItem.SubItems.Add(drwLog("Description").ToString)
                        lviItem.SubItems.Add(drwLog("ID").ToString)
                        lviItem.SubItems.Add(drwLog("Source").ToString)
                        .Items.Add(lviItem)
                    Next
                End If
                .EndUpdate()
            End With
        Catch ex As Exception
            lvwListView.EndUpdate()
            Throw ex
        End Try
    End Sub
End Class
