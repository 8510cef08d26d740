' Appends one line per message to a text log file, giving the machine, the time, and the caller's
' file, line and member, which the compiler fills in through the caller attributes. Once the file
' reaches the size limit, it is renamed with a GUID suffix, so the next write starts a fresh file.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Public Class TextFileLog
  Private _sFilename As String = "Log.txt"
  Private _sFilePathAndName As String = Application.StartupPath & "\"
  Private _iMaxFileSize As Integer = 5000000

  ''' <summary>
  ''' A blank or whitespace-only path gives Log.txt in the program's startup folder. Any other value
  ''' is used as the full path, unchanged.
  ''' </summary>
  Sub New(Optional sLogFilePathAndName As String = "")
    sLogFilePathAndName = sLogFilePathAndName.Trim()
    If sLogFilePathAndName = "" Then
      _sFilePathAndName &= _sFilename
    Else
      _sFilePathAndName = sLogFilePathAndName
    End If
  End Sub

  Public Sub WriteLog(ByVal sMessage As String, <CallerFilePath> Optional sFilePath As String = Nothing, <CallerLineNumber> Optional iLineNumber As Integer = 0, <CallerMemberName> Optional sMemberName As String = Nothing)
    Dim writer As StreamWriter = Nothing
    Try
      If File.Exists(_sFilePathAndName) = True Then
        Dim myFileInfo As New FileInfo(_sFilePathAndName)

        ' The limit is 5000000 bytes. If the rename fails, the message is still appended to the
        ' oversized file.
        If myFileInfo.Length >= _iMaxFileSize Then
          Try
            File.Move(_sFilePathAndName, _sFilePathAndName & "." & Guid.NewGuid.ToString & ".txt")
          Catch ex As Exception

          End Try
        End If
      End If

      writer = New StreamWriter(_sFilePathAndName, True)
      writer.WriteLine(String.Format("{0} @ {1} - {2}, Line {3}, Sub {4}: {5}", Environment.MachineName, Now, sFilePath, iLineNumber, sMemberName, sMessage))
      writer.Close()

    Catch ex As Exception
      If IsNothing(writer) = False Then writer.Close()
    Finally
      If writer IsNot Nothing Then
        writer = Nothing
      End If
      GC.Collect()
      GC.Collect()
    End Try
  End Sub
End Class
