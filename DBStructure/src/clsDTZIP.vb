' Packs files into a zip archive and extracts them again with SharpZipLib, using the directory and
' file fields of a cls_DT_Action. Both shared functions make the directories end in a backslash,
' then join directory and file names into full paths. Each returns True only when the work
' completes; an exception goes to typConnection.chlHandler.Err_Handler with the method name, and
' the result stays False.
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Public Class clsDTZIP
#Region "Zip"
    Public Shared Function Zip(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim zipResult As Boolean = False
        Try
            With typAction
                .SourceDirectory = .SourceDirectory.Trim()
                ' A blank source directory ends the function early with False, without calling the
                ' error handler.
                If .SourceDirectory = "" Then
                    Exit Try
                End If
                If Not .SourceDirectory.EndsWith("\") Then
                    .SourceDirectory &= "\"
                End If
                If Not .TargetDirectory.EndsWith("\") Then
                    .TargetDirectory &= "\"
                End If
                ' Any asterisk selects this branch, so the "*.*" test adds nothing. The whole
                ' source directory is then zipped recursively with no file filter, so the pattern
                ' does not narrow which files are included.
                If .SourceFile.IndexOf("*.*") > -1 Or .SourceFile.IndexOf("*") > -1 Then
                    Dim objZip As New FastZip
                    objZip.CreateZip(.TargetDirectory & .TargetFile, .SourceDirectory, True, Nothing)
                Else
                    Dim zipFile As ZipFile = ZipFile.Create(.TargetDirectory & .TargetFile)
                    Try
                        zipFile.BeginUpdate()
                        ' The entry is named by the bare file name, so the archive stores no
                        ' directory path for it.
                        zipFile.Add(typAction.SourceDirectory & typAction.SourceFile, typAction.SourceFile)
                        zipFile.CommitUpdate()
                    Finally
                        zipFile.Close()
                    End Try
                End If
            End With
            zipResult = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return zipResult
    End Function
#End Region
#Region "Unzip"
    Public Shared Function Unzip(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim Result As Boolean = False
        Try
            With typAction

                If Not .SourceDirectory.EndsWith("\") Then
                    .SourceDirectory &= "\"
                End If
                If Not .TargetDirectory.EndsWith("\") Then
                    .TargetDirectory &= "\"
                End If
                Dim objZip As New FastZip
                ' TargetFile serves as the file-name filter, existing files are always
                ' overwritten, and entry dates are restored.
                objZip.ExtractZip(.SourceDirectory & .SourceFile, .TargetDirectory, FastZip.Overwrite.Always, Nothing, .TargetFile, "", True)
            End With
            Result = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Result
    End Function
#End Region

End Class
