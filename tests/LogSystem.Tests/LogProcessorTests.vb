' Tests the system log written through LogSystem.Processor, and the connector beneath it, against
' a fresh Log.dat per test. Each test builds a Processor on a new file and then reaches the same
' database through LogSystem.clsGlobal.gdbcConnector. The tests rely on the constructor leaving
' that shared connector pointed at the new file. They check stored rows, empty and failed queries,
' error capture and clearing, and transaction rollback.
Imports System.IO
Imports LANTAVIA.Enums
Imports Xunit

''' <summary>
''' The system log through LogSystem.Processor on a new Log.dat (built by the database stand-in
''' from db/Log.sql), and the connector's fault paths the log rests on.
''' </summary>
Public Class LogProcessorTests
    ''' <summary>
    ''' Returns only a path; the folder exists but the file does not, and Processor is handed the
    ''' path.
    ''' </summary>
    Private Shared Function NewLogFile() As String
        ' A new Log.dat in a folder of its own, so each test starts from an empty log.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "LogSystem.Tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return Path.Combine(sFolder, "Log.dat")
    End Function

    <Fact>
    Public Sub WritesLogEntriesAndVersionAndReadsThemBack()
        ' The Processor is created before any connector call, since the connector used below is
        ' the one it leaves in clsGlobal.
        Dim prcLog As New LogSystem.Processor(NewLogFile())
        prcLog.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemInformation, "Start", "Server started", "admin")
        ' The apostrophe in the description must survive the write, as the read-back below shows.
        prcLog.WriteSystemLog(LogSystem.Mod_Global.eLogType.SystemError, "Queue", "It's broken", "")
        prcLog.UpdateVersion("1.0.0")
        prcLog.UpdateVersion("2.1.0")

        ' The second UpdateVersion replaces the first, so GetVersion returns the latest value.
        Assert.Equal("2.1.0", prcLog.GetVersion())

        Dim dtsLog As DataSet = LogSystem.clsGlobal.gdbcConnector.GetDataSet("SELECT * FROM [SystemLog] ORDER BY ID DESC")
        Assert.Equal(2, dtsLog.Tables(0).Rows.Count)
        ' ORDER BY ID DESC puts the later entry ("Queue") in row 0 and the first entry in row 1.
        With dtsLog.Tables(0).Rows(0)
            Assert.Equal("Queue", .Item("Source").ToString)
            Assert.Equal("It's broken", .Item("Description").ToString)
            ' Written as SystemError, the entry is expected to be stored with the ErrorLog value.
            Assert.Equal(CInt(LogSystem.Mod_Global.eLogType.ErrorLog), CInt(.Item("LogType")))
            ' The timestamp only has to fall within five minutes of now, which allows for clock
            ' and run-time slack.
            Assert.True(Math.Abs((CDate(.Item("DateTime")) - Now).TotalMinutes) < 5)
        End With
        Assert.Equal("admin", dtsLog.Tables(0).Rows(1).Item("Username").ToString)
    End Sub

    <Fact>
    Public Sub DatasetIsEmptyTellsRowsNoRowsAndFailedQuery()
        Dim prcLog As New LogSystem.Processor(NewLogFile())
        Dim dbcLog As LANTAVIA.Interfaces.IDatabaseInterface = LogSystem.clsGlobal.gdbcConnector

        ' A new log has no SystemInfo row, which matches GetVersion returning "" on the next line.
        Assert.Equal(TrueFalseErrorType._True, dbcLog.DatasetIsEmpty(dbcLog.GetDataSet("SELECT * FROM [SystemInfo]")))
        Assert.Equal("", prcLog.GetVersion())
        prcLog.UpdateVersion("3.0")
        Assert.Equal(TrueFalseErrorType._False, dbcLog.DatasetIsEmpty(dbcLog.GetDataSet("SELECT * FROM [SystemInfo]")))

        ' The error is cleared first so that the non-null check below can only come from the
        ' failed query.
        dbcLog.ClearErrorException()
        Dim dtsBad As DataSet = dbcLog.GetDataSet("SELECT * FROM [NoSuchTable]")
        ' A failed query is reported as _Error, not as empty.
        Assert.Equal(TrueFalseErrorType._Error, dbcLog.DatasetIsEmpty(dtsBad))
        Assert.NotNull(dbcLog.GetErrorException())
        dbcLog.ClearErrorException()
        Assert.Null(dbcLog.GetErrorException())
    End Sub

    <Fact>
    Public Sub FailedStatementIsRaisedByWriteAndRolledBackTransactionLeavesNoRow()
        Dim prcLog As New LogSystem.Processor(NewLogFile())
        Dim dbcLog As LANTAVIA.Interfaces.IDatabaseInterface = LogSystem.clsGlobal.gdbcConnector

        ' A failing statement returns False instead of throwing, and leaves its exception to be
        ' read afterwards.
        Assert.False(dbcLog.ExecSQL("INSERT INTO [NoSuchTable] ([X]) VALUES (1)"))
        Assert.NotNull(dbcLog.GetErrorException())

        Assert.True(dbcLog.BeginTransaction())
        Assert.True(dbcLog.ExecTransaction("INSERT INTO [SystemLog] ([Source], [Archived], [LogType]) VALUES ('T', 0, 2)"))
        ' The row is the first in a new file, so its identity is 1 even inside the transaction.
        Assert.Equal(1L, dbcLog.Identity())
        Assert.True(dbcLog.RollbackTransaction())
        Assert.False(dbcLog.IsInTransaction)
        ' After the rollback, the row seen in the transaction is gone.
        Assert.Equal(TrueFalseErrorType._True, dbcLog.DatasetIsEmpty(dbcLog.GetDataSet("SELECT * FROM [SystemLog]")))

        dbcLog.CloseDatabase()
        ' Once the database is closed, WriteSystemLog lets the failure out rather than hiding it.
        Assert.ThrowsAny(Of Exception)(Sub() prcLog.WriteSystemLog(LogSystem.Mod_Global.eLogType.InformationLog, "S", "D"))
    End Sub
End Class
