Imports LANTAVIA.Interfaces

''' <summary>
''' Barcodes of carrier labels drawn by ZXing.Net.
''' </summary>
Public Class clsBarCode

    ''' <summary>
    ''' The Australia Post parcel barcode of the label data: GS1-128, where the leading "F1" of the
    ''' data is the FNC1 character. Nothing for empty data or data that cannot be encoded.
    ''' </summary>
    Public Shared Function GetAusPostBarcodeImage(ByVal sData As String, ByVal typConnection As IConnectionVars) As Image
        Try
            If String.IsNullOrEmpty(sData) Then Return Nothing
            ' ZXing's Code 128 writer reads U+00F1 as FNC1.
            If sData.StartsWith("F1") Then sData = ChrW(&HF1) & sData.Substring(2)
            Dim objWriter As New ZXing.BarcodeWriter With {
                .Format = ZXing.BarcodeFormat.CODE_128,
                .Options = New ZXing.Common.EncodingOptions With {.Width = 600, .Height = 120, .Margin = 2, .PureBarcode = True}}
            Return objWriter.Write(sData)
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

End Class
