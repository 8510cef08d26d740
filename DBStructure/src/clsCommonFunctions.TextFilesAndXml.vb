' Shared helpers on clsCommonFunctions fill combo boxes and checked lists from parameter data,
' turn long text into paged, XML-safe strings, read delimited text files into DataTables, save and
' delete local files, render text to PDF and build a user's name-and-date sign-off. Text bound for
' printing goes through WrapText, which measures page-sized chunks with a DevExpress printing
' graphics context, HTML-encodes them and can strip characters matched by BAD_CHAR_REGEX through
' RemoveUnprintable. PrintTextFileToPDF then places each chunk in a format taken from parameters,
' and InteropolatePageNumbersOnListOfXMLPages fills page tokens once the page count is known.
' Nearly every method catches exceptions, reports them through the connection's error handler and
' returns whatever it had built so far, so callers get empty or partial results rather than
' exceptions.
Imports System.Reflection
Imports LANTAVIA_DX_Controls
Imports DevExpress.XtraEditors
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports AdvancedTextBox
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces.Integrations.Integration_Wizard
Imports AdvancedSearch

Partial Public Class clsCommonFunctions

#Region "Functions for Handling numbers, date and text"

    ''' <summary>
    ''' Binds a standard combo box to a parameter's rows. The DataView comes from the parameter
    ''' store, is sorted by sSort (the "NumField1" column by default) and becomes the data source,
    ''' with sDescription shown and sCode used as the value. All three names must be columns of that
    ''' view; otherwise the assignment throws and the error is reported through the handler.
    ''' </summary>
    Public Shared Sub InitialiseDateNamesList(sParamName As String, cboComboBox As StdComboBox, typConnection As IConnectionVars, Optional sCode As String = "Code", Optional sDescription As String = "Description", Optional sSort As String = "NumField1")

        Try

            'Use the default parameter (Language 0) for shared functionality.
            '(This also checks the cache in case it has already been previously loaded).

            Dim dvNames As DataView = typConnection.prmParameters.GetParamDataView(sParamName, True, True)


            ' Sort takes DataView syntax, so a caller may pass something like "NumField1 DESC" or
            ' several comma-separated columns.
            dvNames.Sort = sSort
            cboComboBox.DataSource = dvNames
            cboComboBox.DisplayMember = sDescription
            cboComboBox.ValueMember = sCode

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub


    ''' <summary>
    ''' Uses the same lookup and sorting as the StdComboBox overload, but hands the filling of the
    ''' DevExpress-based combo to PopulateList with the description and code column names.
    ''' </summary>
    Public Shared Sub InitialiseDateNamesList(sParamName As String, cboComboBox As LANTAVIA_DX_Combobox, typConnection As IConnectionVars, Optional sCode As String = "Code", Optional sDescription As String = "Description", Optional sSort As String = "NumField1")

        Try

            'Use the default parameter (Language 0) for shared functionality.
            '(This also checks the cache in case it has already been previously loaded).

            Dim dvNames As DataView = typConnection.prmParameters.GetParamDataView(sParamName, True, True)


            dvNames.Sort = sSort

            clsCommonFunctions.PopulateList(cboComboBox, dvNames, sDescription, sCode, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub



    ''' <summary>
    ''' Ticks each entry in lstListBox whose sFieldName value equals that field of any item in
    ''' lstCollection. For example, a collection holding items with Code "A" and "C" ticks the list
    ''' entries whose Code is "A" or "C". Nothing is unticked, so entries already checked stay
    ''' checked. Items are indexed late-bound by field name, so both sides must support string
    ''' indexing, as DataRowView does. An exception stops the loops but leaves the ticks made so
    ''' far.
    ''' </summary>
    Public Shared Function CheckCheckedItemListFromCheckedItemCollection(lstListBox As CheckedListBox, lstCollection As CheckedListBox.CheckedItemCollection, typConnection As IConnectionVars, Optional sFieldName As String = "Code") As Object

        Try

            For slstCVlooper As Integer = 0 To lstCollection.Count - 1 Step 1
                For slstLBlooper As Integer = 0 To lstListBox.Items.Count - 1 Step 1
                    If lstCollection(slstCVlooper)(sFieldName) = lstListBox.Items(slstLBlooper)(sFieldName) Then
                        lstListBox.SetItemChecked(slstLBlooper, True)
                    End If
                Next
            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try


    End Function


    ''' <summary>
    ''' This is the DevExpress overload. Its list items are wrappers, so the field is read from each
    ''' item's Value, while collection entries are indexed directly.
    ''' </summary>
    Public Shared Function CheckCheckedItemListFromCheckedItemCollection(lstListBox As LANTAVIA_DX_CheckedListBox, lstCollection As BaseCheckedListBoxControl.CheckedItemCollection, typConnection As IConnectionVars, Optional sFieldName As String = "Code") As Object

        Try

            For slstCVlooper As Integer = 0 To lstCollection.Count - 1 Step 1
                For slstLBlooper As Integer = 0 To lstListBox.Items.Count - 1 Step 1
                    If lstCollection(slstCVlooper)(sFieldName) = lstListBox.Items(slstLBlooper).Value(sFieldName) Then
                        lstListBox.SetItemChecked(slstLBlooper, True)
                    End If
                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try


    End Function

    ''' <summary>
    ''' Loads every row of a parameter into a dictionary keyed by the row's Code. Through the ByRef
    ''' arguments it reports the current language and the newest LastUpdated value, which a caller
    ''' can keep and compare later. An empty dataset or a data error returns an empty dictionary and
    ''' leaves both ByRef values untouched.
    ''' </summary>
    Public Shared Function LoadFormats(ByVal sParamName As String, ByRef sLastLanguageID As String, ByRef dteLastUpdated As DateTime, typConnection As IConnectionVars) As Dictionary(Of String, cls_Param)
        Dim dctFormats As New Dictionary(Of String, cls_Param)

        Try
            'Populate the dictionary with all the information in the parameter table
            Dim dsLanguages As DataSet = typConnection.prmParameters.GetParamDataset(sParamName, True, False)

            ' DatasetIsEmpty is three-valued; only the remaining outcome (data present, no error)
            ' falls through to build the dictionary.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsLanguages)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Return dctFormats
                Case TrueFalseErrorType.True
                    Return dctFormats
            End Select

            ' The language is recorded only after data is known to exist, so a failed load does
            ' not claim to be current for that language.
            sLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

            Dim pHelper As cls_Param
            Dim lPos As Integer

            dctFormats = New Dictionary(Of String, cls_Param)

            For lPos = 0 To dsLanguages.Tables(0).Rows.Count - 1
                pHelper = typConnection.prmParameters.PopulateParam(dsLanguages, lPos)
                ' Assigning through the indexer rather than Add means a repeated Code replaces the
                ' earlier entry instead of throwing.
                dctFormats(dsLanguages.Tables(0).Rows(lPos)("Code")) = pHelper
            Next

            Dim dvFormats As DataView = New DataView(dsLanguages.Tables(0))
            ' A separate view sorted by LastUpdated descending puts the most recent row at index
            ' 0. For example, rows stamped 10:00 and 12:00 on the same day yield 12:00.
            dvFormats.Sort = "LastUpdated DESC"

            ' If this read fails, the exception is caught below, but the dictionary already filled
            ' is still returned.
            dteLastUpdated = dvFormats.Item(0)("LastUpdated")

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return dctFormats
    End Function

#End Region


#Region "Updating XML"

    ''' <summary>
    ''' Produces one copy of the sXML template per entry in lstText, with every occurrence of sToken
    ''' replaced by that entry. For example, "&lt;p&gt;%T%&lt;/p&gt;" with ["a","b"] gives
    ''' ["&lt;p&gt;a&lt;/p&gt;","&lt;p&gt;b&lt;/p&gt;"]. Order follows lstText, and an empty list
    ''' gives an empty result. Text is inserted as-is, so any escaping must already be done, as
    ''' WrapText does.
    ''' </summary>
    Public Shared Function ReplaceXMLTokenInListOfStrings(ByVal sXML As String, lstText As List(Of String), sToken As String, typConnection As IConnectionVars) As List(Of String)

        Dim lstNewXML As New List(Of String)

        Try
            For Each sText As String In lstText
                lstNewXML.Add(sXML.Replace(sToken, sText))
            Next
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstNewXML

    End Function

#Region "Word Wrapping for XML"

    ''' <summary>
    ''' Splits text into page-sized chunks. Each pass measures how many characters from lStartPos
    ''' (1-based, as Mid expects) fit in dWidth by dHeight minus dHeightOffSet in fntFont, then
    ''' advances by that count. iLimitNumberOfPages caps the number of chunks, with 0 meaning no
    ''' cap. When the cap stops the loop before the end, iUpTo receives the position where a
    ''' follow-up call should resume; otherwise it is -1.
    ''' </summary>
    Public Shared Function WrapText(sTextToWrap As String, dWidth As Decimal, dHeight As Decimal, fntFont As Font, typConnection As IConnectionVars, Optional iLimitNumberOfPages As Integer = 0, Optional lStartPos As Integer = 1, Optional ByRef iUpTo As Integer = -1, Optional bRemoveBadCharacters As Boolean = True, Optional dHeightOffSet As Decimal = 0) As List(Of String)

        'Word wrap a piece of text according to the width, height, font, etc.  
        'Remove any characters which may cause problems when being used in an XML
        'Return a list of strings representing the document - with the string representing
        ' a page of the document, or a page-length of the document.

        Dim lstWrappedText As New List(Of String)

        Try

            Dim lLen As Long = 1

            Dim sizeTextSpace As SizeF = Nothing

            'Need the printing system for accessing the graphic
            Dim psThePrintingSystem As New DevExpress.XtraPrinting.PrintingSystem

            'Create a graphic context to calculate the measurements
            Dim grGraphic As DevExpress.XtraPrinting.BrickGraphics
            Dim sWordWrappedText As String = ""

            grGraphic = psThePrintingSystem.Graph
            ' Millimetre units mean dWidth and dHeight are read in millimetres; PrintTextFileToPDF
            ' passes page sizes such as 297 and 200 in these units.
            grGraphic.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter

            Dim lLoop As Integer = 0

            ' The loop ends once the start position passes the end of the text or the page cap is
            ' reached. A start of 0 or less produces no chunks, and the method then returns a
            ' single empty string.
            While lStartPos > 0 AndAlso lStartPos <= sTextToWrap.Length AndAlso (iLimitNumberOfPages = 0 OrElse lLoop < iLimitNumberOfPages)

                ' GetWrapText reports the number of source characters that fit through the ByRef
                ' lLen, and that count is what moves lStartPos forward.
                sWordWrappedText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(sizeTextSpace, Mid(sTextToWrap, lStartPos), dWidth, dHeight - dHeightOffSet, grGraphic, fntFont, lLen)
                ' Encoding happens after measuring, so positions count original characters rather
                ' than entity text. For example, "a&b" advances by 3 but appears in the page as
                ' "a&amp;b".
                sWordWrappedText = System.Web.HttpUtility.HtmlEncode(sWordWrappedText)
                lStartPos = lStartPos + lLen

                If bRemoveBadCharacters Then
                    ' Removal runs on the already encoded text, so it only affects characters that
                    ' HtmlEncode left unchanged.
                    sWordWrappedText = RemoveUnprintable(sWordWrappedText)
                End If

                lstWrappedText.Add(sWordWrappedText)

                lLoop = lLoop + 1
            End While
            psThePrintingSystem.Dispose()

            ' For example, with 1000 characters, a cap of 2 and chunks of 400, the pages cover
            ' 1-400 and 401-800 and lStartPos ends at 801, so iUpTo becomes 801. Without a cap the
            ' loop always runs to the end, and iUpTo is -1.
            If iLimitNumberOfPages <> 0 AndAlso lStartPos <= sTextToWrap.Length Then
                iUpTo = lStartPos
            Else
                iUpTo = -1
            End If

            'Add an empty page if there are no pages.
            If lstWrappedText.Count = 0 Then
                ' Callers always receive at least one page, even for empty text, so page numbering
                ' and PDF output still have something to work on.
                lstWrappedText.Add("")
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstWrappedText

    End Function

    ''' <summary>
    ''' Edits the list in place. In each string the page token becomes its 1-based position and the
    ''' total token becomes the list count, so with three pages the second reads "2" of "3". The
    ''' count is taken when this runs, so the full page list must already be built.
    ''' </summary>
    Public Shared Sub InteropolatePageNumbersOnListOfXMLPages(lstList As List(Of String), typConnection As IConnectionVars, Optional sPageNumberToken As String = "%PageNo%", Optional sTotalPagesToken As String = "%NumPages%")

        Try

            For slstLooper As Integer = 0 To lstList.Count - 1 Step 1
                lstList(slstLooper) = lstList(slstLooper).Replace(sPageNumberToken, CStr(slstLooper + 1))
                lstList(slstLooper) = lstList(slstLooper).Replace(sTotalPagesToken, CStr(lstList.Count))
            Next
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Shows a save-file dialog with the given title, filter and suggested name. It returns the
    ''' chosen full path, or "" if the user cancels or an error occurs. With bWarnIfFileExists set,
    ''' the dialog itself asks for confirmation before accepting an existing file.
    ''' </summary>
    Public Shared Function DisplayOpenFileDialog(sTitle As String, sFilter As String, typConnection As IConnectionVars, Optional sDefaultFileName As String = "", Optional bWarnIfFileExists As Boolean = True) As String

        'Return the file that the user has selected by this dialog.

        Dim sSelectedFileName As String = ""

        Try

            Dim dlgOpenFile As New System.Windows.Forms.SaveFileDialog

            dlgOpenFile.Title = sTitle
            dlgOpenFile.OverwritePrompt = bWarnIfFileExists
            dlgOpenFile.Filter = sFilter
            dlgOpenFile.FileName = sDefaultFileName

            'Use prompt built in to dialog to prompt if the file exists & they want to overwrite it...

            If (dlgOpenFile.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                sSelectedFileName = dlgOpenFile.FileName
            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSelectedFileName

    End Function

#End Region


#Region "Remove unprintable characters from a String"

    ''' <summary>
    ''' Returns the input with characters matched by BAD_CHAR_REGEX removed. When nothing matches,
    ''' or any error occurs, the input comes back unchanged, so the caller cannot tell whether
    ''' anything was removed.
    ''' </summary>
    Public Shared Function RemoveUnprintable(ByVal sToEncode As String) As String
        Dim Encoded As String = Nothing

        Try

            Dim sResponse As String = CheckForUnprintable(sToEncode)

            ' CheckForUnprintable signals both "nothing to remove" and "failed" with Nothing, so
            ' both cases fall back to the original text.
            If sResponse Is Nothing Then
                Encoded = sToEncode
            Else
                Encoded = sResponse
            End If

        Catch
            Encoded = sToEncode
        End Try

        Return Encoded

    End Function


    ''' <summary>
    ''' Returns the text with every BAD_CHAR_REGEX match deleted, or Nothing when there is no match
    ''' or the regex call throws, for example on a null input. Matches are collected first so the
    ''' replacement runs only when something would change.
    ''' </summary>
    Public Shared Function CheckForUnprintable(ByVal sToEncode As String) As String


        Dim Msg As String = Nothing
        Dim nonPrintableCharactersCollection As MatchCollection

        Try


            nonPrintableCharactersCollection = Regex.Matches(sToEncode, BAD_CHAR_REGEX)
            If nonPrintableCharactersCollection.Count > 0 Then

                Msg = Regex.Replace(sToEncode, BAD_CHAR_REGEX, "")

                Dim lNPCCLooper As Integer
                For lNPCCLooper = 0 To nonPrintableCharactersCollection.Count - 1 Step 1

                Next

            End If
        Catch
            Return Nothing
        End Try

        Return Msg

    End Function

#End Region


#Region "Local File System Functions"

    ''' <summary>
    ''' Writes sFileContents to sFilePath &amp; sFileName and refuses to overwrite: an existing file
    ''' shows "stdFileAlreadyExists" and returns False. An empty path means the current working
    ''' directory. The folder is made to end with a backslash, and because sFilePath is ByRef the
    ''' caller sees the normalised path, e.g. "C:\Out" comes back as "C:\Out\". A missing directory
    ''' makes the writer throw, which is reported and returns False.
    ''' </summary>
    Public Shared Function SaveFileToLocalDisk(sFileName As String, sFileContents As String, ByRef sFilePath As String, typConnection As IConnectionVars) As Boolean

        'Save a file to a specified location.  Return True if successful and false otherwise.
        SaveFileToLocalDisk = False

        Try

            If sFilePath = "" Then
                sFilePath = System.IO.Directory.GetCurrentDirectory
            End If

            If sFilePath.EndsWith("\") = False Then
                sFilePath += "\"
            End If

            If System.IO.File.Exists(sFilePath & sFileName) Then
                typConnection.chlHandler.MLMsg_Handler("stdFileAlreadyExists", MsgBoxStyle.Exclamation,
                                              sFilePath & sFileName)
                Exit Function
            End If

            Using sWrite As New System.IO.StreamWriter(sFilePath & sFileName)

                sWrite.Write(sFileContents)
                sWrite.Close()
            End Using

            SaveFileToLocalDisk = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Deletes the file using the same path rules as SaveFileToLocalDisk, but sFilePath is ByVal,
    ''' so the caller's string is unchanged. A missing file shows "stdFileDoesNotExist" and returns
    ''' False rather than counting as done.
    ''' </summary>
    Public Shared Function DeleteFileFromLocalDisk(sFileName As String, sFilePath As String, typConnection As IConnectionVars) As Boolean

        'Delete a file from a specified location.  Return True if successful and false otherwise.
        DeleteFileFromLocalDisk = False

        Try

            If sFilePath = "" Then
                sFilePath = System.IO.Directory.GetCurrentDirectory
            End If

            If sFilePath.EndsWith("\") = False Then
                sFilePath += "\"
            End If

            If System.IO.File.Exists(sFilePath & sFileName) = False Then
                typConnection.chlHandler.MLMsg_Handler("stdFileDoesNotExist", MsgBoxStyle.Exclamation,
                                              sFilePath & sFileName)
                Exit Function
            End If

            System.IO.File.Delete(sFilePath & sFileName)

            DeleteFileFromLocalDisk = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region


#Region "Load a File Into a Datatable"

    ''' <summary>
    ''' Reads a delimited text file into a DataTable. The first line supplies column names and each
    ''' later line becomes a row, with every value held as a string. With no delimiter given, both
    ''' comma and tab split fields, and TextFieldParser handles quoted fields and trims whitespace.
    ''' Any failure returns an empty table. typConnection is optional, so when it is Nothing errors
    ''' go unreported.
    ''' </summary>
    Public Shared Function LoadFileIntoDataTable(sPath As String, Optional sDelimiter As String = "", Optional typConnection As IConnectionVars = Nothing) As DataTable

        Dim dtFileAsDT As New DataTable

        Try

            Dim sDelimiters() As String

            ' Check if no delimiter is passed in
            If sDelimiter = "" Then
                ' Assume that a csv or txt file can have , or tab delimiters
                sDelimiters = New String() {",", vbTab}
            Else
                ' Just use the delimiter that was passed in
                sDelimiters = New String() {sDelimiter}
            End If

            ' Open the file with a text parser
            Using theFile As New Microsoft.VisualBasic.FileIO.TextFieldParser(sPath) With {
                .HasFieldsEnclosedInQuotes = True,
                .Delimiters = sDelimiters,
                .TextFieldType = FileIO.FieldType.Delimited,
                .TrimWhiteSpace = True
               }

                ' Assume that the first line has the column headings,
                ' then read that line and add its fields as columns to the datatable
                theFile.ReadFields.ToList.ForEach(
                    Sub(x)
                        ' Columns.Add(name) creates string columns. A repeated heading throws
                        ' DuplicateNameException, which abandons the load and yields an empty
                        ' table.
                        dtFileAsDT.Columns.Add(x)
                    End Sub
                )

                ' Set all columns defined in the DataTable to allow null values
                dtFileAsDT.Columns.Cast(Of DataColumn).ToList.ForEach(
                    Sub(x)
                        x.AllowDBNull = True
                    End Sub
                )

                ' Loop through the fields and add
                ' to datatable
                Do While Not theFile.EndOfData
                    ' A field made only of Chr(0) is stored as null. A line with more fields than
                    ' headings makes Rows.Add throw, ending the load with an empty table, while a
                    ' line with fewer fields leaves the trailing columns null.
                    dtFileAsDT.Rows.Add(theFile.ReadFields().Select(Function(x) If(x.ToString() <> Chr(0), x.ToString(), Nothing)).ToArray)

                Loop

            End Using

        Catch ex As Exception

            ' The null-conditional call means nothing is reported when no connection was supplied;
            ' the empty table is still returned.
            typConnection?.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New DataTable

        End Try

        Return dtFileAsDT

    End Function

    ''' <summary>
    ''' Works like LoadFileIntoDataTable but the file has no heading line. Columns are named after
    ''' T's public properties, in the order GetProperties returns them, and every line, the first
    ''' included, is a data row. Only T's property names are used, not their types, so all values
    ''' stay strings.
    ''' </summary>
    Public Shared Function LoadFileIntoDataTable_NoHeader(Of T)(sPath As String, sDelimiter As String, typConnection As IConnectionVars) As DataTable

        Dim dtFileAsDT As New DataTable

        Try

            Dim sDelimiters() As String

            ' Check if no delimiter is passed in
            If sDelimiter = "" Then
                ' Assume that a csv or txt file can have , or tab delimiters
                sDelimiters = New String() {",", vbTab}
            Else
                ' Just use the delimiter that was passed in
                sDelimiters = New String() {sDelimiter}
            End If

            ' Open the file with a text parser
            Using theFile As New Microsoft.VisualBasic.FileIO.TextFieldParser(sPath) With {
                .HasFieldsEnclosedInQuotes = True,
                .Delimiters = sDelimiters,
                .TextFieldType = FileIO.FieldType.Delimited,
                .TrimWhiteSpace = True
               }

                ' Create a column for each property of the type
                GetType(T).GetProperties().ToList().ForEach(
                    Sub(x)
                        dtFileAsDT.Columns.Add(x.Name)
                    End Sub
                )

                ' Set all columns defined in the DataTable to allow null values
                dtFileAsDT.Columns.Cast(Of DataColumn).ToList.ForEach(
                    Sub(x)
                        x.AllowDBNull = True
                    End Sub
                )

                ' Loop through the fields (the first line is data) and add
                ' to datatable
                Do While Not theFile.EndOfData
                    Dim row As DataRow = dtFileAsDT.NewRow
                    Dim values As List(Of String) = theFile.ReadFields().ToList
                    Dim i As Integer = 0
                    For Each val As String In values
                        ' Fields are mapped by position: field i goes into column i. A line with
                        ' more fields than T has properties throws, returning an empty table, and
                        ' shorter lines leave trailing columns null. Unlike the header version,
                        ' Chr(0) fields are kept as they are.
                        row(i) = val
                        i += 1
                    Next
                    dtFileAsDT.Rows.Add(row)

                Loop

            End Using


        Catch ex As Exception

            ' Unlike the header version, this dereferences typConnection without a null check.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New DataTable

        End Try

        Return dtFileAsDT

    End Function

#End Region


#Region "Append 0 To Numbers <10"

    ''' <summary>
    ''' Pads to two digits by prefixing "0" and keeping the last two characters: 7 gives "07", and
    ''' 12 gives "012", then "12". Wider numbers keep only their last two digits, so 123 gives "23".
    ''' The method is not Shared, so it needs an instance of the class.
    ''' </summary>
    Public Function AppendZeroToNumberIfUnderTen(iNumber As Integer, typConnection As IConnectionVars) As String
        Dim sNumber As String = iNumber.ToString
        Try

            sNumber = "0" & sNumber
            sNumber = Right(sNumber, 2)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sNumber

    End Function

#End Region


#Region "Text to PDF"
    ''' <summary>
    ''' Turns text into a PDF. It reads the format and page size from the TEXT_TO_PDF_PRINT_FORMAT
    ''' parameter entry whose code is sTextToPDFParamFormat, wraps the contents into pages with
    ''' WrapText (no page limit, starting at character 1), puts each page into the format by
    ''' replacing the contents token, and passes the array to PrintToPDF. The font defaults to Arial
    ''' 10pt.
    ''' </summary>
    Public Shared Sub PrintTextFileToPDF(sFilePath As String, sContents As String, typConnection As IConnectionVars, Optional sTextToPDFParamFormat As String = "Default", Optional sTokenToReplaceInPrintFormat As String = "%Contents%", Optional fntFont As Font = Nothing, Optional bRemoveBadCharacters As Boolean = True)

        'Print a text file to a PDF, using the print format, page height and page width from the parameter file (with default page sizes).

        Try
            Dim lstContents As New List(Of String)
            Dim pvPrintView As New Print_Preview.PrintPreview(False)

            If fntFont Is Nothing Then
                fntFont = New Drawing.Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point)
            End If

            Dim sTextToPDFFormat As String = clsParamVar.GetValue(typConnection, "TEXT_TO_PDF_PRINT_FORMAT", ReturnTypes.Code, sTextToPDFParamFormat, ReturnTypes.ID, True, False)
            Dim sPageHeight As String = clsParamVar.GetValue(typConnection, "TEXT_TO_PDF_PRINT_FORMAT", ReturnTypes.Code, sTextToPDFParamFormat, ReturnTypes.Code, True, False)
            Dim sPageWidth As String = clsParamVar.GetValue(typConnection, "TEXT_TO_PDF_PRINT_FORMAT", ReturnTypes.Code, sTextToPDFParamFormat, ReturnTypes.Code, True, False)

            ' Empty lookups fall back to 297 by 200, read as millimetres by WrapText. A
            ' non-numeric value makes CDec throw, which is reported, and no PDF is written.
            If sPageHeight = "" Then
                sPageHeight = "297"
            End If

            If sPageWidth = "" Then
                sPageWidth = "200"
            End If

            Dim lstWrappedLines As List(Of String) = WrapText(sContents, CDec(sPageWidth), CDec(sPageHeight), fntFont, typConnection, 0, 1, , bRemoveBadCharacters)

            'Add the specific text to the textline
            For Each sLine As String In lstWrappedLines
                ' Page text is already HTML-encoded by WrapText, so the format may be markup.
                lstContents.Add(sTextToPDFFormat.Replace(sTokenToReplaceInPrintFormat, sLine))
            Next

            pvPrintView.PrintToPDF(sFilePath, lstContents.ToArray, typConnection.chlHandler.ApplicationObject, New Hashtable, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region


#Region "Functions for handling signatures"

    ''' <summary>
    ''' Looks up a display name by numeric user ID. It returns the trimmed Name, or the trimmed
    ''' Username when Name is blank. The result is "" when the ID is not an integer, no row matches,
    ''' or the query fails.
    ''' </summary>
    Public Shared Function GetUserNameText(sUserID As String, typConnection As IConnectionVars) As String
        Dim sName As String = String.Empty
        Try
            Dim ds As DataSet
            Dim sSQL As String = ""

            Dim lUserID As Long
            If Not Long.TryParse(sUserID, lUserID) Then
                Return sName
            End If

            ' Only the parsed Long is concatenated, so the statement receives a plain number and
            ' never the raw input string.
            sSQL = " SELECT ID, Username, Name FROM [USER] Where ID = " & lUserID.ToString()

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case Is = TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Is = TrueFalseErrorType.NotErr
                    ' Only the first returned row is used, relying on ID identifying a single
                    ' user.
                    If ds.Tables(0).Rows(0).Item("Name").ToString().Trim() = "" Then
                        sName = ds.Tables(0).Rows(0).Item("Username").ToString().Trim()
                    Else
                        sName = ds.Tables(0).Rows(0).Item("Name").ToString().Trim()
                    End If

                Case Is = TrueFalseErrorType.True
                    'UserID is not specified, nothing is found in the DB
                    sName = ""
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sName
    End Function
    ''' <summary>
    ''' Builds sign-off text such as "&lt;name&gt; on &lt;date formatted with sDateFormat&gt;". A
    ''' supervisor ID of 0 returns "". A date in year 1900 or earlier, including an unset Date (year
    ''' 1), leaves out the " on ..." part, so only the name remains. An empty format falls back to
    ''' "DATE_AndTime".
    ''' </summary>
    Public Shared Function GetSupervisorSignDetail(lSupervisorID As Long, dtOnDate As Date, sDateFormat As String, typConnection As IConnectionVars) As String
        Dim sSign As String = ""
        Try
            If lSupervisorID = 0 Then Return sSign

            If sDateFormat = "" Then
                sDateFormat = "DATE_AndTime"
            End If

            ' The Long is implicitly converted to its digit string, which GetUserNameText then
            ' parses back into a number.
            Dim sSupervisorName As String = GetUserNameText(lSupervisorID, typConnection)

            Dim sTimeStamp As String = ""
            If dtOnDate.Year > 1900 Then
                sTimeStamp = " on " & typConnection.mlpProcessor.FormatDate(dtOnDate, sDateFormat)
            End If

            sSign = sSupervisorName + sTimeStamp

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSign
    End Function


#End Region

End Class
