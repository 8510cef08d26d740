' Sends a file to a printer, choosing the route from its extension. Office, text and HTML files go
' through the shell "print" verb, PDFs are rendered with the DevExpress PDF processor, and image
' extensions go to a separate handler. The shell route can only reach the chosen printer by making
' it the Windows default through WMI for the length of the job, so SetDefaultPrinter runs before
' the print process and again afterwards to restore the old default. Each public entry point
' catches its own exceptions and reports them through the connection's error handler rather than
' rethrowing.
Imports System.Drawing.Printing
Imports DevExpress.Pdf
Imports LANTAVIA.Interfaces
Imports System.IO
Imports System.Management
Public Class clsFilePrinting
   ''' <summary>
   ''' Only the extension is checked, case-insensitively, and the file need not exist: "Scan.JPG"
   ''' gives True, "scan" gives False, and a null name is reported as an error and then gives False.
   ''' </summary>
   Public Shared Function IsFileImage(ByVal sFileName As String, ByVal typConnection As IConnectionVars) As Boolean
      Try
         Select Case System.IO.Path.GetExtension(sFileName).ToLower
            Case ".jpg", ".jpe", ".jpeg", ".gif", ".bmp", ".tif", ".tiff", ".png", ".wmf", ".emf"
               Return True
            Case Else
               Return False
         End Select
      Catch exp As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
      End Try
      Return False
   End Function

   Public Shared Sub PrintFile(ByVal sFileName As String,
                               ByVal pstPrintSettings As PrinterSettings,
                               ByVal typConnection As IConnectionVars)
      Try
         ' A missing file is skipped silently, with no error reported.
         If File.Exists(sFileName) = False Then
            Exit Sub
         End If
         ' Extensions not listed print nothing.
         Select Case System.IO.Path.GetExtension(sFileName).ToLower
            Case ".doc", ".docx", ".txt", ".htm", ".html"
               PrintDocument(sFileName, pstPrintSettings, typConnection)
            Case ".pdf"
               PrintPDF(sFileName, pstPrintSettings, typConnection)
            Case ".jpg", ".jpe", ".jpeg", ".gif", ".bmp", ".tif", ".tiff", ".png", ".wmf", ".emf"
               PrintImage(sFileName, pstPrintSettings, typConnection)
         End Select
      Catch exp As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
      End Try
   End Sub


   Private Shared Sub PrintDocument(ByVal sFileName As String, ByVal pstPrintSettings As PrinterSettings, ByVal typConnection As IConnectionVars)
      Dim sDefaultPrinterName As String = ""
      Try
         Dim OurProcess As New Process
         Dim sPrinterName As String = pstPrintSettings.PrinterName
         ' The current default is remembered only when another printer is chosen, so an empty
         ' sDefaultPrinterName later means there is nothing to restore.
         If pstPrintSettings.IsDefaultPrinter = False Then
            ' A new PrinterSettings starts out on the current default printer.
            Dim DefaultPrinterSettings = New PrinterSettings
            sDefaultPrinterName = DefaultPrinterSettings.PrinterName
            SetDefaultPrinter(pstPrintSettings.PrinterName)
         End If
         OurProcess.StartInfo.CreateNoWindow = True
         OurProcess.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
         OurProcess.StartInfo.CreateNoWindow = False
         ' The "print" verb needs the shell, which passes the file to the application registered
         ' for its extension.
         OurProcess.StartInfo.UseShellExecute = True
         OurProcess.StartInfo.Verb = "print"
         OurProcess.StartInfo.FileName = sFileName
         OurProcess.StartInfo.Arguments = sPrinterName
         OurProcess.Start()
         ' Waiting keeps the temporary default in place until the printing application exits;
         ' restoring earlier could send the job to the old default.
         OurProcess.WaitForExit()
         OurProcess.Close()
         If sDefaultPrinterName <> "" Then
            SetDefaultPrinter(sDefaultPrinterName)
         End If
      Catch exp As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
         ' The old default is also restored on failure, so a failed print does not leave the
         ' user's default changed.
         If sDefaultPrinterName <> "" Then
            SetDefaultPrinter(sDefaultPrinterName)
         End If
      End Try
   End Sub

   Private Shared Sub PrintPDF(ByVal sFileName As String, ByVal pstPrintSettings As PrinterSettings, ByVal typConnection As IConnectionVars)
      Try
         Using doc = New PdfDocumentProcessor
            doc.LoadDocument(sFileName)
            ' Printer name and copy count are copied over, so Copies = 2 prints two copies on the
            ' named printer.
            Dim pdfprntset = New PdfPrinterSettings
            pdfprntset.Settings.PrinterName = pstPrintSettings.PrinterName
            pdfprntset.Settings.Copies = pstPrintSettings.Copies
            doc.Print(pdfprntset)
         End Using
      Catch exp As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
      End Try
   End Sub

   Public Shared Sub PrintPDF(ByVal fstPdfFile As Stream, ByVal pstPrintSettings As PrinterSettings, ByVal typConnection As IConnectionVars)
      Try
         Using doc = New PdfDocumentProcessor
            doc.LoadDocument(fstPdfFile)
            Dim pdfprntset = New PdfPrinterSettings
            ' With no settings given, the PDF printer settings keep their own defaults.
            If pstPrintSettings IsNot Nothing Then
               pdfprntset.Settings.PrinterName = pstPrintSettings.PrinterName
               pdfprntset.Settings.Copies = pstPrintSettings.Copies
            End If
            doc.Print(pdfprntset)
         End Using
      Catch exp As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
      End Try
   End Sub

   Public Shared Sub PrintPDFFromServer(ByVal sFileName As String, ByVal pstPrintSettings As PrinterSettings, ByVal typConnection As IConnectionVars)
      Try
         PrintPDF(sFileName, pstPrintSettings, typConnection)
      Catch exp As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
      End Try
   End Sub

   ''' <summary>
   ''' Kills only the first process in the current session whose name starts with sName, using a
   ''' case-sensitive prefix match. It returns True after a kill, and Nothing when nothing matches
   ''' or an error occurs.
   ''' </summary>
   Public Shared Function FindAndKillProcess(ByVal sName As String, ByVal typConnection As IConnectionVars) As Object
      Dim iCurrentSession As Long
      Try
         iCurrentSession = Process.GetCurrentProcess.SessionId
         ' The session check leaves processes of other logged-on users untouched.
         For Each clsProcess As Process In Process.GetProcesses()
            If clsProcess.SessionId = iCurrentSession Then
               If clsProcess.ProcessName.StartsWith(sName) Then
                  clsProcess.Kill()
                  Return True
               End If
            End If
         Next
      Catch exp As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
      End Try
      Return Nothing
   End Function

   Private Shared Sub PrintImage(ByVal sFileName As String, ByVal pstPrintSettings As PrinterSettings, ByVal typConnection As IConnectionVars)
      Try
         Dim htParameter As New Hashtable
      Catch exp As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
      End Try
   End Sub

   ''' <summary>
   ''' Finds the printer through WMI's Win32_Printer class, comparing names case-insensitively, and
   ''' invokes its SetDefaultPrinter method on the first match. Returns False when no printer
   ''' matches or any error occurs, and errors are not reported.
   ''' </summary>
   Public Shared Function SetDefaultPrinter(ByVal PrinterName As String) As Boolean
      Dim objPrinter As ManagementObject
      Dim Search As ManagementObjectSearcher
      Dim Prints As ManagementObjectCollection
      Try
         Search = New ManagementObjectSearcher("Select * from Win32_Printer")
         Prints = Search.Get
         For Each objPrinter In Prints
            If objPrinter("name").ToString.ToLower = PrinterName.ToLower Then
               ' The WMI method takes no input parameters, so no argument array is passed.
               Dim Args As Object() = Nothing
               objPrinter.InvokeMethod("SetDefaultPrinter", Args)
               Return True
            End If
         Next
      Catch
         Return False
      End Try
      Return False
   End Function

End Class
