Imports System.IO

''' <summary>
''' Runs AutoCreateManifest.exe, the program beside the server that creates manifests from their
''' templates. The server creates this class only when that program is there.
''' </summary>
Public Class clsManifestTemplateAutoCreationServer

    Private Const cProgram_Filename As String = "AutoCreateManifest.exe"

    Private _prcProgram As Process

    ''' <summary>
    ''' Starts the program unless the one this instance started is still running.
    ''' </summary>
    Public Sub Start()
        If _prcProgram IsNot Nothing AndAlso Not _prcProgram.HasExited Then Exit Sub

        Dim psiProgram As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, cProgram_Filename))
        psiProgram.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        psiProgram.UseShellExecute = False
        _prcProgram = Process.Start(psiProgram)
    End Sub

End Class
