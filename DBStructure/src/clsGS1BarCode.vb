Public Class clsGS1Barcode
    ''' <summary>
    ''' Sorts the parts of a GS1-Barcode. Returns the populated cls_GS1_Barcode object with split infos.
    ''' </summary>
    ''' <param name="sBarcode"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>sBarcode will be altered in the function</remarks>
    Public Shared Function GetGS1BarcodeParts(sBarcode As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_GS1Barcode
        '==================================================================================================================
        ' Description: Reads the parts of the GS1-Barcode. The definitions are stored in the CLIENT_PREFERENCE.GS1_PREFIX
        ' - must start with a known PREFIX (which is 2 or 3 chars long)
        ' - then the DATA_TYPE must match the expected format
        ' - if everything matches, the defined field will be used to get the currently read data
        ' - sBarcode will become smaller and smaller as the code progresses
        '==================================================================================================================

        Dim typGS1Barcode As New LANTAVIA.Entities.cls_GS1Barcode
        Dim lGS1Prefix As Long
        Dim dataType As Long
        Dim lantaviaField As Long
        Dim length As Integer
        Dim hasDecimalSeparator As LANTAVIA.Enums.YesNoType
        Dim sPrefix As String
        Dim dtmBarcode As DateTime
        Dim sValue As String = ""

        Try

            ' Each pass consumes one prefix and its data from the front of sBarcode. sBarcode is
            ' passed ByVal, so the caller's string is never shortened.
            Do While sBarcode <> ""

                ' The 2-character prefix is tried first. A configured 2-character code therefore
                ' wins over any 3-character code that starts with the same two characters.
                sPrefix = Left(sBarcode, 2)
                lGS1Prefix = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", LANTAVIA.Enums.ReturnTypes.Code, sPrefix, LANTAVIA.Enums.ReturnTypes.NumField4, False, False))
                If lGS1Prefix = 0 Then
                    sPrefix = Left(sBarcode, 3)
                    lGS1Prefix = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", LANTAVIA.Enums.ReturnTypes.Code, sPrefix, LANTAVIA.Enums.ReturnTypes.NumField4, False, False))
                End If
                ' Val gives 0 for an unknown prefix. Parsing stops there, and any remaining text
                ' is ignored.
                If lGS1Prefix = 0 Then Exit Do

                dataType = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", LANTAVIA.Enums.ReturnTypes.NumField4, lGS1Prefix, LANTAVIA.Enums.ReturnTypes.NumField2, False, False))
                length = clsParamVar.GetValue(typConnection, "GS1_PREFIX", LANTAVIA.Enums.ReturnTypes.NumField4, lGS1Prefix, LANTAVIA.Enums.ReturnTypes.NumField3, False, False)
                hasDecimalSeparator = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", LANTAVIA.Enums.ReturnTypes.NumField4, lGS1Prefix, LANTAVIA.Enums.ReturnTypes.NumField6, False, False))
                Select Case clsParamVar.GetEnum(typConnection, "DATA_TYPE", dataType, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                    Case enumDataType.Date
                        ' A configured length of 6 means yyMMdd; any other length is read as
                        ' yyyyMMdd. Text that does not parse as a date throws, the handler reports
                        ' it, and the fields read so far are returned.
                        If length = 6 Then
                            dtmBarcode = Date.ParseExact(Mid(sBarcode, sPrefix.Length + 1, length), "yyMMdd", System.Globalization.CultureInfo.CurrentCulture)
                        Else
                            dtmBarcode = Date.ParseExact(Mid(sBarcode, sPrefix.Length + 1, length), "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture)
                        End If
                        ' Text shorter than the prefix plus the configured length makes Substring
                        ' throw, with the same partial result as above.
                        sBarcode = sBarcode.Substring(sPrefix.Length + length)
                    Case enumDataType.Number
                        If hasDecimalSeparator = LANTAVIA.Enums.YesNoType.YesValue Then
                            Dim decNumericValue As Decimal = Val(Mid(sBarcode, sPrefix.Length + 1, length))
                            sValue = decNumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        Else
                            sValue = Mid(sBarcode, sPrefix.Length + 1, length)
                        End If
                        sBarcode = Mid(sBarcode, sPrefix.Length + length + 1)
                    Case enumDataType.String
                        If hasDecimalSeparator = LANTAVIA.Enums.YesNoType.YesValue Then
                            ' When the flag is Yes, the string has the fixed configured length.
                            ' Otherwise it runs up to the next ESC character or to the end.
                            sValue = sBarcode.Substring(sPrefix.Length, length)
                            sBarcode = sBarcode.Substring(sPrefix.Length + length)
                        Else
                            Dim sVar As String() = sBarcode.Substring(sPrefix.Length).Split(ChrW(27))
                            sValue = ""
                            If sVar.Length > 0 Then
                                sValue = sVar(0)
                                sBarcode = sBarcode.Substring(Math.Min(sBarcode.Length, sPrefix.Length + sVar(0).Length + 1))
                            Else
                                sBarcode = ""
                            End If
                        End If
                End Select

                ' sValue and dtmBarcode carry over between passes. Each prefix's LANTAVIA field must
                ' therefore match its data type, or a value from an earlier prefix is stored.
                lantaviaField = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", LANTAVIA.Enums.ReturnTypes.NumField4, lGS1Prefix, LANTAVIA.Enums.ReturnTypes.NumField5, False, False))
                Select Case clsParamVar.GetEnum(typConnection, "LANTAVIA_FIELD", lantaviaField, LANTAVIA.Enums.ReturnTypes.NumField1, False)
                    Case eLANTAVIAField.ProductCode
                        typGS1Barcode.ProductCode = sValue
                        typGS1Barcode.HasProductCode = True
                    Case eLANTAVIAField.SerialBatch
                        typGS1Barcode.SerialBatch = sValue
                        typGS1Barcode.HasAnySerialBatchInfo = True
                    Case eLANTAVIAField.UseByDate
                        typGS1Barcode.UseByDate = dtmBarcode
                        typGS1Barcode.HasAnySerialBatchInfo = True
                    ' The pallet and product-barcode fields set no Has flag. A barcode that yields
                    ' only these is therefore handled as non-GS1 by GetBarcodeParts.
                    Case eLANTAVIAField.PalletBarcode
                        typGS1Barcode.PalletBarcode = sValue
                    Case eLANTAVIAField.ProductBarcode
                        typGS1Barcode.ProductBarcode = sValue
                    Case eLANTAVIAField.MfgDate
                        typGS1Barcode.MfgDate = dtmBarcode
                        typGS1Barcode.HasAnySerialBatchInfo = True
                End Select

            Loop

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typGS1Barcode
    End Function


    ''' <summary>
    '''  Returns the populated cls_GS1Barcode object with split infos, even if it is not a GS1-Barcode.
    '''  Any Non-GS1-Barcode will later be assigned to the ProductBarcode and ProductCode.
    ''' </summary>
    ''' <param name="sBarcode"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBarcodeParts(ByVal sBarcode As String, _
                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_GS1Barcode
        ' None-GS1-Codes are assigned to product code and barcode.
        Dim typGS1Barcode As New LANTAVIA.Entities.cls_GS1Barcode

        Try
            typGS1Barcode = GetGS1BarcodeParts(sBarcode, typConnection)
            ' The fallback applies only when no product code and no batch, serial or date was
            ' parsed. sBarcode is still the full input here, so ProductBarcode and ProductCode
            ' both receive the whole string. An empty input returns the object unchanged.
            If Not typGS1Barcode.HasProductCode And Not typGS1Barcode.HasAnySerialBatchInfo _
            AndAlso sBarcode <> String.Empty Then
                typGS1Barcode.ProductBarcode = sBarcode
                typGS1Barcode.ProductCode = sBarcode
                typGS1Barcode.HasProductCode = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typGS1Barcode

    End Function


End Class
