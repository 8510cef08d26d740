' Prints the consignment notes and/or third-party invoices for every consignment on a manifest.
' GetManifestConsignmentsID reads the consignment IDs from the manifest lines in print order, and
' PrintManifestConsignment walks that list, calling the print routine for each document type
' requested. Errors go to the connection's handler, and the function then returns False.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

Public Class clsPrintManifestConsignment
    ''' <summary>
    ''' print consignment notes
    ''' </summary>
    Public Shared Function PrintManifestConsignment(ByVal lManifestID As Long, ByVal sManifestNo As String, ByVal pstSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As IConnectionVars, _
                                                    Optional ByVal bPrintConsignment As Boolean = True, Optional ByVal bPrintThirdPartyInvoice As Boolean = True) As Boolean
        ' The result stays False unless every requested document is sent, so any early exit or
        ' exception reports failure.
        PrintManifestConsignment = False
        Try
            Dim lCnsList As New List(Of Long)
            Dim sInvoicePath As String = ""
            lCnsList = GetManifestConsignmentsID(lManifestID, typConnection)
            ' An empty list, whether from no manifest lines or a failed query, returns False
            ' without printing anything.
            If lCnsList.Count < 1 Then
                Exit Function
            End If
            If bPrintThirdPartyInvoice Then
                ' The invoice template directory is looked up once, and only when invoices are
                ' wanted; otherwise the path stays empty.
                sInvoicePath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.INVOICE_TEMPLATES, typConnection)
            End If
            If bPrintConsignment Then
                If bPrintThirdPartyInvoice Then
                    ' For each consignment the note is printed before its invoice. A failed
                    ' invoice stops the loop, so later consignments are not printed. The note's
                    ' own result is not checked.
                    For Each lCns As Long In lCnsList
                        clsConsignment.PrintConsignment(lCns, Nothing, pstSettings, typConnection)
                        If Not clsTMS_ThirdPartyInvoice.PrintInvoice(lCns, sInvoicePath, pstSettings, typConnection) Then
                            Exit Function
                        End If
                    Next
                Else
                    For Each lCns As Long In lCnsList
                        clsConsignment.PrintConsignment(lCns, Nothing, pstSettings, typConnection)
                    Next
                End If
            Else
                ' If both flags are False, nothing prints, yet the function still returns True
                ' when the manifest has consignments.
                If bPrintThirdPartyInvoice Then
                    For Each lCns As Long In lCnsList
                        If Not clsTMS_ThirdPartyInvoice.PrintInvoice(lCns, sInvoicePath, pstSettings, typConnection) Then
                            Exit Function
                        End If
                    Next
                End If
            End If
            PrintManifestConsignment = True
        Catch ex As Exception
            ' Any exception is reported under this method's name, and the function returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list rather than Nothing on failure.
    ''' </summary>
    Friend Shared Function GetManifestConsignmentsID(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As List(Of Long)
        GetManifestConsignmentsID = New List(Of Long)
        Try
            Dim lCnsList As New List(Of Long)
            Dim sSql As String = ""
            Dim lLocTypeID As Long = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_TrackingLocation.Manifest, ReturnTypes.NumField1)

            sSql = sSql & " SELECT "
            sSql = sSql & "     TRK.ConsignmentID AS ID "
            sSql = sSql & " FROM "
            sSql = sSql & " 	[TMS_ManifestLine] TRK "
            sSql = sSql & " WHERE "
            sSql = sSql & " 	TRK.ManifestID = " & lManifestID
            sSql = sSql & " GROUP BY  TRK.ConsignmentID "
            ' Consignments are ordered by their earliest line position, descending. For example, A
            ' on positions 2 and 5 and B on position 3 give minimums of 2 and 3, so B comes before
            ' A.
            sSql = sSql & " ORDER BY MIN(TRK.OrderPosition) DESC "


            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            Dim eRes As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
            ' Undefined means the emptiness check failed. The error is then reported as critical,
            ' and an empty list is returned.
            If eRes <> TrueFalseErrorType.Undefined Then
                If eRes = TrueFalseErrorType.False Then
                    With dstDataSet.Tables(0)
                        For nRow = 0 To .Rows.Count - 1
                            ' The ID column value is converted implicitly to Long when it is
                            ' added.
                            lCnsList.Add(.Rows(nRow).Item("ID"))
                        Next
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            GetManifestConsignmentsID = lCnsList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function
End Class
