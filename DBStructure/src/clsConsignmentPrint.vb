Imports LANTAVIA.Interfaces

''' <summary>
''' Prints of a consignment that its e-mails attach. An online pickup request is the consignment
''' that the sender entered online, so it prints as the consignment's own form.
''' </summary>
Public Class clsConsignmentPrint

    Public Shared Function PrintOnline_Pickup_RequestToPDF(ByVal lConsignmentID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As IConnectionVars) As Boolean
        Return clsConsignmentPrintWeb.PrintConsignmentToPDF(lConsignmentID, sPdfOutputFolder, sFilename, typConnection)
    End Function

End Class
