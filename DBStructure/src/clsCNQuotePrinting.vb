' Builds a consignment quote as markup text and shows it in a print preview, or prints it through
' the shared forms report instead. Print fetches a template and a DataSet for the quote. It fills
' the company and header fields, twelve line slots and nine extra-charge slots by plain string
' replacement of %...% tokens. It then numbers the quote pages, appends the terms and conditions
' pages and passes the page array to the preview. Text values are HTML-encoded, while numbers,
' currency and dates go through the connection's formatting processor, and any exception goes to
' the connection's error handler instead of being thrown.
Option Explicit On 

Imports LANTAVIA.Interfaces
Imports Print_Preview

Public Class clsCNQuotePrinting

    Private _dtsPrintingFormat as DataSet


    ''' <summary>
    ''' Prints the quote through the forms report item for consignment quotes, passing the ID both
    ''' as the ConsignmentID criterion and as a legacy argument; the inner Finally disposes the form
    ''' object even when Print throws, and the outer Catch hands any error to the error handler so
    ''' nothing reaches the caller.
    ''' </summary>
    Public Shared Sub PrintQuote(ByVal lConsignmentID As Long, typConnection As IConnectionVars)
        Try

            Dim frmLANTAVIAForms As New clsLANTAVIAForms(typConnection, LANTAVIA.Enums.enumLANTAVIAFormsReportItem.rptTMSConsignmentQuote)
            Try
                frmLANTAVIAForms.Criteria("ConsignmentID") = lConsignmentID
                frmLANTAVIAForms.SetLegacyArguments(lConsignmentID)
                frmLANTAVIAForms.Print()
            Finally
                frmLANTAVIAForms.Dispose()
            End Try


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the preview call completes; an early exit from data loading, a
    ''' missing table or row, or any conversion error leaves the result False.
    ''' </summary>
    Public Shared Function Print(ByVal lConsignmentID As Long, typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim tmpPrinting As New Print_Preview.PrintPreview(False)

            Dim sPrintFormat() As String
            Dim dtsPrintData As New DataSet
            Dim dtrPrintDatarow As DataRow
            Dim sStartReportformat As String = ""
            Dim hSSubstitutionParameters As New Hashtable()
            Dim hSPrintSettings As New Hashtable()
            Dim sCompleteReportItem As String = ""
            Dim iItemNo As Integer
            Dim dQty As Decimal = 0
            Dim dLineTotal As Decimal = 0

            ' Starts with an empty page array; each page is appended by growing it one slot with
            ' ReDim Preserve.
            ReDim sPrintFormat(-1)

            ' The quote ID is passed to the data loader as the value for the %cnquoteid%
            ' substitution token.
            hSSubstitutionParameters.Item("%cnquoteid%") = lConsignmentID

            ' When the loader reports failure the function leaves at once, returning False without
            ' any preview.
            If clsPrinting.GetPrintingData("ConsignmentQuote", dtsPrintData, sStartReportformat, hSPrintSettings, typConnection, hSSubstitutionParameters, 0) = False Then
                Exit Function
            End If

            ' If no DataSet comes back, the quote page is skipped and only the terms pages below
            ' reach the preview.
            If Not IsNothing(dtsPrintData) = True Then
                With dtsPrintData
                    If Not .Tables.Count > 0 = True Then
                        Exit Function
                    Else
                        sCompleteReportItem = sStartReportformat

                        With .Tables("CompanyInfo")
                            ' Company values are read from row 0 only, so an empty CompanyInfo
                            ' table throws and ends in the error handler.
                            sCompleteReportItem = sCompleteReportItem.Replace("%CompanyInfo.CompanyInformation%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("CompanyInformation").ToString))
                            sCompleteReportItem = sCompleteReportItem.Replace("%CompanyInfo.ABN%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Company_ABN").ToString))
                        End With

                        Dim drCNLinesTotal As DataTable
                        drCNLinesTotal = .Tables("LinesTotal")

                        ' Val reads the leading number of the text, so an empty or DBNull value
                        ' gives 0 and "12.5" gives 12.5 before formatting.
                        sCompleteReportItem = sCompleteReportItem.Replace("%LinesTotal.TotalWeight%", typConnection.mlpProcessor.FormatNumber(Val(drCNLinesTotal.Rows(0).Item("TotalWeight").ToString), "Decimal"))
                        sCompleteReportItem = sCompleteReportItem.Replace("%LinesTotal.TotalCubic%", typConnection.mlpProcessor.FormatNumber(Val(drCNLinesTotal.Rows(0).Item("TotalCubic").ToString), "Decimal"))
                        drCNLinesTotal = Nothing

                        ' The first table holds one row per quote line, and its first row also
                        ' supplies the header fields below.
                        Dim dtCN As DataTable = dtsPrintData.Tables(0)

                        If dtCN.Rows.Count > 0 = True Then
                            sCompleteReportItem = sCompleteReportItem.Replace("%Consignment_Number%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(0).Item("Consignment_Number").ToString))
                            ' CDate needs a real date here; a null date throws and sends the whole
                            ' print to the error handler.
                            sCompleteReportItem = sCompleteReportItem.Replace("%Consignment_Date%", typConnection.mlpProcessor.FormatDate(CDate(dtCN.Rows(0).Item("Consignment_Date")), "Date_Short"))
                            ' A failure reading the reference is ignored, leaving the
                            ' %Consignment_Reference% token in the page unchanged.
                            Try
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment_Reference%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(0).Item("Consignment_Reference").ToString))
                            Catch Exc As Exception
                            End Try
                            sCompleteReportItem = sCompleteReportItem.Replace("%HeaderChargeTo%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(0).Item("HeaderChargeTo").ToString))
                            sCompleteReportItem = sCompleteReportItem.Replace("%Instructions%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(0).Item("Instructions").ToString))
                            sCompleteReportItem = sCompleteReportItem.Replace("%HeaderSender%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(0).Item("HeaderSender").ToString))
                            sCompleteReportItem = sCompleteReportItem.Replace("%HeaderReceiver%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(0).Item("HeaderReceiver").ToString))
                            sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.SalesmanName%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(0).Item("SalesmanName").ToString))
                            sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.SubTotal%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(0).Item("Subtotal").ToString), "Currency"))
                            sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.ExtraCharges%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(0).Item("ExtraCharges").ToString), "Currency"))
                            sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Tax%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(0).Item("Tax").ToString), "Currency"))
                            sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Total%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(0).Item("Total").ToString), "Currency"))
                        End If

                        ' The template has twelve fixed line slots numbered 1 to 12; rows beyond
                        ' the twelfth are not printed, and slots with no row are blanked so no raw
                        ' token shows. With three rows, slots 1 to 3 are filled and slots 4 to 12
                        ' become empty.
                        For iCounter As Integer = 0 To 11
                            iItemNo = iCounter + 1
                            If iCounter > dtCN.Rows.Count - 1 = True Then

                                sCompleteReportItem = sCompleteReportItem.Replace("%Reference" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Items" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Pallets" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Commodity" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Description" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Weight" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Height" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Width" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Length" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Cubic" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Price" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.LineTotal" & iItemNo & "%", "")

                            Else

                                sCompleteReportItem = sCompleteReportItem.Replace("%Reference" & iItemNo & "%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(iCounter).Item("Reference").ToString))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Items" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(iCounter).Item("Items").ToString), "Decimal"))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Pallets" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(iCounter).Item("Pallets").ToString), "Decimal"))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Commodity" & iItemNo & "%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(iCounter).Item("CommodityCode").ToString))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Description" & iItemNo & "%", System.Web.HttpUtility.HtmlEncode(dtCN.Rows(iCounter).Item("Description").ToString))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Weight" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(iCounter).Item("Weight").ToString), "Decimal"))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Height" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(iCounter).Item("Height").ToString), "Decimal"))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Width" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(iCounter).Item("Width").ToString), "Decimal"))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Length" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(iCounter).Item("Length").ToString), "Decimal"))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Cubic" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(iCounter).Item("Cubic").ToString), "Decimal"))
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.LineTotal" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dtCN.Rows(iCounter).Item("LineTotal").ToString), "Currency"))
                                ' Unit price is the line total divided by the item count, rounded
                                ' to two places: a total of 100 over 3 items gives 33.33. With
                                ' zero items the line total itself is shown, and any conversion
                                ' failure shows 0.
                                Try
                                    dQty = CDec(dtCN.Rows(iCounter).Item("Items").ToString())
                                    dLineTotal = CDec(dtCN.Rows(iCounter).Item("LineTotal").ToString())
                                    If dQty <> 0 Then
                                        dLineTotal = dLineTotal / dQty
                                    End If

                                    dLineTotal = Math.Round(dLineTotal, 2)
                                Catch exc As Exception
                                    dLineTotal = 0
                                End Try
                                ' The computed price goes back through text and Val so it is
                                ' formatted the same way as the other currency fields.
                                sCompleteReportItem = sCompleteReportItem.Replace("%Consignment.Price" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(dLineTotal.ToString()), "Currency"))

                            End If
                        Next iCounter

                        dtCN = Nothing

                        ' Extra charges get nine fixed slots, filled and blanked the same way as
                        ' the line slots.
                        Dim drTotals As DataTable = dtsPrintData.Tables("ExtraCharges")
                        For iCounter As Integer = 0 To 8
                            iItemNo = iCounter + 1
                            If iCounter > drTotals.Rows.Count - 1 = True Then
                                sCompleteReportItem = sCompleteReportItem.Replace("%ExtraCharges.Description" & iItemNo & "%", "")
                                sCompleteReportItem = sCompleteReportItem.Replace("%ExtraCharges.Total" & iItemNo & "%", "")
                            Else
                                sCompleteReportItem = sCompleteReportItem.Replace("%ExtraCharges.Description" & iItemNo & "%", System.Web.HttpUtility.HtmlEncode(drTotals.Rows(iCounter).Item("Description").ToString))
                                sCompleteReportItem = sCompleteReportItem.Replace("%ExtraCharges.Total" & iItemNo & "%", typConnection.mlpProcessor.FormatNumber(Val(drTotals.Rows(iCounter).Item("Total").ToString), "Currency"))

                            End If
                        Next iCounter

                        drTotals = Nothing

                        ' The finished quote becomes the next page of the array.
                        ReDim Preserve sPrintFormat(sPrintFormat.Length)
                        sPrintFormat(sPrintFormat.Length - 1) = sCompleteReportItem
                    End If

                End With
            End If

            ' Page numbers are set before the terms pages are added, so %PageNo% counts only quote
            ' pages; with the single quote page it reads "1 / 1".
            For intCounter As Integer = 0 To sPrintFormat.Length - 1
                sPrintFormat(intCounter) = sPrintFormat(intCounter).Replace("%PageNo%", intCounter + 1 & " / " & sPrintFormat.Length)
            Next

            ' Terms pages are appended after numbering, so any page token they contain is left as
            ' is.
            Dim sTermsPages() As String = clsTermsAndConditions.TermsAndConditionsPrintingPages(typConnection)

            For iCounter As Integer = 0 To sTermsPages.Length - 1
                ReDim Preserve sPrintFormat(sPrintFormat.Length)
                sPrintFormat(sPrintFormat.Length - 1) = sTermsPages(iCounter)
            Next iCounter

            ' Only super users get the preview in editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                tmpPrinting.EditingMode = True
            End If

            ' The print settings collected by the data loader travel with the pages into the
            ' preview.
            tmpPrinting.PrintPreview(sPrintFormat, typConnection.chlHandler.ApplicationObject, hSPrintSettings, Nothing)
            bReturn = True
        Catch ex As Exception
            ' Errors are reported as critical, and the function then returns the False it started
            ' with.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

End Class
