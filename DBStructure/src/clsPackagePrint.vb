' Prints package labels. Each package ID is looked up to choose a label format, and IDs are
' grouped under that format's name. Each group's data is fetched and turned into one page string
' per row. After the last group, all pages go to a single preview or printer call. Barcode images
' for the pages are collected in one Hashtable that the page strings name by key. When no print
' error is reported, the printed packages get IsPrinted = 1 in WMS_Package.
Imports System.Text
Imports CentralHandlerLibrary
Imports System.Web.HttpUtility
Imports LANTAVIA.Interfaces
Imports DBConnector
Imports LANTAVIA.Entities
Imports Print_Preview
Imports CommonLibrary

''' <summary>
''' This class handles the printing of the Package Labels
''' </summary>
Public Class clsPackagePrint

   ''' <summary>
   ''' Throws away PrintDocument's success result; callers that need it use PrintPackage.
   ''' </summary>
   Public Shared Sub PrintPackages(ByVal lstPackages As List(Of Long) _
                                  , ByVal bAlreadyDespatched As Boolean _
                                  , ByVal typConnection As IConnectionVars _
                                  , Optional ByVal bPrintToPrinter As Boolean = False _
                                  , Optional ByVal sPrinterName As String = "" _
                                  , Optional ByVal bSuppressErrors As Boolean = False)
      Try
         'Call the private procedure which will actually do the printing
         PrintDocument(lstPackages, bAlreadyDespatched, typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)
      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
      End Try

   End Sub

   ''' <summary>
   ''' Returns False when printing reported an error or an exception was handled.
   ''' </summary>
   Public Shared Function PrintPackage(ByVal lPackageID As Long _
                                       , ByVal bAlreadyDespatched As Boolean _
                                       , ByVal typConnection As IConnectionVars _
                                       , Optional ByVal bPrintToPrinter As Boolean = False _
                                       , Optional ByVal sPrinterName As String = "" _
                                       , Optional ByVal bSuppressErrors As Boolean = False) As Boolean
      Dim bIsSuccessful As Boolean = False
      Try
         'Call the procedure with a List(Of long) containing the single packageID
         bIsSuccessful = PrintDocument(New List(Of Long) From {lPackageID}, bAlreadyDespatched, typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)
      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
      End Try
      Return bIsSuccessful
   End Function

   ''' <summary>
   ''' Returns True only when the preview or printer call reported no ErrorException; any exception
   ''' handled here gives False.
   ''' </summary>
   Private Shared Function PrintDocument(ByVal lstPackages As List(Of Long) _
                                    , ByVal bAlreadyDespatched As Boolean _
                                    , ByVal typConnection As IConnectionVars _
                                    , Optional ByVal bPrintToPrinter As Boolean = False _
                                    , Optional ByVal sPrinterName As String = "" _
                                    , Optional ByVal bSuppressErrors As Boolean = False) As Boolean
      Try

         Dim sPrintingFormat As String = ""
         Dim hstUserFields As New Hashtable
         Dim dtsPrintData As DataSet
         Dim lstWords As New List(Of String)
         Dim sFlatSQL As String = ""
         Dim iRowCount As Integer = 0
         Dim bMoreDataExists As Boolean = False
         Dim iRecordNo As Integer = 0
         Dim lstPackagesFromDB As New List(Of cls_WMS_Package)
         Dim bPrintFailed As Boolean = False

         Dim lstPackageNumbersFromDB As New List(Of cls_WMS_PackageNumber)
         ' Maps a format name to the package IDs printed with it, and "PackageLabel" is added
         ' first as the default group.
         Dim dctTempFormatNums As New Dictionary(Of String, List(Of Long))
         dctTempFormatNums.Add("PackageLabel", New List(Of Long))
         Dim FormatName As String = ""
         Dim PrefixID As Long

         Dim Count As Integer
         ' iRecordNo moves in step with this loop, so it indexes the matching entries of both
         ' lists read from the database.
         For Each PackageID As Long In lstPackages

            lstPackagesFromDB.Add(clsPackage.GetWMS_Package(typConnection, PackageID, False, True))
            lstPackageNumbersFromDB.Add(clsPackageNumber.GetWMS_PackageNumber(lstPackagesFromDB(iRecordNo).PackageNumberID, typConnection, False))

            ' ''Formats are now names of the PackageNumberFormats
            If lstPackageNumbersFromDB(iRecordNo).PrefixID > 0 Then

               ' The prefix parameter's NumField3 points to an ALTERNATE_PALLET_LABEL_FORMAT
               ' entry, and that entry's TextField1 gives the format name; when NumField3 is 0 the
               ' package stays in the default group.
               PrefixID = typConnection.prmParameters.GetParamClass("PACKAGE_NUM_PREFIX", lstPackageNumbersFromDB(iRecordNo).PrefixID).NumField3
               If PrefixID > 0 Then
                  FormatName = typConnection.prmParameters.GetParamClass("ALTERNATE_PALLET_LABEL_FORMAT", PrefixID).TextField1

                  ''Filling the dictionary
                  If dctTempFormatNums.Any(Function(pFormatName) pFormatName.Key = FormatName) Then
                     dctTempFormatNums(FormatName).Add(PackageID)
                  Else
                     dctTempFormatNums.Add(FormatName, New List(Of Long))
                     dctTempFormatNums(FormatName).Add(PackageID)
                  End If
               Else

                  dctTempFormatNums("PackageLabel").Add(PackageID)
               End If
            Else
               'Line will add those barcodes which should print with current document
               dctTempFormatNums("PackageLabel").Add(PackageID)

            End If

            iRecordNo += 1

         Next

         ' Count is the 1-based position of the current key and is used to spot the last group.
         Count = 1

         For Each stuInfo As String In dctTempFormatNums.Keys

            'Get the data for the format
            dtsPrintData = GetData(stuInfo, dctTempFormatNums(stuInfo), sPrintingFormat, hstUserFields, typConnection)

            If Not (dtsPrintData Is Nothing) Then


               'Loop through the record set
               Dim iStart As Integer = dtsPrintData.Tables(0).Rows.Count - 1
               iRowCount = 0

               While iRowCount <= iStart
                  lstWords.Add(GetPageXML(sPrintingFormat, dtsPrintData, iRowCount, hstUserFields, typConnection))
                  iRowCount += 1
               End While


            Else
               ' Clearing the IDs keeps packages with no print data out of the IsPrinted update.
               dctTempFormatNums(stuInfo).Clear()
            End If
            'make sure more data exists
            If dctTempFormatNums.Count > Count Then

               bMoreDataExists = True
            Else
               bMoreDataExists = False

            End If

            ' These are shared settings on Print_Preview, so they apply to the whole run; the zero
            ' margins are reset by SetPrintingMargin afterwards.
            If bMoreDataExists = False Then
               'SuppressErrors
               Print_Preview.PrintPreview.SuppressErrors = bSuppressErrors
               'PrintMargin
               Print_Preview.PrintingMargin.Left = 0
               Print_Preview.PrintingMargin.Bottom = 0
               Print_Preview.PrintingMargin.Right = 0
               Print_Preview.PrintingMargin.Top = 0

               Dim frmPreview As New Print_Preview.PrintPreview(False)

               'Make sure the errors are not shown on the screen
               If typConnection.chlHandler.SuppressMessages = True Then
                  Print_Preview.PrintPreview.SuppressErrors = True
               End If
               'Display the print preview form

               If bPrintToPrinter = True Then
                  Dim newSettings As New System.Drawing.Printing.PrinterSettings
                  newSettings.PrinterName = sPrinterName
                  frmPreview.PrintToPrinter(lstWords.ToArray, typConnection.chlHandler.ApplicationObject, newSettings, hstUserFields)
               Else
                  ' Super users open the preview in editing mode; everyone else gets a plain
                  ' preview.
                  If typConnection.chlHandler.SecurityObject IsNot Nothing Then
                     If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                        frmPreview.EditingMode = True
                     End If
                  End If
                  frmPreview.PrintPreview(lstWords.ToArray, typConnection.chlHandler.ApplicationObject, hstUserFields, Nothing)
               End If

               ' Print_Preview reports failures through the shared ErrorException rather than by
               ' throwing. It is cleared after handling so a later run does not see an old error,
               ' and bPrintFailed blocks the IsPrinted update.
               If Not Print_Preview.PrintPreview.ErrorException Is Nothing Then
                  typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                  Print_Preview.PrintPreview.ErrorException = Nothing
                  bPrintFailed = True
               End If

            End If

            Count += 1
            ' GetData fills the template through its ByRef argument, so clearing it gives each
            ' group its own format.
            sPrintingFormat = ""

         Next
         'If the printing was sucessful update the barcode records so they are not printed again

         sFlatSQL = "UPDATE WMS_Package " &
             "SET IsPrinted = " & 1 & " " &
             "WHERE ID IN ("
         ' The IDs of every group that returned data are flagged; groups without data were emptied above.
         For Each stuKey In dctTempFormatNums.Keys
            For recordNumber = 0 To dctTempFormatNums(stuKey).Count - 1

               ' Only the ID placed right after "(" has no comma before it; IDs 5 and 9 give
               ' "WHERE ID IN (5, 9 )".
               If Not sFlatSQL.EndsWith("(") Then
                  sFlatSQL &= ", "
               End If
               sFlatSQL &= dctTempFormatNums(stuKey).Item(recordNumber)
            Next

         Next

         sFlatSQL &= " )"


         ' If every group was cleared, the statement ends in "( )" and is not run.
         If Not bPrintFailed AndAlso Not sFlatSQL.EndsWith("( )") Then
            typConnection.dbcConnector.ExecSQL(sFlatSQL)
         End If

         'reset printing margin
         SetPrintingMargin(typConnection)
         ' SetPrintingMargin runs whether or not printing failed, but is skipped when an exception
         ' reaches the handler below.
         Return Not bPrintFailed

      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
      End Try
      Return False


   End Function

   ''' <summary>
   ''' Builds the ID list for the %PackageIDs% input and fills sPrintingFormat through its ByRef
   ''' argument. Returns Nothing when GetPrintingData reports False, when the dataset is empty, or
   ''' when an exception is handled.
   ''' </summary>
   Private Shared Function GetData(ByVal sFormatName As String _
                                  , ByVal lstPackages As List(Of Long) _
                                  , ByRef sPrintingFormat As String _
                                  , ByVal hstImages As Hashtable _
                                  , ByVal typConnection As IConnectionVars) As DataSet
      Dim dtsPrintData As DataSet
      dtsPrintData = Nothing
      Try
         dtsPrintData = New DataSet
         Dim htbInput As Hashtable = New Hashtable()
         Dim sPackageIDs As String = ""
         'add filter to query on WMS_package
         For inx As Integer = 0 To lstPackages.Count - 1
            If inx > 0 Then
               sPackageIDs &= ", "
            End If
            sPackageIDs &= lstPackages(inx)
         Next

         ' IDs 5 and 9 become "5, 9", ready for an IN list in the format's query.
         htbInput("%PackageIDs%") = sPackageIDs

         'get the printing data for the format
         If clsPrinting.GetPrintingData(sFormatName, dtsPrintData, sPrintingFormat, hstImages, typConnection, htbInput, 0) = False Then
            Return Nothing
         End If


         'Check if the dataset is empty
         If typConnection.dbcConnector.DatasetIsEmpty(dtsPrintData) Then
            Return Nothing
         End If
         Return dtsPrintData

      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
      End Try
      Return Nothing
   End Function

   ''' <summary>
   ''' Fills the template by replacing each %ColumnName% with the row's value formatted by column
   ''' type, so the template's placeholders must match the column names. Also stores this row's
   ''' barcode images in hstImages. An exception gives Nothing, which PrintDocument still adds as a
   ''' page.
   ''' </summary>
   Private Shared Function GetPageXML(ByVal sPage As String _
                                      , ByVal dtsPrintData As DataSet _
                                      , ByVal iRow As Integer _
                                      , ByVal hstImages As Hashtable _
                                      , ByVal typConnection As IConnectionVars) As String
      Dim sFieldValue As String
      Dim sbrPage As StringBuilder
      Try
         sbrPage = New StringBuilder(sPage)
         Dim dtmTemp As DateTime
         Dim decTempNumeric As Decimal
         Dim iTempInteger As Integer
         Dim i As Integer
         sFieldValue = ""
         For i = 0 To dtsPrintData.Tables(0).Columns.Count - 1
            Select Case dtsPrintData.Tables(0).Columns(i).DataType.Name
               ' A null number becomes 0 and goes through the "Decimal" number format.
               Case "Double", "Single", "Decimal"
                  decTempNumeric = 0
                  If Not IsDBNull(dtsPrintData.Tables(0).Rows(iRow).Item(i)) Then
                     decTempNumeric = dtsPrintData.Tables(0).Rows(iRow).Item(i)
                  End If
                  sFieldValue = typConnection.mlpProcessor.FormatNumber(CDbl(decTempNumeric), "Decimal")
               Case "Int16", "Int32", "Int64"
                  iTempInteger = 0
                  If Not IsDBNull(dtsPrintData.Tables(0).Rows(iRow).Item(i)) Then
                     iTempInteger = dtsPrintData.Tables(0).Rows(iRow).Item(i)
                  End If
                  sFieldValue = iTempInteger.ToString
               Case "DateTime"
                  ' A null date passes the default DateTime to FormatDate instead of being
                  ' skipped.
                  If IsDBNull(dtsPrintData.Tables(0).Rows(iRow).Item(i)) Then
                     dtmTemp = Nothing
                  Else
                     dtmTemp = CType(dtsPrintData.Tables(0).Rows(iRow).Item(i), DateTime)
                  End If
                  sFieldValue = typConnection.mlpProcessor.FormatDate(dtmTemp, "DATE_Short")
               Case Else
                  sFieldValue = dtsPrintData.Tables(0).Rows(iRow).Item(i).ToString
            End Select
            ' Values are HTML-encoded so characters such as < or & do not break the markup of the
            ' template.
            sbrPage.Replace("%" & dtsPrintData.Tables(0).Columns(i).ColumnName & "%", HtmlEncode(sFieldValue))
         Next

         'Add the image name to the page after it has been created from the String xml
         Dim iImage As Integer = iRow
         While hstImages.ContainsKey("BARCODE" & iImage)
            iImage += 1
         End While
         sbrPage.Replace("%BarcodeName%", "BarCode" & iImage)
         sbrPage.Replace("%Alt_BarcodeName%", "Alt_BarCode" & iImage)
         sbrPage.Replace("%ConcatBarcodeName%", "ConcatBarcode" & iImage)
         sbrPage.Replace("%Alt_ConcatBarcodeName%", "Alt_ConcatBarcode" & iImage)
         ' The placeholder value "ConcatBarcode2Name" & index must match the key
         ' CONCATBARCODE2NAME & index stored below.
         sbrPage.Replace("%ConcatBarcode2Name%", "ConcatBarcode2Name" & iImage)

         Dim bIsShippingLabel As Boolean = False
         ' A BarCode of exactly 20 characters that starts with "00" is treated as a shipping label
         ' when its images are made.
         If Len(dtsPrintData.Tables(0).Rows(iRow).Item("BarCode")) = 20 _
            AndAlso Left(dtsPrintData.Tables(0).Rows(iRow).Item("BarCode"), 2) = "00" Then
            'This is a real shipping label
            bIsShippingLabel = True
         End If
         hstImages("BARCODE" & iImage) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_LABEL", dtsPrintData.Tables(0).Rows(iRow).Item("BarCode"), typConnection, bIsShippingLabel)
         hstImages("ALT_BARCODE" & iImage) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_ALT_LABEL", dtsPrintData.Tables(0).Rows(iRow).Item("BarCode"), typConnection, bIsShippingLabel)

         'the barcode is needed in a specific format, so a concatenated barcode image is created as well
         If dtsPrintData.Tables(0).Columns.Contains("ConcatBarCode") Then
            hstImages("CONCATBARCODE" & iImage) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_PROD_LABEL", dtsPrintData.Tables(0).Rows(iRow).Item("ConcatBarCode").ToString, typConnection, True)
            hstImages("ALT_CONCATBARCODE" & iImage) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_ALT_PROD_LABEL", dtsPrintData.Tables(0).Rows(iRow).Item("ConcatBarCode").ToString, typConnection, True)

            ' An empty ConcatBarCode2 adds no image.
            If dtsPrintData.Tables(0).Rows(iRow).Item("ConcatBarCode2").ToString <> "" Then
               hstImages("CONCATBARCODE2NAME" & iImage) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_ALT_PROD_LABEL", dtsPrintData.Tables(0).Rows(iRow).Item("ConcatBarCode2").ToString, typConnection, True)
            End If
         End If
         Return sbrPage.ToString
      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
      End Try
      Return Nothing
   End Function

   ''' <summary>
   ''' This function will update the package print status to indicate that the package label 
   ''' was successfully printed on the printer. 
   ''' </summary>
   Public Shared Function UpdateIsPrintedFlag(ByVal lstPackageLabelIDs As List(Of Long), ByVal typConnection As IConnectionVars) As Boolean
      Try
         Dim str As String = ""
         str = "UPDATE WMS_Package " &
             "SET IsPrinted = " & 1 & " " &
             "WHERE ID IN ("
         str &= String.Join(",", lstPackageLabelIDs)
         str &= " )"

         typConnection.dbcConnector.ExecSQL(str)
         Return typConnection.dbcConnector.ExecSQL(str)
      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
         Return False
      End Try
   End Function
End Class
