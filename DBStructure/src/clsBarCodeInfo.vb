Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Barcode pictures for printed documents. Each kind of barcode (clsBarCodeInfoName) has its
''' settings in [BarCodeInfo] (by Code): the symbology (a BARCODE_SYMBOLOGY parameter whose Code
''' names the ZXing format, e.g. CODE_128, QR_CODE, EAN_13), the size in pixels and whether the
''' text is shown. The picture is drawn by ZXing.Net.
''' </summary>
Public Class clsBarCodeInfo

    Public Shared Function GetBarCodeInfo(ByVal sBarCodeInfoCode As String, ByVal typConnection As IConnectionVars) As cls_BarCodeInfo
        Dim typBarCodeInfo As New cls_BarCodeInfo
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [BarCodeInfo] WHERE [Code] = @Code", "Table", New Hashtable From {{"@Code", If(sBarCodeInfoCode, "")}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    With dtsData.Tables(0).Rows(0)
                        typBarCodeInfo.ID = CLng(.Item("ID"))
                        typBarCodeInfo.Code = .Item("Code").ToString
                        If .Table.Columns.Contains("Name") Then typBarCodeInfo.Name = .Item("Name").ToString
                        If .Table.Columns.Contains("Symbology") AndAlso Not IsDBNull(.Item("Symbology")) Then typBarCodeInfo.Symbology = CInt(.Item("Symbology"))
                        If .Table.Columns.Contains("ShowText") AndAlso Not IsDBNull(.Item("ShowText")) Then typBarCodeInfo.ShowText = CType(CInt(.Item("ShowText")), YesNoType)
                        If .Table.Columns.Contains("Width") AndAlso Not IsDBNull(.Item("Width")) Then typBarCodeInfo.Width = CDec(.Item("Width"))
                        If .Table.Columns.Contains("Height") AndAlso Not IsDBNull(.Item("Height")) Then typBarCodeInfo.Height = CDec(.Item("Height"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBarCodeInfo
    End Function

    ''' <summary>
    ''' The barcode of sValue drawn with the settings of sBarCodeInfoCode (Code 128, 300 x 80, text
    ''' shown, when the kind has no settings); Nothing for an empty value or one the symbology
    ''' cannot encode. A shipping label is drawn twice as large.
    ''' </summary>
    Public Shared Function GetBarCodeImage(ByVal sBarCodeInfoCode As String, ByVal sValue As String, ByVal typConnection As IConnectionVars, Optional ByVal bIsShippingLabel As Boolean = False) As Image
        Try
            If String.IsNullOrEmpty(sValue) Then Return Nothing
            Dim typBarCodeInfo As cls_BarCodeInfo = GetBarCodeInfo(sBarCodeInfoCode, typConnection)
            Dim eFormat As ZXing.BarcodeFormat = ZXing.BarcodeFormat.CODE_128
            If typBarCodeInfo.Symbology > 0 Then
                Dim sSymbology As String = clsParamVar.GetValue(typConnection, "BARCODE_SYMBOLOGY", ReturnTypes.ID, CLng(typBarCodeInfo.Symbology), ReturnTypes.Code)
                Dim eNamed As ZXing.BarcodeFormat
                If [Enum].TryParse(sSymbology.Trim.Replace(" ", "_"), True, eNamed) Then eFormat = eNamed
            End If
            Dim iWidth As Integer = If(typBarCodeInfo.Width > 0, CInt(typBarCodeInfo.Width), 300)
            Dim iHeight As Integer = If(typBarCodeInfo.Height > 0, CInt(typBarCodeInfo.Height), 80)
            If bIsShippingLabel Then iWidth *= 2 : iHeight *= 2
            Dim objWriter As New ZXing.BarcodeWriter With {
                .Format = eFormat,
                .Options = New ZXing.Common.EncodingOptions With {.Width = iWidth, .Height = iHeight, .Margin = 2, .PureBarcode = (typBarCodeInfo.ShowText = YesNoType.No)}}
            Return objWriter.Write(sValue)
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

End Class
