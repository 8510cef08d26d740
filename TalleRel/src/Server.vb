' On form load, creates and starts a clsServer, passing any startup exception to gchlHandler.
Imports System.Reflection
Public Class Server

    Private Sub Server_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ' Start Server
            Dim objclsServer As New clsServer
            objclsServer.StartServer()


        Catch ex As Exception
            ' Reports this method's name and the exception message as a critical error.
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex.Message, MsgBoxStyle.Critical)
        End Try


    End Sub

End Class
