Imports DBStructure.DBCommon
Imports System.Text

Imports CommonFunctions

''' <summary>
''' Builds 1D and 2D barcode data per consignment item for the AusPost, IPEC and Toll formats. TNT
''' yields an empty barcode.
''' </summary>
Public Class clsConsignmentBarcode


#Region "Public variables"
    Public _eConsignmentBArcodeFormat As LANTAVIA.Enums.enumConsignmentBarcodeFormat

#End Region

#Region "Public functions"

    ''' <summary>
    ''' This procedure generate the barcode for the boxes in a consignment item line (usually stuff received in)
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <param name="typCNItemLine"></param>
    ''' <param name="iItem"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateBarcode(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typCNItemLine As LANTAVIA.Entities.cls_TMS_CNItemLine, ByVal iItem As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal eBarcodeFormat As LANTAVIA.Enums.enumConsignmentBarcodeFormat, ByRef sArticleNumber As String, ByRef sBarcode2D As String) As String
        ' On any exception the handler is called and the function returns Nothing, with the ByRef
        ' outputs as they came in. The lookups below run for every format, so a failure there
        ' stops AusPost and IPEC too. Formats not listed in the Select also return Nothing.
        Try
            Dim sbBarcode As New StringBuilder

            Dim typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typConsignment.CustomerOrderID, typConnection, False)
            Dim typTransitSSCCPArameter As LANTAVIA.Entities.cls_Param = clsParamVar.GetClass(typConnection, _
                                                                                         "SUBCONTRACTOR_CHARGE_ACCOUNTS", _
                                                                                         typCustomerOrder.SubcontractorCalcAccountID, _
                                                                                         False)


            'Get thelabel parameters - these wathe billing details as customers often want
            'different account and service code for different services
            Dim typLabelParameter As LANTAVIA.Entities.cls_Param = clsParamVar.GetClass(typConnection, _
                                                                                   "SUBCONTRACTOR_SERVICE_CODE", _
                                                                                   typConsignment._SubContractor.ServiceCodeID, _
                                                                                   False)

            Select Case eBarcodeFormat

                Case LANTAVIA.Enums.enumConsignmentBarcodeFormat.AusPost
                    ' Application Identifier
                    Dim sAPI As String = "01"
                    ' Data Title
                    Dim sDAT As String = "9"
                    ' Merchant Location
                    Dim sMerLoc As String = "9312650"

                    ' OFFSET
                    Dim sOffset As String = "99999"


                    'DataDef is always 8
                    Dim sDataDef As String = "8"

                    'Avail - use this to store the 2D vs 1 d barcode
                    Dim sAvail As String = ""

                    ' TargetAI
                    Dim sAI As String = "91"

                    'Article number
                    Dim sMerchantLoc As String = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_MERCHANT_LOCATION", "NumField2 = " & typConsignment.SubcontractorID & " AND NumField1 = " & typConsignment.PickupDepotID, LANTAVIA.Enums.ReturnTypes.TextField1)

                    ' PadLeft only pads. A consignment number longer than 7 digits widens the
                    ' article number and shifts every later field.
                    Dim sConsignmentNumber As String = typConsignment.Consignment_Number.ToString.PadLeft(7, "0")
                    Dim sItemNumber As String = typCNItemLine.ItemNo.ToString.PadLeft(2, "0")
                    Dim sServiceCode As String = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_SERVICE_CODE", LANTAVIA.Enums.ReturnTypes.ID, typConsignment._SubContractor.ServiceCodeID, LANTAVIA.Enums.ReturnTypes.Code, False, False).PadLeft(5, "0")
                    Dim sOptionCode As String = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_SERVICE_CODE", LANTAVIA.Enums.ReturnTypes.ID, typConsignment._SubContractor.ServiceCodeID, LANTAVIA.Enums.ReturnTypes.ID, False, False).PadLeft(2, "0")
                    Dim sExtra1 As String = "0"

                    ' OCR Format Verifier
                    Dim sOCR As String = GetSSCCCheckDigit(ReplaceAlpha(sMerchantLoc & sConsignmentNumber & sItemNumber & sServiceCode & sOptionCode & sExtra1, typConnection), typConnection)

                    'Post code
                    Dim sC1 As String = "420"

                    'Addressed to post code
                    Dim sPostCode As String = typConsignment.ReceiverAddress.Postcode.PadLeft(4, "0")

                    'constant
                    Dim sC2 As String = "8008"

                    'Date time field
                    Dim sDateTime As String = Format(Now(), "yyMMddHHmmss")

                    ' AUSPOST BARCODE

                    sArticleNumber = sMerchantLoc & sConsignmentNumber & sItemNumber & sServiceCode & sOptionCode & sExtra1 & sOCR

                    sbBarcode.Append(sAPI)
                    sbBarcode.Append(sDAT)
                    sbBarcode.Append(sMerLoc)
                    sbBarcode.Append(sOffset)
                    sbBarcode.Append(sDataDef)
                    sbBarcode.Append(sAI)
                    sbBarcode.Append(sMerchantLoc)
                    sbBarcode.Append(sConsignmentNumber)
                    sbBarcode.Append(sItemNumber)
                    sbBarcode.Append(sServiceCode)
                    sbBarcode.Append(sOptionCode)
                    sbBarcode.Append(sExtra1)
                    sbBarcode.Append(sOCR)

                    ' "#" separates the article data, the destination postcode segment and the
                    ' date-time segment within sBarcode2D.
                    sbBarcode.Append("#")

                    'Destination  2 D
                    sbBarcode.Append(sC1)
                    sbBarcode.Append(sPostCode)

                    sbBarcode.Append("#")

                    'The 2D barcode
                    sbBarcode.Append(sC2)
                    sbBarcode.Append(sDateTime)

                    'Save the data
                    sBarcode2D = sbBarcode.ToString

                    'Now return the sbBarcode to 1 D
                    sAvail = "F1" & sAPI & sDAT & sMerLoc & sOffset & sDataDef & sAI & sMerchantLoc & sConsignmentNumber & sItemNumber & sServiceCode & sOptionCode & sExtra1 & sOCR
                    ' This sets the item line's image on every call, as a side effect.
                    typCNItemLine.BarcodeImage = clsBarCode.GetAusPostBarcodeImage(sAvail, typConnection)

                    Return sAvail

                Case LANTAVIA.Enums.enumConsignmentBarcodeFormat.IPEC

                    Dim sTrackId As String = "T"
                    Dim sPostCode As String = typConsignment.ReceiverAddress.Postcode.PadLeft(4, "0")
                    Dim sServiceCode As String = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_SERVICE_CODE", LANTAVIA.Enums.ReturnTypes.ID, typConsignment._SubContractor.ServiceCodeID, LANTAVIA.Enums.ReturnTypes.ID, False, False).PadLeft(2, "0")
                    Dim sCustomerId As String = typConsignment._SubContractor._CustomerIdentifier.PadRight(4, "0")


                    Dim sConsignmentNumber As String = typConsignment.Consignment_Number.ToString.PadLeft(6, "0")
                    Dim sItem As String = iItem.ToString.PadLeft(3, "0")
                    Dim sOcr As String = GetIPECCheckDigit(sTrackId & sPostCode & sServiceCode & sCustomerId & sConsignmentNumber & sItem, typConnection)

                    sArticleNumber = sCustomerId & sConsignmentNumber & sItem

                    ' Without overflow this is 21 characters: 1 + 4 + 2 + 4 + 6 + 3 + 1. The
                    ' article number leaves out the track id, postcode, service code and check
                    ' digit.
                    GenerateBarcode = sTrackId & sPostCode & sServiceCode & sCustomerId & sConsignmentNumber & sItem & sOcr


                    ' sBarcode2D is not set for IPEC, so the caller keeps whatever it passed in.
                    Exit Function

                Case LANTAVIA.Enums.enumConsignmentBarcodeFormat.Toll
                    Dim sbResult As New StringBuilder

                    Dim sFirstLabel As String = typLabelParameter.TextField1
                    Dim sSortCode As String = typLabelParameter.TextField2

                    Dim sPostCode As String = typConsignment.ReceiverAddress.Postcode.PadLeft(4, "0")
                    Dim sCustomerId As String = typConsignment._SubContractor._CustomerIdentifier.PadRight(6, "0")
                    Dim sConsignmentNumber As String = typConsignment.Consignment_Number.ToString.PadLeft(7, "0")
                    Dim sItem As String = iItem.ToString.PadLeft(3, "0")

                    Dim typSSCCLabelParam As LANTAVIA.Entities.cls_Param = clsSSCCLabel.GetSCCTollLabelParameter(typConsignment.SubcontractorID, typConsignment.DebtorID, typConnection)
                    ' Without this parameter sArticleNumber keeps the value the caller passed in,
                    ' and that value is what gets printed.
                    If Not typSSCCLabelParam Is Nothing Then
                        ' NumField3 is zero-padded to nine digits, so 42 gives "000000042". The
                        ' SSCC check digit is then appended.
                        sArticleNumber = String.Format("{0}{1:000000000}", typSSCCLabelParam.TextField1, typSSCCLabelParam.NumField3)

                        Dim sOcr As String = GetSSCCCheckDigit(sArticleNumber, typConnection)
                        sArticleNumber = String.Format("{0}{1}", sArticleNumber, sOcr)
                    End If

                    sbResult.Append(sArticleNumber)

                    'The 2 D barcode
                    'Museum Label Initials. 
                    'Post code (4 digits).
                    'Article Number (14 digits). Should be the same as Human Readable Barcode.
                    'Receiver Name (40 digits).
                    'Street Line 1 (30 digits).
                    'Street Line 2 (30 digits).
                    'Suburb (30 digits). Should be the same as DEPOT TO.
                    'Postcode (6 digits).
                    'Customer Account Number (me) (10 digits).
                    'Consignment Type (1 digit). Uses Post Code (4 digits). ‘S’ standard (DEPOT TO), ‘P’ new Post Code, ‘R’ re-Delivery.
                    'Weight (6 digits). Max 1000kg (i.e. 10,000 in barcode)
                    'Office Identifier (2 digits).
                    'CEP – Can Extended Postage (1 digit).
                    'RAD – Restricted Article Delivery (1 digit).
                    'SA – Signature Articles (1 digit).
                    'Filler (24 digits – blank spaces).

                    sbBarcode.Append(sbResult.ToString.PadRight(32))
                    sbBarcode.Append(sFirstLabel.PadRight(2))
                    sbBarcode.Append(Left(ReplaceNonAlphaNumericChars(typConsignment.ReceiverName.ToUpper, typConnection), 40).PadRight(40))

                    Dim sAddress() As String = GetIPECAddressLines(typConsignment.ReceiverAddress.Address, typConnection)

                    sbBarcode.Append(Left(sAddress(0), 30).PadRight(30))
                    sbBarcode.Append(Left(sAddress(1), 30).PadRight(30))

                    sbBarcode.Append(Left(typConsignment.ReceiverAddress.Suburb.ToUpper, 30).PadRight(30))
                    sbBarcode.Append(typConsignment.ReceiverAddress.Postcode.PadRight(6))
                    ' The account number comes from the charge-account parameter chosen by the
                    ' customer order's SubcontractorCalcAccountID.
                    sbBarcode.Append(typTransitSSCCPArameter.TextField1.ToString.PadRight(10))
                    sbBarcode.Append("S")
                    ' Weight is sent in tenths, so 12 gives "000120".
                    sbBarcode.Append((typCNItemLine.Weight * 10).ToString.PadLeft(6, "0"))
                    sbBarcode.Append(typTransitSSCCPArameter.TextField3.PadRight(2))

                    'So nneed to create a CEP if a queesion mark - so no need to do this now
                    sbBarcode.Append("N")
                    'RADs - will not be allowed for now
                    sbBarcode.Append("N")
                    ' Signature articles flag, always N.
                    sbBarcode.Append("N")
                    sbBarcode.Append("   ")

                    sBarcode2D = sbBarcode.ToString

                    Return sbResult.ToString


                Case LANTAVIA.Enums.enumConsignmentBarcodeFormat.TNT
                    ' TNT returns an empty string and leaves both ByRef outputs unchanged.
                    GenerateBarcode = ""

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Private subs and functions"

    ''' <summary>
    ''' Splits a free-text address into two upper-case label lines of about 30 characters each.
    ''' </summary>
    Private Shared Function GetIPECAddressLines(ByVal sAddress As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String()
        ' The array is created before the Try, so callers always get two elements, even after an
        ' error.
        Dim asAddress(1) As String

        Try
            'Populate the result

            asAddress(0) = "" : asAddress(1) = ""

            ' Every piece still has CR and LF stripped below, so no leftover part of a line break
            ' reaches the label.
            Dim sAddressLines As String() = sAddress.ToString.Split(vbNewLine)
            If sAddressLines.Length = 0 Then
                ReDim sAddressLines(0)
            End If

            asAddress(0) = Left(sAddressLines(0), 30).Replace(vbCr, "").Replace(vbLf, "").Trim

            If sAddressLines(0).Length > 30 Then
                asAddress(1) = Mid(sAddressLines(0), 31).Replace(vbCr, "").Replace(vbLf, "").Trim
            End If

            If sAddressLines.Length > 1 Then
                If asAddress(1).Length < 30 Then
                    Dim iCount As Integer = 1
                    While asAddress(1).Length < 30
                        If asAddress(1) <> "" Then
                            asAddress(1) &= " "
                        End If
                        asAddress(1) &= Left(sAddressLines(iCount), 30).Replace(vbCr, "").Replace(vbLf, "").Trim

                        iCount += 1
                        If sAddressLines.Length = iCount Then Exit While
                    End While
                End If
            End If

            asAddress(0) = ReplaceNonAlphaNumericChars(asAddress(0).ToUpper, typConnection)
            asAddress(1) = ReplaceNonAlphaNumericChars(asAddress(1).ToUpper, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'return the result
        Return asAddress
    End Function

    ''' <summary>
    ''' Expects upper-case input and returns a string of the same length.
    ''' </summary>
    Private Shared Function ReplaceNonAlphaNumericChars(ByVal sInput As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sResult As String = ""

        Try
            sResult = sInput
            ' Every replacement swaps one character for one character, so the length never changes
            ' and the loop bound taken at the start stays valid. Each Replace changes all copies
            ' of that character at once, later ones included.
            For i As Integer = 0 To sResult.Length - 1
                'if character at i is in areas 0-9, A-Z, Space, $, %, *, +, -, ., /, : then do nothing, else replace with *
                Select Case Asc(sResult.Chars(i))
                    ' Only 0-9, upper-case A-Z, space and $ % * + - . / : pass through. Lower-case
                    ' letters fall to Case Else and become "*", which is why callers upper-case
                    ' first.
                    Case 48 To 57, 65 To 90, 32, 36 '0-9, A-Z, space, $
                        'Do Nothing
                    Case 37, 42 '%, *
                        'Do Nothing
                    Case 43, 45 '+, -
                        'Do Nothing
                    Case 46, 47, 58 '. / :
                        'Do Nothing
                    Case 44 ', - so replace with a space
                        sResult = sResult.Replace(",", " ")
                    Case 38 '& replace with +
                        sResult = sResult.Replace("&", "+")
                    Case 33 '! replace with .
                        sResult = sResult.Replace("!", ".")
                    Case 95 '_ replace with -
                        sResult = sResult.Replace("_", "-")
                    Case 61 '= replace with a -
                        sResult = sResult.Replace("=", "-")
                    Case 59 '; replace with a space
                        sResult = sResult.Replace(";", " ")
                    Case 92 ' \ replace with a space
                        sResult = sResult.Replace("\", " ")
                    Case Else
                        sResult = sResult.Replace(sResult.Chars(i), "*")
                End Select
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Mod 10 check digit with alternating 3/1 weights over the digits of sBarCode.
    ''' </summary>
    Private Shared Function GetSSCCCheckDigit(sBarCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer

        GetSSCCCheckDigit = 0

        Try
            Dim iWeight As Integer = 3
            Dim lSum As Long = 0
            Dim sDigit As String = ""
            Dim iCheckDigit As Integer

            ' Weights run 3, 1, 3, ... from the rightmost digit. For "12" the sum is 2*3 + 1*1 =
            ' 7, so the check digit is 3. Val turns a non-digit into 0, so letters must be
            ' converted before calling.
            For i As Integer = sBarCode.Length To 1 Step -1
                sDigit = Mid(sBarCode, i, 1)
                lSum += Val(sDigit) * iWeight
                iWeight = 4 - iWeight
            Next

            'Now divide by 10
            iCheckDigit = lSum Mod 10

            ' A sum ending in 0 leaves the check digit at 0 instead of 10. Any exception also
            ' yields 0.
            If iCheckDigit <> 0 Then
                GetSSCCCheckDigit = 10 - iCheckDigit
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Shared Function GetIPECCheckDigit(ByVal sBarcode As String, typconnection As LANTAVIA.Interfaces.IConnectionVars) As Integer

        GetIPECCheckDigit = 0

        Try
            Dim iCheckDigit As Integer
            Dim iWeight As Integer, iValue As Integer, iDigitSum As Integer
            iCheckDigit = 0 : iDigitSum = 0 : iWeight = 3 : iValue = 0

            ' Weights run 3, 1, 3, ... from the rightmost character, as in GetSSCCCheckDigit. For
            ' "T1" the sum is 1*3 + 9*1 = 12, its last digit is 2, so the check digit is 8.
            For i As Integer = sBarcode.Length - 1 To 0 Step -1
                Dim CurrentChar As Char = sBarcode.Chars(i)
                If IsNumeric(CurrentChar.ToString) Then
                    iValue = Asc(CurrentChar.ToString) - 48
                Else
                    'If it's not numeric, just use the character position in the alphabet
                    If Not IsNumeric(CurrentChar.ToString) Then
                        ' Letters count by position from A = 0 and are reduced mod 10 below, so
                        ' "T" (84 - 65 = 19) counts as 9.
                        iValue = Asc(CurrentChar.ToString) - 65
                    End If
                End If
                'Multiply the value by it's postion and sum... ie value * 3 or value * 1, alternatively value is rotated 3 / 1
                iValue = iValue Mod 10
                iDigitSum += (iValue * iWeight)
                If iWeight = 3 Then
                    ' 3(3)2(1)1(3)
                    iWeight = 1
                Else
                    iWeight = 3
                End If
            Next

            'The check is the ten's compliment of the last digit

            'The value of the last character in decimal.
            iCheckDigit = Asc(CStr(CInt(Val(Microsoft.VisualBasic.Right(iDigitSum.ToString, 1))))) - 48

            'The awkward ten's compliment mod operation
            GetIPECCheckDigit = 10 - iCheckDigit

            'Convert a ten result to zero
            If GetIPECCheckDigit = 10 Then GetIPECCheckDigit = 0

        Catch ex As Exception
            typconnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Maps a string to digits only, so GetSSCCCheckDigit can weight every position.
    ''' </summary>
    Private Shared Function ReplaceAlpha(sBarcode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try

            Dim sbBuild As New System.Text.StringBuilder

            'Loop through each character in the original barcode and 
            'determine if it's an alphabetic.  Just concatenate all numeric
            'characters to the end result            
            For Each c In sBarcode.ToCharArray()
                If Asc(c) >= Asc("0") And Asc(c) <= Asc("9") Then
                    sbBuild.Append(c.ToString)
                    'Otherwise we need to do the weighting factor stuff
                Else
                    ' A non-digit becomes the second digit of its character code, so "A" (65)
                    ' gives "5" and "Z" (90) gives "0". A character with a one-digit code adds
                    ' nothing, so the result can be shorter than the input.
                    sbBuild.Append(Mid(Asc(c).ToString, 2, 1))
                End If
            Next

            'Return just the numbers as a string
            Return sbBuild.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
