''' <summary>
''' Moves file bytes between the local disk and a file-structure entity: GetLocalFile reads a whole
''' file into a new entity and SaveToLocalDisk writes an entity's content to a path. Both report
''' failures through the connection's error handler instead of throwing, and then return an empty
''' entity or False.
''' </summary>
Public Class clsFile
    Implements IDisposable

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Shared Function GetLocalFile(sFullPathFileName As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FileStructure
        Dim typFileStr As New LANTAVIA.Entities.cls_FileStructure
        Dim typContent() As Byte

        Try
            ' An empty path and a path to no existing file both return the entity with nothing set
            ' and raise no error.
            If sFullPathFileName = "" Then Return typFileStr
            If System.IO.File.Exists(sFullPathFileName) = True Then
                With typFileStr
                    Using typStream As New System.IO.FileStream(sFullPathFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        Using typReader As New System.IO.BinaryReader(typStream)
                            ' Upper bound is Length - 1, so a 100-byte file gives indices 0 to 99
                            ' and a 0-byte file an empty array; a length past Integer's range
                            ' makes CInt throw, which the catch reports.
                            ReDim typContent(CInt(typStream.Length - 1))
                            typReader.Read(typContent, 0, CInt(typStream.Length))
                            typReader.Close()
                            typStream.Close()
                            .FileContent = typContent
                            .Filename = System.IO.Path.GetFileName(sFullPathFileName)
                            ' GetFullPath of the file itself, so this holds the absolute path
                            ' including the file name.
                            .DirectoryFullPath = System.IO.Path.GetFullPath(sFullPathFileName)
                            ' Erase only drops the local reference; the entity keeps the array.
                            Erase typContent
                        End Using
                    End Using
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetLocalFile = typFileStr
    End Function

    Public Shared Function SaveToLocalDisk(typFile As LANTAVIA.Entities.cls_FileStructure, sLocalPathAndName As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim typStream As System.IO.FileStream = Nothing
        Dim typBinaryWriter As System.IO.BinaryWriter = Nothing
        SaveToLocalDisk = False

        Try
            ' A Nothing path throws here instead, and the catch reports it and returns False.
            If sLocalPathAndName.Length < 1 Then Exit Function
            ' FileMode.Create replaces any existing file at that path.
            typStream = New System.IO.FileStream(sLocalPathAndName, IO.FileMode.Create)
            typBinaryWriter = New System.IO.BinaryWriter(typStream)

            ' With an empty Filename no bytes are written, leaving an empty file, and the method
            ' still returns True.
            If typFile.Filename.Length > 0 Then
                typBinaryWriter.Write(typFile.FileContent)
            End If

            typBinaryWriter.Close()
            typStream.Close()

            SaveToLocalDisk = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Finally disposes both even when an exception skipped the Close calls above.
            If typBinaryWriter IsNot Nothing Then typBinaryWriter.Dispose()
            If typStream IsNot Nothing Then typStream.Dispose()
        End Try

    End Function

End Class
