' Writes a creditor invoice export to a CSV file on a configured path.
' GetCreditorInvoiceIDforExport reads naming and path settings from the CREDITOR_INVOICE_EXPORT
' parameter group. It loads the export header to choose the file name, then asks GetSampleFile for
' the CSV text. GetSampleFile queries the header's invoice distribution lines with their GL
' mappings, works out a GST amount per invoice, and emits one row per non-tax line. When that text
' comes back empty, no file is written.
Imports System.IO
Imports System.Text

Public Class clsCreditorInvoiceExport
    Private Shared _lStatusID As Long
    ''' <summary>
    ''' Builds the target path from the export header and parameters, then writes the text from
    ''' GetSampleFile; any exception is caught here and handed to Err_Handler.
    ''' </summary>
    Public Shared Function GetCreditorInvoiceIDforExport(lCreditorExportHeaderID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim sFullName As String = ""
            Dim sFileName As String = ""
            Dim sSuffix As String = ""
            Dim sPrefix As String = ""
            Dim sSuffix_LocalSub As String = ""
            Dim sPrefix_LocalSub As String = ""
            Dim sDefaultPath As String = ""
            Dim fmsexportheader As New LANTAVIA.Entities.cls_FMS_CreditorInvoiceExportHeader
            ' Both the linehaul pair and the local-sub pair are read up front, so either naming
            ' scheme is ready once the header's invoice type is known.
            sPrefix = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", LANTAVIA.Enums.SearchParam_SortByTypes.Association, "PREFIX_LINEHAUL").TextField1
            sSuffix = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", LANTAVIA.Enums.SearchParam_SortByTypes.Association, "SUFFIX_LINEHAUL").TextField1
            sPrefix_LocalSub = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", LANTAVIA.Enums.SearchParam_SortByTypes.Association, "PREFIX_LOCALSUB").TextField1
            sSuffix_LocalSub = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", LANTAVIA.Enums.SearchParam_SortByTypes.Association, "SUFFIX_LOCALSUB").TextField1
            sDefaultPath = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", LANTAVIA.Enums.SearchParam_SortByTypes.Association, "DEFAULT_EXPORT_PATH").TextField1

            ' Invoice_Type and Export_Number of this header decide the file name below.
            fmsexportheader = clsFMS_CreditorInvoiceExportHeader.GetFMS_CreditorInvoiceExportHeader(lCreditorExportHeaderID, typConnection)

            'Build file name. Filename parameter.
            If fmsexportheader.Invoice_Type = 1 Then
                ' Invoice_Type 1 takes the linehaul prefix and suffix, and every other value takes
                ' the local-sub ones; for example prefix "LH_", export number 42 and suffix "_AP"
                ' give "LH_42_AP.csv".
                sFileName = sPrefix & fmsexportheader.Export_Number & sSuffix & ".csv"
            Else
                sFileName = sPrefix_LocalSub & fmsexportheader.Export_Number & sSuffix_LocalSub & ".csv"
            End If
            'Build full name file. We need the actual path [somewhere in network] then we will add to it the file name
            If sDefaultPath = "" Then
                typConnection.chlHandler.MLMsg_Handler("frmCreditorInvoiceExport_2", MsgBoxStyle.Exclamation, {sFullName}) 'Default path for reporting is empty
                Exit Try
            End If
            ' No separator is inserted between path and name, so the path parameter has to carry
            ' its own trailing backslash, e.g. "D:\Exports\" plus "LH_42_AP.csv".
            sFullName = sDefaultPath & sFileName
            If sFullName = "" Then Exit Try
            ' The full name is passed only so GetSampleFile can show it in its unmapped-GL
            ' warning; an empty result means that warning or an exception was already handled
            ' there, and no file is created.
            Dim sContent As String = GetSampleFile(lCreditorExportHeaderID, sFullName, typConnection)
            If sContent = "" Then Exit Try
            ' Append is False, so an earlier file with the same name is overwritten.
            Using myStreamWriter As New StreamWriter(sFullName, False, Encoding.UTF8)
                myStreamWriter.WriteLine(sContent)
                myStreamWriter.Close()
            End Using
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function
    ''' <summary>
    ''' Builds the CSV text for one export header, with one row for each non-tax distribution
    ''' line. sFileName is used only in the unmapped-GL warning. If an exception is caught, or
    ''' a line has no GL mapping, an empty string is returned.
    ''' </summary>
    Public Shared Function GetSampleFile(lCreditorExportHeaderID As Long, sFileName As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sMsg As String = ""
        Try
            Dim sSQL As String = ""
            Dim sDescriptionReference, sDocType, sInvocieNumber As String
            Dim dvTmp As New DataView
            Dim dGLTaxAmount As Decimal
            Dim sReference As String
            Dim iError As Integer = 0
            Dim sWrongGL As String = ""
            Dim gst As Long
            Dim gst_ID As Long = 0

            ' After this call gst is used as the tax GL account ID: rows whose GL_AccountID equals
            ' it feed the GST column and are not written as rows of their own.
            gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(gst, gst_ID)

            ' These three parameter texts are the same on every row: the document type, the
            ' description and the distribution reference, the last two cut to 30 characters.
            sDescriptionReference = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", LANTAVIA.Enums.SearchParam_SortByTypes.Association, "Desc_Invoice").TextField1
            sDocType = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", LANTAVIA.Enums.SearchParam_SortByTypes.Association, "Doc_Type_Invoice").TextField1
            sReference = typConnection.prmParameters.GetParamClass("CREDITOR_INVOICE_EXPORT", LANTAVIA.Enums.SearchParam_SortByTypes.Association, "DIST_REFERENCE_INVOICE").TextField1


            sSQL = "Declare @TypeID as bigint"
            ' @TypeID is the Param row for mapping type GP; the two mapping joins below accept
            ' only mapping lines whose header has that type, so mappings of other types never fill
            ' Extrend_GL_Loc or Extrend_GL_Acct.
            sSQL += vbCrLf & " Set @TypeID = (Select id from Param where [Param].Param = 'GL_MAPPING_TYPE' and [Param].code = 'GP' )"
            sSQL += vbCrLf & " SELECT"
            'Here we will get Sum of Liablities/tranpsort dist Amount for each line (if the account is tax then we will get just tax line
            sSQL += vbCrLf & " [FMS_CreditorInvoiceExportlines].[HeaderID] AS [HeaderID]"
            sSQL += vbCrLf & ", [FMS_CreditorInvoice].[InvoiceNo] as [InvoiceNo] "
            sSQL += vbCrLf & ", [FMS_CreditorInvoice].[GrossAmount] as [TotalAmount] "
            sSQL += vbCrLf & ", [CI].[GL_AccountID] as [GL_AccountID] "
            sSQL += vbCrLf & ", [CI].[GL_LocationID] as [GL_LocationID] "
            sSQL += vbCrLf & ", [FMS_GL_Account].[GL_AccountNo] as [GL_AccountNo] "
            sSQL += vbCrLf & ", [FMS_GL_Location].[Code] as [GL_Location] "
            sSQL += vbCrLf & ", [FMS_GL_MappingLines].[Extrend_GL_Acct] as [Extrend_GL_Acct] "
            sSQL += vbCrLf & ", [FMS_GL_MappingLines].[Extrend_GL_Loc] as [Extrend_GL_Loc] "
            sSQL += vbCrLf & ", [CI].[Amount] AS [Amount] "
            sSQL += vbCrLf & ", [CIH].[InvoiceDate] as [InvoiceDate]"
            sSQL += vbCrLf & ", [Creditor].[Code] as [CreditorCode]"
            sSQL += vbCrLf & " FROM"
            sSQL += vbCrLf & " [FMS_CreditorInvoiceExportlines]"
            sSQL += vbCrLf & " left join [FMS_CreditorInvoiceExportHeader] on [FMS_CreditorInvoiceExportHeader].[ID] = [FMS_CreditorInvoiceExportlines].[HeaderID]"
            sSQL += vbCrLf & " left join [Param] as [ExportTypeParam] on [ExportTypeParam].[ID] = [FMS_CreditorInvoiceExportHeader].[Export_TypeID]"
            sSQL += vbCrLf & " left join [FMS_CreditorInvoice] on [FMS_CreditorInvoice].[ID] = [FMS_CreditorInvoiceExportlines].[CreditorInvID]"
            sSQL += vbCrLf & " left join [Param] on ([Param].[NumField1] = [FMS_CreditorInvoiceExportHeader].[Invoice_Type] and [Param].[Param] = 'CREDITOR_EXPORT_TYPE')"
            sSQL += vbCrLf & " left join [FMS_CreditorInvoiceDist] as [CI] on [CI].[CreditorInvoiceID] = [FMS_CreditorInvoiceExportlines].[CreditorInvID]"
            sSQL += vbCrLf & " left join [FMS_CreditorInvoice] as [CIH] on [CIH].[ID] = [CI].[CreditorInvoiceID]"
            sSQL += vbCrLf & " LEFT JOIN [Creditor] ON [Creditor].[ID] = [CIH].[CreditorID]"
            sSQL += vbCrLf & " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [CI].[GL_AccountID]"
            sSQL += vbCrLf & " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = [CI].[GL_LocationID]"
            sSQL += vbCrLf & " LEFT JOIN [FMS_GL_MappingLines] ON ([CI].[GL_LocationID] = [FMS_GL_MappingLines].[GL_LocationID] and [CI].[GL_AccountID] = [FMS_GL_MappingLines].[GL_AccountID] and [FMS_GL_MappingLines].[GL_MappingHeaderID] IN (Select [ID] from [FMS_GL_MappingHeader] where [GLMappingTypeID] = @TypeID))"
            sSQL += vbCrLf & " LEFT JOIN [FMS_GL_MappingHeader] ON ([FMS_GL_MappingHeader].[ID] = [FMS_GL_MappingLines].[GL_MappingHeaderID] and [FMS_GL_MappingHeader].[GLMappingTypeID] = @TypeID)"
            sSQL += vbCrLf & "WHERE"
            ' Requiring CI.Amount > 0 drops export lines with no distribution rows, as well as
            ' zero or negative distributions. The header ID is a Long, so it is appended as a
            ' plain number.
            sSQL += vbCrLf & " [CI].[Amount] > 0 and [FMS_CreditorInvoiceExportlines].[HeaderID] = " & lCreditorExportHeaderID
            ' Sorting by invoice number keeps each invoice's rows together, which the loop below
            ' relies on when it detects a change of InvoiceNo.
            sSQL += vbCrLf & " order by [FMS_CreditorInvoice].[InvoiceNo],[FMS_CreditorInvoiceExportlines].[ID]"
            dvTmp = typConnection.dbcConnector.GetDataView(sSQL)

            ' The header has ten columns; each data row appends the same ten fields in this order.
            sMsg += "Doc Type,Doc Date,Description,Contractor ID,Doc No.,Invoice Amount,GST Amount,Dist Acct,Dist Amount,Dist Reference" & vbCrLf

            With dvTmp
                For i As Integer = 0 To .Count - 1

                    ' On the first row and whenever InvoiceNo changes, the whole view is scanned
                    ' for that invoice's tax row, and dGLTaxAmount holds its absolute amount for
                    ' all following rows of the same invoice. Example: invoice A with a freight
                    ' line of 100 and a tax line of 10 yields one row with GST Amount 10 and Dist
                    ' Amount 100. If an invoice has several tax rows the last one in the view
                    ' wins; with none it stays 0.
                    If i = 0 Then
                        sInvocieNumber = .Item(i).Item("InvoiceNo").ToString
                        dGLTaxAmount = 0
                        For j As Integer = 0 To .Count - 1
                            If gst = .Item(j).Item("GL_AccountID").ToString And .Item(j).Item("InvoiceNo").ToString = sInvocieNumber Then
                                dGLTaxAmount = Math.Abs(.Item(j).Item("Amount"))
                            End If
                        Next
                    Else
                        If Not sInvocieNumber = .Item(i).Item("InvoiceNo").ToString Then
                            sInvocieNumber = .Item(i).Item("InvoiceNo").ToString
                            dGLTaxAmount = 0
                            For j As Integer = 0 To .Count - 1
                                If gst = .Item(j).Item("GL_AccountID").ToString And .Item(j).Item("InvoiceNo").ToString = sInvocieNumber Then
                                    dGLTaxAmount = Math.Abs(.Item(j).Item("Amount"))
                                End If
                            Next
                        End If

                    End If
                    'Added this condition here instead of inside the condition
                    If .Item(i).Item("GL_AccountID").ToString <> gst Then
                        sMsg += sDocType
                        'Date formatted to DD/MM/YYYY
                        sMsg += ",""" & Format(.Item(i).Item("InvoiceDate"), "dd/MM/yyyy").ToString & """"
                        'Do not allow port of the text after 30 if it is longer, cut it!
                        sMsg = sMsg & "," & Left(sDescriptionReference, 30)


                        ' Contractor ID is the code of the creditor on the invoice header joined
                        ' as CIH.
                        sMsg = sMsg & "," & .Item(i).Item("CreditorCode")


                        ' Invoice Amount repeats the invoice's gross amount on every distribution
                        ' row of that invoice.
                        sMsg = sMsg & "," & .Item(i).Item("InvoiceNo")


                        'Display number without ",". ToStirng might add "," to the number 1000.00 = 1,000.00
                        sMsg += "," & gcmlFunction.GetValue(.Item(i).Item("TotalAmount"), -1).ToString


                        sMsg += "," & gcmlFunction.GetValue(1 * dGLTaxAmount, -1).ToString
                        ' A missing mapping makes both columns come back empty from the left
                        ' join. The row gets the message in place of the distribution
                        ' account, and the whole text is dropped below.
                        If Len(.Item(i).Item("Extrend_GL_Loc").ToString & .Item(i).Item("Extrend_GL_Acct").ToString) = 0 Then
                            sMsg += ",No data match in the mapping list."
                            If iError < 10 Then 'Display 10 rows only
                                ' Only the first ten unmapped location/account pairs are listed,
                                ' but iError keeps counting every one, so any count above zero
                                ' cancels the export.
                                sWrongGL += .Item(i).Item("GL_Location") & " " & .Item(i).Item("GL_AccountNo") & vbCrLf
                            End If
                            iError = iError + 1
                        Else
                            ' The distribution account is the mapped location code followed
                            ' directly by the mapped account, e.g. location "01" and account
                            ' "4000" give "014000".
                            sMsg += "," & .Item(i).Item("Extrend_GL_Loc").ToString & .Item(i).Item("Extrend_GL_Acct").ToString
                        End If
                        'Amount.Machine Readable
                        sMsg += "," & gcmlFunction.GetValue(.Item(i).Item("Amount"), -1).ToString
                        sMsg += "," & Left(sReference, 30) 'Do not allow Reference to be longer than 30 given by Client. If it is longer cut it!
                        sMsg += vbCrLf
                    End If
                Next
            End With
            ' One unmapped line is enough to discard every row built so far; the warning shows the
            ' file name and the collected GL pairs.
            If iError > 0 Then
                sMsg = ""
                'Gl code is missing from mapping bar or you have provided number does not exist on the system.Export cancelled.File: &p1
                'GL codes missing from mapping or number.&p2
                typConnection.chlHandler.MLMsg_Handler("frmCreditorInvoiceExport_1", MsgBoxStyle.Exclamation, sFileName, sWrongGL)

            End If

        Catch ex As Exception
            ' After an exception the partial text is cleared, so the caller treats it like a
            ' cancelled export and writes nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            sMsg = ""
        End Try
        Return sMsg
    End Function
End Class
