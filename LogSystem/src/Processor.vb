''' <summary>
''' Writes entries into the SystemLog table of the log database and keeps a single version row in
''' its SystemInfo table, all through the connection held in clsGlobal.gdbcConnector. The
''' constructor opens or reuses that connection, so it has to run before any other method is called.
''' Each method builds its SQL as text, with string values passed through Str2SQL, and throws the
''' connector's error exception when execution fails.
''' </summary>
Public Class Processor
  ' - Connects to specified file 

  Private _iLogCounter As Integer = 0

  ''' <summary>
  ''' LogType is stored as the integer value of eType, so SystemError and Critical are both stored
  ''' as 0, like ErrorLog, and WarningLog is stored as 1. Archived is always 0, and DateTime comes
  ''' from the database's Now() rather than from this machine's clock.
  ''' </summary>
  Private Function GetSQL_InsertLog(ByVal eType As eLogType, ByVal sTableName As String,
                                    ByVal sSource As String, ByVal sDescription As String, ByVal sUsername As String) As String

    Dim sSQL As String = ""

    Try
      With clsGlobal.gdbcConnector
        sSQL = "INSERT INTO " & vbNewLine &
               "[" & sTableName & "] " & vbNewLine &
               "(" & vbNewLine &
               "   [Source]" & vbNewLine &
               "   ,[Description]" & vbNewLine &
               "   ,[Username]" & vbNewLine &
               "   ,[Archived]" & vbNewLine &
               "   ,[DateTime]" & vbNewLine &
               "   ,[LogType]" & vbNewLine &
               ")" & vbNewLine &
               " VALUES " & vbNewLine &
               "(" & vbNewLine &
               "   " & .Str2SQL(sSource) & vbNewLine &
               "   ," & .Str2SQL(sDescription) & vbNewLine &
               "   ," & .Str2SQL(sUsername) & vbNewLine &
               "   ," & 0 & vbNewLine &
               "   , Now() " & vbNewLine &
               "   , " & CInt(eType) & vbNewLine &
               ")" & vbNewLine
      End With

      Return sSQL
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  Sub New(Optional ByVal sDefaultLogFileName As String = "Log.dat")
    Try
      ' The connection is shared by every instance. A second Processor on the same file keeps the
      ' open connection, while a different file closes it for all of them.
      clsGlobal.ConnectToLogFile(sDefaultLogFileName)
    Catch ex As Exception
      Throw ex
    End Try
  End Sub

  Public Sub WriteSystemLog(ByVal eType As eLogType, ByVal sSource As String, ByVal sDescription As String, Optional ByVal sUsername As String = "")
    Try
      ' After more than 1000 counted writes the log file is compacted and counting restarts. A
      ' compaction that fails (no Access engine to run it) leaves the file as it is, and the entry
      ' is still written.
      If _iLogCounter > 1000 Then
        ' The counter belongs to this instance only, so several Processor objects each count their
        ' own writes.
        _iLogCounter = 0
        Try
          clsGlobal.CompactLogFile()
        Catch exCompact As Exception
          Trace.WriteLine(exCompact.ToString)
        End Try
      End If
      _iLogCounter += 1

      ' Every entry goes to the same fixed SystemLog table, whatever its type.
      Dim sSQL As String = GetSQL_InsertLog(eType, "SystemLog", sSource, sDescription, sUsername)
      If clsGlobal.gdbcConnector.ExecSQL(sSQL) = False Then Throw clsGlobal.gdbcConnector.GetErrorException()
    Catch ex As Exception
      Throw ex
    End Try
  End Sub

  Public Sub UpdateVersion(ByVal sProductVersion As String)
    Try
      Dim sSQL As String = ""
      ' The insert adds a row only when no version row exists yet. The update that follows then
      ' sets its Description, so after both statements the row holds sProductVersion whether or
      ' not it existed before.
      sSQL = " INSERT INTO [SystemInfo] ([Code], [Description]) "
      sSQL += "   SELECT 'VERSION', " & clsGlobal.gdbcConnector.Str2SQL(sProductVersion) & " FROM (SELECT count(*) AS [TOTAL] FROM [SystemInfo] WHERE [Code] =  'Version') WHERE TOTAL < 1 " & vbNewLine
      If clsGlobal.gdbcConnector.ExecSQL(sSQL) = False Then Throw clsGlobal.gdbcConnector.GetErrorException()

      sSQL = " UPDATE [SystemInfo] SET [Description] = " & clsGlobal.gdbcConnector.Str2SQL(sProductVersion) & " WHERE [Code] = 'VERSION' " & vbNewLine
      If clsGlobal.gdbcConnector.ExecSQL(sSQL) = False Then Throw clsGlobal.gdbcConnector.GetErrorException()

    Catch ex As Exception
      Throw ex
    End Try
  End Sub

  Public Function GetVersion() As String
    Dim sReturn As String = ""

    Try
      Dim sSQL As String = ""
      sSQL &= " SELECT " & vbNewLine
      sSQL &= " * " & vbNewLine
      sSQL &= " FROM [SystemInfo] WHERE [Code] = 'VERSION' " & vbNewLine

      With clsGlobal.gdbcConnector
        Dim ds As DataSet = .GetDataSet(sSQL)
        ' An empty result returns "", and otherwise the Description of the first returned row is
        ' returned.
        Select Case .DatasetIsEmpty(ds)
          Case LANTAVIA.Enums.TrueFalseErrorType.ErrorHasHappened
            Throw .GetErrorException()
          Case LANTAVIA.Enums.TrueFalseErrorType.True

          Case LANTAVIA.Enums.TrueFalseErrorType.False
            sReturn = ds.Tables(0).Rows(0).Item("Description").ToString()
        End Select
      End With
    Catch ex As Exception
      Throw ex
    End Try

    Return sReturn
  End Function

End Class
