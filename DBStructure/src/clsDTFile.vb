' Carries out file copy, move, delete and run actions described by a cls_DT_Action, and reports
' success as a Boolean. Each public entry first adds a trailing backslash to both directories and
' turns a blank file name into *.*. It then either walks a Dir$ listing for a wildcard name or
' acts on one named file. The per-file work is done by the private overloads of the same names,
' which ask the user through Msg_Handler whether to go on after a failed file, and a No ends the
' listing loop. Other exceptions go to Err_Handler and leave the result False.
Imports System.IO
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Public Class clsDTFile

    ''' <summary>
    ''' Copies files from SourceDirectory to TargetDirectory. Returns False when the source folder
    ''' is missing, when a wildcard matches nothing, or when the user declines to continue after a
    ''' failed copy.
    ''' </summary>
    Public Shared Function CopyFile(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim bRetValue As Boolean = False
        Dim sSource, sTarget As String

        Try
            With typAction

                If Not .SourceDirectory.EndsWith("\") Then .SourceDirectory &= "\"
                If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
                ' Blank names become *.* so an empty field means every file in the folder.
                If .SourceFile.Trim = "" Then .SourceFile = "*.*"
                If .TargetFile.Trim = "" Then .TargetFile = "*.*"

                If Directory.Exists(.SourceDirectory) Then

                    ' The target folder and any missing parent folders are created before the
                    ' first file is copied.
                    If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)

                    ' Only an asterisk selects listing mode; any other name, including one
                    ' containing ?, is taken as a single literal file.
                    If .SourceFile.IndexOf("*") >= 0 Then
                        Dim sFileName As String

                        ' Dir$ keeps its position between calls, so the later argument-less Dir$()
                        ' returns the next match and an empty string ends the listing.
                        sFileName = Dir$(.SourceDirectory & .SourceFile, FileAttribute.Normal)
                        Do While sFileName <> ""
                            If sFileName <> "." And sFileName <> ".." Then
                                sSource = .SourceDirectory & sFileName
                                ' In listing mode each copy keeps its source name and TargetFile
                                ' is not used.
                                sTarget = .TargetDirectory & sFileName

                                'copy file
                                bRetValue = CopyFile(typConnection, sSource, sTarget)
                                ' bRetValue holds the last file's result, so the loop stops at the
                                ' first failed file the user chose not to continue past.
                                If Not bRetValue Then Exit Do
                            End If
                            sFileName = Dir$()
                        Loop

                    Else
                        sSource = .SourceDirectory & .SourceFile
                        ' Single-file mode can rename: SourceDirectory C:\in, SourceFile a.txt,
                        ' TargetDirectory D:\out and TargetFile b.txt copy C:\in\a.txt to
                        ' D:\out\b.txt.
                        sTarget = .TargetDirectory & .TargetFile

                        'copy file
                        bRetValue = CopyFile(typConnection, sSource, sTarget)

                    End If

                End If

            End With
        Catch ex As Exception
            ' Errors outside the per-file prompt, such as a failed folder creation, are reported
            ' here and leave the result False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function

    ''' <summary>
    ''' Follows the same flow as CopyFile but moves each file, and the private helper deletes an
    ''' existing target first.
    ''' </summary>
    Public Shared Function MoveFile(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim bRetValue As Boolean = False
        Dim sSource, sTarget As String

        Try
            With typAction

                If Not .SourceDirectory.EndsWith("\") Then .SourceDirectory &= "\"
                If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
                If .SourceFile.Trim = "" Then .SourceFile = "*.*"
                If .TargetFile.Trim = "" Then .TargetFile = "*.*"

                If Directory.Exists(.SourceDirectory) Then

                    If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)

                    If .SourceFile.IndexOf("*") >= 0 Then
                        Dim sFileName As String

                        sFileName = Dir$(.SourceDirectory & .SourceFile, FileAttribute.Normal)
                        Do While sFileName <> ""
                            If sFileName <> "." And sFileName <> ".." Then
                                sSource = .SourceDirectory & sFileName
                                sTarget = .TargetDirectory & sFileName

                                'move file
                                bRetValue = MoveFile(typConnection, sSource, sTarget)
                                If Not bRetValue Then Exit Do
                            End If
                            sFileName = Dir$()
                        Loop

                    Else
                        sSource = .SourceDirectory & .SourceFile
                        sTarget = .TargetDirectory & .TargetFile

                        'move file
                        bRetValue = MoveFile(typConnection, sSource, sTarget)

                    End If

                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function

    ''' <summary>
    ''' Deletes the files matching TargetFile in TargetDirectory, and the source fields are
    ''' normalized but not read. A missing TargetDirectory returns False.
    ''' </summary>
    Public Shared Function DeleteFile(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim bRetValue As Boolean = False
        Dim sFolder As String

        Try
            With typAction

                If Not .SourceDirectory.EndsWith("\") Then .SourceDirectory &= "\"
                If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
                If .SourceFile.Trim = "" Then .SourceFile = "*.*"
                If .TargetFile.Trim = "" Then .TargetFile = "*.*"

                If Directory.Exists(.TargetDirectory) Then

                    If .TargetFile.IndexOf("*") >= 0 Then
                        Dim sFileName As String

                        sFileName = Dir$(.TargetDirectory & .TargetFile, FileAttribute.Normal)
                        Do While sFileName <> ""
                            If sFileName <> "." And sFileName <> ".." Then
                                sFolder = .TargetDirectory & sFileName

                                'delete file
                                bRetValue = DeleteFile(typConnection, sFolder)
                                If Not bRetValue Then Exit Do
                            End If
                            sFileName = Dir$()
                        Loop

                    Else
                        sFolder = .TargetDirectory & .TargetFile

                        'delete file
                        bRetValue = DeleteFile(typConnection, sFolder)

                    End If

                End If

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function

    Public Shared Function ExecuteFile(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim bRetValue As Boolean = False

        Try
            With typAction

                ' Only the directory is normalized here, and TargetFile is used as given with no
                ' blank default.
                If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"

                If Directory.Exists(.TargetDirectory) Then
                    ' The path is quoted so spaces survive. vbHide runs it without a visible
                    ' window, and Wait True with timeout -1 blocks until the program exits.
                    Shell("""" & .TargetDirectory & .TargetFile & """", vbHide, True, -1)

                    ' True means the program was started and has ended, and its exit code is not
                    ' checked. A missing file makes Shell throw, so the result stays False.
                    bRetValue = True
                End If

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function
    '================================================================================================================
    'copy file
    '================================================================================================================
    Private Shared Function CopyFile(ByVal typConnection As IConnectionVars, ByVal sSource As String, ByVal sTarget As String) As Boolean
        Dim bRetValue As Boolean = False
        Dim strErrText As String

        Try
            Try
                ' A read-only target would block the overwrite, so its attributes are reset to
                ' Normal before copying.
                If IO.File.Exists(sTarget) Then
                    IO.File.SetAttributes(sTarget, IO.FileAttributes.Normal)
                End If
                ' The overwrite flag True replaces an existing target.
                IO.File.Copy(sSource, sTarget, True)

            Catch ex As Exception

                strErrText = ""
                strErrText = strErrText & ex.Message
                strErrText = strErrText & vbCrLf & vbCrLf
                strErrText = strErrText & "Are you sure you want to continue?"


                ' Answering Yes falls through to bRetValue = True, so a failed file counts as
                ' success and the caller's loop goes on; any other answer returns False.
                If typConnection.chlHandler.Msg_Handler(strErrText, MsgBoxStyle.YesNo, System.Windows.Forms.DialogResult.None) <> MsgBoxResult.Yes Then
                    Return bRetValue
                End If

            End Try

            bRetValue = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function
    '================================================================================================================
    'move file
    '================================================================================================================
    Private Shared Function MoveFile(ByVal typConnection As IConnectionVars, ByVal sSource As String, ByVal sTarget As String) As Boolean
        Dim bRetValue As Boolean = False
        Dim strErrText As String

        Try
            Try
                If IO.File.Exists(sTarget) Then
                    ' File.Move fails if the target exists, so the target is cleared first through
                    ' the string overload of DeleteFile. That overload may prompt the user itself,
                    ' and its result is ignored.
                    DeleteFile(typConnection, sTarget)

                End If
                IO.File.Move(sSource, sTarget)

            Catch ex As Exception

                strErrText = ""
                strErrText = strErrText & ex.Message
                strErrText = strErrText & vbCrLf & vbCrLf
                strErrText = strErrText & "Are you sure you want to continue?"


                If typConnection.chlHandler.Msg_Handler(strErrText, MsgBoxStyle.YesNo, System.Windows.Forms.DialogResult.None) <> MsgBoxResult.Yes Then
                    Return bRetValue
                End If

            End Try

            bRetValue = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function
    '================================================================================================================
    'delete file
    '================================================================================================================
    Private Shared Function DeleteFile(ByVal typConnection As IConnectionVars, ByVal sPathAndFilename As String) As Boolean
        Dim bRetValue As Boolean = False
        Dim strErrText As String

        Try
            Try
                ' Clearing the attributes first lets read-only files be deleted.
                IO.File.SetAttributes(sPathAndFilename, IO.FileAttributes.Normal)
                IO.File.Delete(sPathAndFilename)

            Catch ex As Exception

                strErrText = ""
                strErrText = strErrText & ex.Message
                strErrText = strErrText & vbCrLf & vbCrLf
                strErrText = strErrText & "Are you sure you want to continue?"


                ' Follows the same rule as in the copy helper: Yes reports success and lets the
                ' listing continue.
                If typConnection.chlHandler.Msg_Handler(strErrText, MsgBoxStyle.YesNo, System.Windows.Forms.DialogResult.None) <> MsgBoxResult.Yes Then
                    Return bRetValue
                End If

            End Try

            bRetValue = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function
End Class
