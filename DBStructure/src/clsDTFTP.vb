' Carries out FTP file and folder actions described by a cls_DT_Action. The public methods
' normalize the local and remote paths. They expand wildcard patterns by listing a local folder
' with Dir or a remote folder over FTP, then call a private helper once per file. Each helper
' builds a new FTPclient from the action's user name, password, address and port, runs one FTP
' command, and turns any exception into a False result reported through the connection's error
' handler. All methods write progress and error text into the shared _sLog, which most public
' methods clear at entry. Batch loops stop at the first failed transfer, move or delete.
Imports CentralHandlerLibrary.FTP
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Management
Imports CentralHandlerLibrary.FTP.FTPclient

Public Class clsDTFTP
  ''' <summary>
  ''' Shared by every call in the process. Upload, Download, Folder_Move, Folder_Delete,
  ''' Folder_Create and File_Move reset it. File_Delete and IsLocalFileReady only append, so the
  ''' remote deletes made by Download with bRemove end up in the same log as the downloads.
  ''' </summary>
  Public Shared _sLog As String = ""

  ''' <summary>
  ''' Uploads one file, or every matching file, from a local folder to a remote folder. Returns
  ''' False when the source folder is blank or missing, when no file was ready, or when the last
  ''' attempted upload failed. With bSave, each uploaded file is then handed to clsDTFile.MoveFile
  ''' with a Save subfolder of the source as its target.
  ''' </summary>
  Public Shared Function Upload(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, Optional bSave As Boolean = False) As Boolean
    Dim bUpload As Boolean = False
    _sLog = ""
    Try
      Dim typOriginalAction As New cls_DT_Action
      ' The clone keeps the caller's values from before trimming and separator handling. It is the
      ' action later passed to clsDTFile.MoveFile.
      typOriginalAction = typAction.Clone
      With typAction
        .SourceDirectory = .SourceDirectory.Trim
        .TargetDirectory = .TargetDirectory.Trim
        ' Exit Function returns the function's implicit value, which is False.
        If .SourceDirectory = "" Then Exit Function

        ' The remote path uses forward slashes. For example, "out\daily" becomes "out/daily/"
        ' after the next lines, while the local source gets a trailing backslash instead.
        EncodeSlash(typConnection, .TargetDirectory)
        If Not .SourceDirectory.EndsWith("\") Then .SourceDirectory &= "\"
        If Not .TargetDirectory.EndsWith("/") Then .TargetDirectory &= "/"
        If Not Directory.Exists(.SourceDirectory) Then Exit Function
        If bSave Then
          If Not System.IO.Directory.Exists(.SourceDirectory & "Save") Then
            IO.Directory.CreateDirectory(.SourceDirectory & "Save")
          End If
          ' Checked again after the create call, so a Save folder that could not be made ends the
          ' upload before any file is sent.
          If Not System.IO.Directory.Exists(.SourceDirectory & "Save") Then Exit Function
          typOriginalAction.TargetDirectory = .SourceDirectory & "Save"
          If .SourceFile.Trim = "" Then .SourceFile = "*.*"
        Else
          If .SourceFile.Trim = "" Then .SourceFile = "*.*"
        End If
        ' Creates the remote folder when it is missing; if the create fails, the uploads that
        ' follow fail as well.
        If Not FTP_DirectoryExist(typConnection, typAction, .TargetDirectory) Then FTP_Directory_Create(typConnection, typAction, .TargetDirectory)
        If .SourceFile.IndexOf("*") >= 0 Then 'Upload alle Files die dem Suchstring entsprechen
          ' Dir with FileAttribute.Normal returns the first matching file name. Each later Dir()
          ' call without arguments continues the same search until it returns an empty string.
          Dim sName As String = Dir(.SourceDirectory & .SourceFile, FileAttribute.Normal)
          Do Until sName = ""
            ' Files that are empty or held open by another process are skipped without ending the
            ' loop; only a failed transfer stops it.
            If IsLocalFileReady(.SourceDirectory, sName) Then
              bUpload = Upload(typConnection, typAction, .SourceDirectory & sName, .TargetDirectory & sName)
              ' Stops the batch at the first failed upload. Files sent before it stay on the
              ' server and the method returns False.
              If bUpload = False Then Exit Do
              If bUpload And bSave Then 'Sicherungskopie erstellen
                typOriginalAction.SourceFile = sName
                typOriginalAction.TargetFile = sName
                typOriginalAction.TargetDirectory = .SourceDirectory & "Save"
                clsDTFile.MoveFile(typConnection, typOriginalAction)
              End If

            End If
            ' Must run for skipped files too, otherwise the search never advances and the loop
            ' does not end.
            sName = Dir()
          Loop
        Else
          If IsLocalFileReady(.SourceDirectory, .SourceFile) Then
            ' In the single-file case the local name comes from SourceFile and the remote name
            ' from TargetFile, so a file can be renamed on the way up.
            bUpload = Upload(typConnection, typAction, .SourceDirectory & .SourceFile, .TargetDirectory & .TargetFile)
            If bUpload And bSave Then 'Sicherungskopie erstellen
              ' SourceFile in the clone already names the uploaded file, so only the target fields
              ' are set for the move into Save.
              typOriginalAction.TargetFile = .SourceFile
              typOriginalAction.TargetDirectory = .SourceDirectory & "Save"
              clsDTFile.MoveFile(typConnection, typOriginalAction)
            End If
          End If
        End If

      End With
    Catch ex As Exception
      ' Errors go to the connection's handler with this method's name; bUpload keeps whatever
      ' value it had when the exception occurred.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bUpload
  End Function

  ''' <summary>
  ''' Returns True only when the file exists, has a length above zero, and can be opened with
  ''' FileShare.None, which fails while another process has it open. A file still being written is
  ''' therefore skipped until a later run. Reasons for rejection are appended to _sLog, and any
  ''' unexpected failure falls through to False.
  ''' </summary>
  Public Shared Function IsLocalFileReady(ByVal sSourceDirectory As String, ByVal sFilename As String) As Boolean
    Try
      If Not sSourceDirectory.EndsWith("\") Then sSourceDirectory &= "\"
      If sFilename = "." Or sFilename = ".." Then Return False
      Dim sPath As String = sSourceDirectory & sFilename
      If Not File.Exists(sPath) Then
        Return False
      End If

      If My.Computer.FileSystem.GetFileInfo(sPath).Length = 0 Then
        _sLog &= "Empty File " & sPath & vbNewLine
        Return False
      End If

      Try
        ' The exclusive open is closed immediately; it only tests the lock and reads nothing.
        Dim fs = IO.File.Open(sPath, FileMode.Open, FileAccess.Read, FileShare.None)
        fs.Close()
        fs.Dispose()

        Return True
      Catch ioEx As IOException
        _sLog &= ioEx.Message & vbNewLine
        Return False
      Catch ex As Exception
        _sLog &= ex.Message & vbNewLine
        Return False
      End Try
    Catch ex As Exception

    End Try
    Return False
  End Function

  ''' <summary>
  ''' Downloads one remote file, or every remote entry matching a pattern, into a local folder and
  ''' creates that folder when needed. With bRemove, each file that arrived is deleted from the
  ''' server through File_Delete. Returns False for a blank target folder or when the last attempted
  ''' download failed.
  ''' </summary>
  Public Shared Function Download(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, Optional bRemove As Boolean = False) As Boolean
    Dim bDownload As Boolean = False
    Dim typOriginalAction As New cls_DT_Action
    _sLog = ""
    Try
      typOriginalAction = typAction.Clone
      With typAction
        Dim sSource As String = .SourceFile.ToLower
        ' The pattern is reduced to a substring by dropping its asterisks and is matched
        ' case-insensitively. For example, "*.csv" becomes ".csv" and also matches "a.csv.bak".
        ' The substring is taken before SourceFile is defaulted, so an empty SourceFile gives an
        ' empty substring that matches every entry.
        sSource = sSource.Replace("*", "")

        .SourceDirectory = .SourceDirectory.Trim
        .TargetDirectory = .TargetDirectory.Trim
        If .TargetDirectory = "" Then Exit Function

        EncodeSlash(typConnection, .SourceDirectory)
        If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
        If Not .SourceDirectory.EndsWith("/") Then .SourceDirectory &= "/"
        If .SourceFile.Trim = "" Then .SourceFile = "*.*"
        If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)
        'Wenn der Filename noch nicht bekannt ist

        If .SourceFile.IndexOf("*") >= 0 Then
          ' If listing fails, GetFtpFileList returns an empty list, so nothing is fetched and the
          ' result stays False.
          Dim FtpFileList As List(Of String) = GetFtpFileList(typConnection, typAction, .SourceDirectory)
          For Each sEntry As String In FtpFileList

            If sEntry <> "." And sEntry <> ".." And sEntry.Trim <> "" Then
              ' Keeps only entries whose resolved local path stays under the target folder, so a
              ' listed name such as "..\x" is not written outside it.
              If sEntry.ToLower.Contains(sSource) AndAlso IsInsideFolder(.TargetDirectory, .TargetDirectory & sEntry) Then
                bDownload = Download(typConnection, typAction, .SourceDirectory & sEntry, .TargetDirectory & sEntry)
                ' The first failed download ends the loop, and no further remote files are
                ' removed.
                If bDownload = False Then Exit For
                If bDownload And bRemove Then 'Original löschen
                  typOriginalAction.TargetFile = sEntry
                  ' File_Delete receives the already normalized remote folder and the entry name,
                  ' and removes that file from the server only after its download succeeded.
                  typOriginalAction.TargetDirectory = .SourceDirectory
                  File_Delete(typConnection, typOriginalAction)
                End If
              End If
            End If
          Next
        Else
          ' In the single-file case the remote name is SourceFile and the local name is
          ' TargetFile.
          bDownload = Download(typConnection, typAction, .SourceDirectory & .SourceFile, .TargetDirectory & .TargetFile)
          If bDownload And bRemove Then 'Original löschen
            typOriginalAction.TargetFile = .SourceFile
            typOriginalAction.TargetDirectory = .SourceDirectory
            File_Delete(typConnection, typOriginalAction)
          End If
        End If

      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bDownload
  End Function


  ''' <summary>
  ''' Renames a remote folder to TargetDirectory. An existing folder at the target is deleted first
  ''' so the rename has a free name. Returns only the rename result.
  ''' </summary>
  Public Shared Function Folder_Move(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
    Dim bMove As Boolean = False
    _sLog = ""
    Try
      With typAction
        If FTP_DirectoryExist(typConnection, typAction, .TargetDirectory) = True Then FTP_Directory_Delete(typConnection, typAction, .TargetDirectory)
        bMove = FTP_Directory_Move(typConnection, typAction, .SourceDirectory, .TargetDirectory)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bMove
  End Function

  ''' <summary>
  ''' Deletes a remote folder after adding a trailing slash; a missing folder returns False without
  ''' raising an error.
  ''' </summary>
  Public Shared Function Folder_Delete(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
    Dim bDelete As Boolean = False
    _sLog = ""
    Try
      With typAction
        If Not .TargetDirectory.EndsWith("/") Then .TargetDirectory &= "/"
        If FTP_DirectoryExist(typConnection, typAction, .TargetDirectory) = False Then Exit Function
        bDelete = FTP_Directory_Delete(typConnection, typAction, .TargetDirectory)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bDelete
  End Function

  ''' <summary>
  ''' Treats an already existing remote folder as success, so repeated calls keep returning True.
  ''' </summary>
  Public Shared Function Folder_Create(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
    Dim bCreate As Boolean = False
    _sLog = ""
    Try
      With typAction
        If FTP_DirectoryExist(typConnection, typAction, .TargetDirectory) = True Then
          bCreate = True
          Return bCreate
        End If
        bCreate = FTP_Directory_Create(typConnection, typAction, .TargetDirectory)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bCreate
  End Function

  ''' <summary>
  ''' Moves remote files by FTP rename. The target folder keeps backslash style if it contains one,
  ''' otherwise it gets a forward slash, and it is created when missing. SourceDirectory is joined
  ''' directly with file names, so it must already end with a separator.
  ''' </summary>
  Public Shared Function File_Move(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
    Dim bMove As Boolean = False
    _sLog = ""
    Try
      With typAction
        If .TargetDirectory.Contains("\") Then
          If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
        Else
          If Not .TargetDirectory.EndsWith("/") Then .TargetDirectory &= "/"
        End If
        If FTP_DirectoryExist(typConnection, typAction, .TargetDirectory) = False Then FTP_Directory_Create(typConnection, typAction, .TargetDirectory)
        ' Any asterisk moves every listed entry except "." and ".."; the pattern itself does not
        ' filter names.
        If .SourceFile.IndexOf("*") >= 0 Then
          Dim FilesFromFTP As List(Of String) = GetFtpFileList(typConnection, typAction, .SourceDirectory)
          For Each sEntry As String In FilesFromFTP
            If sEntry <> "." And sEntry <> ".." Then
              bMove = FTP_File_Move(typConnection, typAction, .SourceDirectory & sEntry, .TargetDirectory & sEntry)
              If bMove = False Then Exit For
            End If
          Next
        Else
          bMove = FTP_File_Move(typConnection, typAction, .SourceDirectory & .SourceFile, .TargetDirectory & .TargetFile)
        End If
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bMove
  End Function

  ''' <summary>
  ''' Deletes one remote file, or every remote entry whose lowercased name contains TargetFile
  ''' without its asterisks. A missing folder returns False. Unlike most public methods, it does not
  ''' reset _sLog.
  ''' </summary>
  Public Shared Function File_Delete(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
    Dim bDelete As Boolean = False
    Try
      With typAction
        Dim sTarget As String = .TargetFile.ToLower
        sTarget = sTarget.Replace("*", "")
        If Not .TargetDirectory.EndsWith("/") Then .TargetDirectory &= "/"

        If FTP_DirectoryExist(typConnection, typAction, .TargetDirectory) = False Then Exit Function
        If .TargetFile.IndexOf("*") >= 0 Then
          Dim arFolderContents As List(Of String) = GetFtpFileList(typConnection, typAction, .TargetDirectory)
          For Each sEntry As String In arFolderContents

            If sEntry <> "." And sEntry <> ".." Then
              If sEntry.ToLower.Contains(sTarget) Then
                ' The first failed delete ends the loop and the method returns False.
                bDelete = FTP_File_Delete(typConnection, typAction, .TargetDirectory & sEntry)
                If bDelete = False Then Exit For
              End If
            End If
          Next
        Else
          bDelete = FTP_File_Delete(typConnection, typAction, .TargetDirectory & .TargetFile)
        End If
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bDelete
  End Function

  ''' <summary>
  ''' Performs one upload with a fresh FTPclient. Success is logged with the local path, and failure
  ''' with the server's last response from GetFTPResponse.
  ''' </summary>
  Private Shared Function Upload(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sSourcePathAndName As String, ByVal sTargetPathAndName As String) As Boolean
    Dim bUpload As Boolean = False
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Password = .Password
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        bUpload = clFTP.Upload(sSourcePathAndName, sTargetPathAndName)

        If bUpload Then
          DebugWriteline("clsFTP Upload " & sTargetPathAndName & " OK")
          _sLog &= "Upload " & sSourcePathAndName & " OK" & vbNewLine
        Else
          _sLog &= "Upload " & clFTP.GetFTPResponse & vbNewLine
        End If
      End With
    Catch ex As Exception
      DebugWriteline("clsFTP Upload " & sTargetPathAndName & " " & ex.Message)
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
      bUpload = False
    End Try
    Return bUpload
  End Function

  ''' <summary>
  ''' Performs one download with a fresh FTPclient, passing True as the client's third argument.
  ''' Success is logged with the remote path, and failure with the last FTP response.
  ''' </summary>
  Private Shared Function Download(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sSourcePathAndName As String, ByVal sTargetPathAndName As String) As Boolean
    Dim bDownload As Boolean = False
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Password = .Password
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        bDownload = clFTP.Download(sSourcePathAndName, sTargetPathAndName, True)
        If bDownload Then
          DebugWriteline("clsFTP Download " & sSourcePathAndName & " OK")
          _sLog &= "Download " & sSourcePathAndName & " OK" & vbNewLine
        Else
          _sLog &= "Download " & clFTP.GetFTPResponse() & vbNewLine
        End If

      End With
    Catch ex As Exception
      DebugWriteline("clsFTP Download " & sSourcePathAndName & " " & ex.Message)
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
      bDownload = False
    End Try

    Return bDownload
  End Function

  ''' <summary>
  ''' An exception counts as "not existing". Callers then try to create the folder, or stop and
  ''' return False.
  ''' </summary>
  Private Shared Function FTP_DirectoryExist(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sPath As String) As Boolean
    Dim bExists As Boolean = False
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Password = .Password
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        bExists = clFTP.FtpDirectoryExists(sPath)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
      bExists = False
    End Try
    Return bExists
  End Function

  ''' <summary>
  ''' Creates one remote folder; an exception is logged and reported, and the result is False.
  ''' </summary>
  Private Shared Function FTP_Directory_Create(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sPath As String) As Boolean
    Dim bOk As Boolean = False
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Password = .Password
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        bOk = clFTP.FtpCreateDirectory(sPath)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
    End Try
    Return bOk
  End Function

  ''' <summary>
  ''' Deletes one remote folder through FtpDeleteDirectory; errors are logged and reported, and the
  ''' result is False.
  ''' </summary>
  Private Shared Function FTP_Directory_Delete(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sPath As String) As Boolean
    Dim bOk As Boolean = False
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Password = .Password
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        bOk = clFTP.FtpDeleteDirectory(sPath)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
    End Try
    Return bOk
  End Function

  ''' <summary>
  ''' Moves a remote folder by renaming it from sSourcePath to sTargetPath.
  ''' </summary>
  Private Shared Function FTP_Directory_Move(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sSourcePath As String, ByVal sTargetPath As String) As Boolean
    Dim bOk As Boolean = False
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Password = .Password
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        bOk = clFTP.FtpDirectoryRename(sSourcePath, sTargetPath)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
    End Try
    Return bOk
  End Function
  ''' <summary>
  ''' Moves a remote file by renaming it, so source and target must be on the same server
  ''' connection.
  ''' </summary>
  Private Shared Function FTP_File_Move(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sSourcePathAndName As String, ByVal sTargetPathAndName As String) As Boolean
    Dim bOk As Boolean = False
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Password = .Password
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        bOk = clFTP.FtpFileRename(sSourcePathAndName, sTargetPathAndName)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
    End Try
    Return bOk
  End Function

  ''' <summary>
  ''' Deletes a single remote file by its full path.
  ''' </summary>
  Private Shared Function FTP_File_Delete(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sPathAndName As String) As Boolean
    Dim bOk As Boolean = False
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Password = .Password
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        bOk = clFTP.FtpDelete(sPathAndName)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
    End Try
    Return bOk
  End Function

  ''' <summary>
  ''' Returns the entry names of a remote folder. On error it returns the empty list created at the
  ''' start, and it writes the action's numeric code to debug output.
  ''' </summary>
  Private Shared Function GetFtpFileList(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action, ByVal sPath As String) As List(Of String)
    Dim FtpFileList As New List(Of String)
    Try
      Dim clFTP As New FTPclient
      With typAction
        clFTP.Username = .Username
        clFTP.Hostname = .IPAddress
        clFTP.Port = .PortNo
        clFTP.Password = .Password
        FtpFileList = clFTP.ListDirectory(sPath)
      End With
    Catch ex As Exception
      DebugWriteline(CStr(CInt(typAction.Action)))
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      _sLog &= ex.Message & vbNewLine
    End Try
    Return FtpFileList
  End Function

  Private Shared Function IsInsideFolder(ByVal sFolder As String, ByVal sPath As String) As Boolean
    ' For example, folder C:\In and path C:\In\..\x.txt resolve to C:\In\ and C:\x.txt. The second
    ' does not start with the first, so the result is False.
    Dim sBase As String = Path.GetFullPath(sFolder)
    ' The appended separator keeps C:\Input\a from counting as inside C:\In.
    If Not sBase.EndsWith(Path.DirectorySeparatorChar) Then sBase &= Path.DirectorySeparatorChar
    Return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' Rewrites the ByRef string in place, turning backslashes into forward slashes; callers rely
  ''' only on that change.
  ''' </summary>
  Private Shared Function EncodeSlash(ByVal typConnection As IConnectionVars, ByRef sString As String) As Boolean
    Dim bOk As Boolean = False
    Try
      sString = Replace(sString, "\", "/")
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bOk
  End Function

  ''' <summary>
  ''' Deletes a local folder through the WMI Win32_Directory Delete method. A folder that does not
  ''' exist counts as success, and a blank path returns False.
  ''' </summary>
  Private Shared Function DeleteFolder(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
    Dim bOk As Boolean = False
    Try
      With typAction
        .TargetDirectory = .TargetDirectory.Trim
        If .TargetDirectory = "" Then Exit Function
        If IO.Directory.Exists(.TargetDirectory) Then
          ' Inside the quoted WMI object path, backslashes are doubled and single quotes escaped,
          ' so C:\Data becomes Name='C:\\Data'.
          Dim objDir2Delete As _
            New ManagementObject("Win32_Directory.Name='" & .TargetDirectory.Replace("\", "\\").Replace("'", "\'") & "'")
          objDir2Delete.Get()
          ' A ReturnValue of 0 from the WMI Delete call means success; Val turns the returned
          ' value into a number for the comparison.
          bOk = (Val(objDir2Delete.InvokeMethod("Delete", Nothing, Nothing).Properties("ReturnValue").Value) = 0)
        Else
          bOk = True
        End If
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bOk
  End Function

End Class
