Imports LANTAVIA.Interfaces

''' <summary>
''' The server's print processor: prints the requests queued in each database's PrintRequest table,
''' oldest first, on the printer the request names (the PRINTER parameter of its PrinterID; the
''' default printer when it names none), and removes each request that printed. Passes repeat
''' 30 seconds after the last one ended.
''' </summary>
Public Class clsPrintServer

    Private Const cInterval_Seconds As Integer = 30

    Private _tmrPrint As Threading.Timer

    ''' <summary>
    ''' Starts the passes on a timer of their own; a second call leaves them running.
    ''' </summary>
    Public Sub Start()
        If _tmrPrint IsNot Nothing Then Exit Sub
        _tmrPrint = New Threading.Timer(AddressOf ProcessPrintRequests, Nothing, TimeSpan.Zero, Threading.Timeout.InfiniteTimeSpan)
    End Sub

    Private Sub ProcessPrintRequests(ByVal objState As Object)
        For Each sDBCode As String In clsServerConnection.DatabaseCodes()
            Dim typConnection As IConnectionVars = clsServerConnection.Open(sDBCode)
            If typConnection Is Nothing Then Continue For
            Try
                PrintRequests(typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Finally
                Multicompany.clsMulticompany.CloseConnection(typConnection)
            End Try
        Next
        _tmrPrint.Change(TimeSpan.FromSeconds(cInterval_Seconds), Threading.Timeout.InfiniteTimeSpan)
    End Sub

    ''' <summary>
    ''' One pass over the database of typConnection; returns the number of requests printed.
    ''' </summary>
    Friend Shared Function PrintRequests(ByVal typConnection As IConnectionVars) As Integer
        Dim iPrinted As Integer = 0
        Dim dtsRequests As DataSet = typConnection.dbcConnector.GetDataSet(DBStructure.clsPrintRequest.GetSQL_PrintRequest(typConnection, " ORDER BY [ID] "))
        If typConnection.dbcConnector.DatasetIsEmpty(dtsRequests) <> LANTAVIA.Enums.TrueFalseErrorType._False Then Return 0

        For lRow As Long = 0 To dtsRequests.Tables(0).Rows.Count - 1
            Dim typRequest As LANTAVIA.Entities.cls_PrintRequest = DBStructure.clsPrintRequest.Populate_PrintRequest(dtsRequests, typConnection, lRow)
            Dim sPrinterName As String = ""
            If typRequest.PrinterID > 0 Then sPrinterName = DBStructure.clsParamVar.GetClass(typConnection, "PRINTER", typRequest.PrinterID).Description
            If DBStructure.clsPrintRequest.Print(typRequest, sPrinterName, typConnection) Then
                If DBStructure.clsPrintRequest.DeletePrintRequest(typRequest.ID, typConnection) Then iPrinted += 1
            End If
        Next
        Return iPrinted
    End Function

End Class
