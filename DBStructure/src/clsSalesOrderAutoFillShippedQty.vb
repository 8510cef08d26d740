''' <summary>
''' Picks whole packages for a shipped quantity: the sets of pick bins whose available
''' quantities add up exactly to the quantity required (clsSalesOrderAutoDespatch, when packages
''' are required and a package cannot be split).
''' </summary>
Public Class clsSalesOrderAutoFillShippedQty

    ''' <summary>
    ''' One pick bin row: its index in the caller's pick-bin view and the quantity free in it.
    ''' </summary>
    Public Class cls_PickBinDetail
        Public Index As Integer
        Public AvailableQty As Decimal
    End Class

    ''' <summary>
    ''' When True, GetAutoFillDetail stops at the first set found.
    ''' </summary>
    Public Property GetFirstResultOnly As Boolean = False

    ''' <summary>
    ''' Every set of bins (in the order given, earlier bins first) whose available quantities add
    ''' up to decQtyRequired. Bins with nothing free are left out; an empty list means no set fits.
    ''' </summary>
    Public Function GetAutoFillDetail(ByVal decQtyRequired As Decimal, ByVal lstPickBins As List(Of cls_PickBinDetail), ByVal typConnection As IConnectionVars) As List(Of List(Of cls_PickBinDetail))
        Dim lstResults As New List(Of List(Of cls_PickBinDetail))
        Try
            Dim lstCandidates As List(Of cls_PickBinDetail) = lstPickBins.Where(Function(x) x.AvailableQty > 0).ToList
            If decQtyRequired > 0 Then
                FindSets(lstCandidates, 0, decQtyRequired, New List(Of cls_PickBinDetail), lstResults)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstResults
    End Function

    Private Sub FindSets(ByVal lstCandidates As List(Of cls_PickBinDetail), ByVal iStart As Integer, ByVal decRemaining As Decimal,
                         ByVal lstCurrent As List(Of cls_PickBinDetail), ByVal lstResults As List(Of List(Of cls_PickBinDetail)))
        For i As Integer = iStart To lstCandidates.Count - 1
            If GetFirstResultOnly AndAlso lstResults.Count > 0 Then Exit Sub
            Dim typBin As cls_PickBinDetail = lstCandidates(i)
            If typBin.AvailableQty > decRemaining Then Continue For
            lstCurrent.Add(typBin)
            If typBin.AvailableQty = decRemaining Then
                lstResults.Add(New List(Of cls_PickBinDetail)(lstCurrent))
            Else
                FindSets(lstCandidates, i + 1, decRemaining - typBin.AvailableQty, lstCurrent, lstResults)
            End If
            lstCurrent.RemoveAt(lstCurrent.Count - 1)
        Next
    End Sub

End Class
