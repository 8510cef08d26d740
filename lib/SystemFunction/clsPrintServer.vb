''' <summary>
''' The server's print processor: prints the requests queued in each database's PrintRequest
''' table. Not written yet: it works over DBStructure.clsPrintRequest, which does not compile
''' yet; until then Start raises NotImplementedException.
''' </summary>
Public Class clsPrintServer

    Public Sub Start()
        Throw New NotImplementedException("SystemFunction.clsPrintServer is not written yet: it needs DBStructure.clsPrintRequest.")
    End Sub

End Class
