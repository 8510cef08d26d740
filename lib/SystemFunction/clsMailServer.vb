''' <summary>
''' The server's e-mail processor: sends the e-mails queued in each database's e-mail log.
''' Not written yet: it works over the DBStructure e-mail classes (clsEmailLog, clsEmailServer,
''' ...), which do not compile yet; until then Start raises NotImplementedException.
''' </summary>
Public Class clsMailServer

    Public Sub Start()
        Throw New NotImplementedException("SystemFunction.clsMailServer is not written yet: it needs the DBStructure e-mail classes.")
    End Sub

End Class
