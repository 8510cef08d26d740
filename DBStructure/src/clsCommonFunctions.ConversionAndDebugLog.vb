Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization
Imports PdfSharp
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Reflection

Partial Public Class clsCommonFunctions

#Region " Data Type Conversion "
	''' <summary>
	''' Converts DataTable to List of T, using reflection to populate the elements within a DataTable
	''' row with those within a collection of objects of class T
	''' <example>
	''' cmbPayers.Properties.DataSource = clsCommonFunctions.ConvertDataTableToList(Of cls_PAYER)(dtbPayers, conTemp)
	''' </example>
	''' </summary>
	Public Shared Function ConvertDataTableToList(Of T)(ByVal dt As DataTable,
														typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of T)
		Dim data As New List(Of T)
		Try
			' An exception stops at the failing row. The rows converted before it are still
			' returned.
			For Each row As DataRow In dt.Rows
				Dim item As T = ConvertDataRowToType(Of T)(row, typConnection)
				data.Add(item)
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return data
	End Function

	'Convert a dataview to a CSV attachment
	''' <summary>
	''' Convert a dataview to a CSV attachment
	''' </summary>
	Public Shared Function ConvertDataViewToCSVAttachment(Of T)(ByVal sSeparator As String, ByVal dv As DataView,
																ByVal bExportHeader As Boolean, ByVal sFileName As String,
																typConnection As LANTAVIA.Interfaces.IConnectionVars) As System.Net.Mail.Attachment
		Dim email_attachment As System.Net.Mail.Attachment = Nothing

		Try
			' The CSV therefore holds only the rows visible through the view, in the view's
			' order. Nothing is returned on failure.
			Dim lstNew As List(Of T) = ConvertDataViewToList(Of T)(dv, typConnection)
			email_attachment = ConvertListToCSVAttachment(Of T)(sSeparator, lstNew, typConnection, bExportHeader, sFileName)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return email_attachment
	End Function

	''' <summary>
	''' Converts DataView to List of T, using reflection to populate the elements within a DataTable
	''' row with those within a collection of objects of class T
	''' <example>
	''' cmbPayers.Properties.DataSource = clsCommonFunctions.ConvertDataViewToList(Of cls_PAYER)(dv, conTemp)
	''' </example>
	''' </summary>
	Public Shared Function ConvertDataViewToList(Of T)(ByVal dv As DataView, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of T)
		Dim data As New List(Of T)
		Try
			' This uses a copy of the view's rows, so the view's RowFilter and Sort are honoured.
			' Only visible rows are returned, in view order.
			data = ConvertDataTableToList(Of T)(dv.ToTable(), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return data
	End Function

	Public Shared Function ConvertClassToXML(Of T)(ByVal objInstanceToSerialise As T, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sOutputXML As String = ""
		Try
			' This returns "" on failure.
			Dim x As New XmlSerializer(GetType(T))
			Dim setting As New XmlWriterSettings
			setting.Encoding = System.Text.Encoding.UTF8
			Dim stream As Stream = New MemoryStream()
			Using w As XmlWriter = XmlWriter.Create(stream, setting)
				x.Serialize(w, objInstanceToSerialise)
				' The read happens while the writer is still open. It takes what Serialize has
				' written, rewound to the start.
				stream.Position = 0
				sOutputXML = New StreamReader(stream).ReadToEnd()
			End Using
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sOutputXML
	End Function

	''' <summary>
	''' Converts the first (root) element within an XML document to an class instance of type T
	''' </summary>
	Public Shared Function ConvertXMLToClass(Of T)(ByVal sInputUri As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Object
		Dim typState As T
		Try
			Dim x As New XmlSerializer(GetType(T))
			' sInputUri is a path or URI that XmlReader opens, not XML text. Nothing is returned
			' on failure.
			Using r As XmlReader = XmlReader.Create(sInputUri)
				typState = x.Deserialize(r)
			End Using
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typState
	End Function
#End Region

	''' <summary>
	''' sFile1 may be empty or missing, and then only sFile2's pages are added. sFile2 must exist,
	''' or False is returned with nothing written.
	''' </summary>
	Public Shared Function MergePDFFiles(ByVal sFile1 As String, ByVal sFile2 As String, ByVal sResultantFile As String,
										 ByRef bIOException As Boolean,
										 typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bMergeSucess As Boolean = False
		Try
			Dim outputDocument As PdfDocument
			Dim inputDocumentOne As PdfDocument = Nothing
			Dim inputDocumentTwo As PdfDocument = Nothing

			'Must have two files to proceed
			If File.Exists(sFile2) = False Then
				Exit Function
			End If

			'And they must be pdf files
			If (sFile1 <> "" And Path.GetExtension(sFile1).ToLower <> ".pdf") Or
				Path.GetExtension(sFile2).ToLower <> ".pdf" Then
				Exit Function
			End If

			If sFile1 <> "" Then
				If File.Exists(sFile1) Then
					' Import mode is what lets pages be added to another document.
					inputDocumentOne = PdfReader.Open(sFile1, PdfDocumentOpenMode.Import)
				End If
			End If

			inputDocumentTwo = PdfReader.Open(sFile2, PdfDocumentOpenMode.Import)

			'If the resultant file exists, open it for modification
			If File.Exists(sResultantFile) Then
				outputDocument =
					PdfReader.Open(sResultantFile, PdfDocumentOpenMode.Modify)
			Else
				outputDocument = New PdfDocument
			End If
			' The output takes the PDF version of the second input.
			outputDocument.Version = inputDocumentTwo.Version

			'Put the first document into the output document
			If inputDocumentOne IsNot Nothing Then
				For Each page In inputDocumentOne.Pages
					outputDocument.AddPage(page)
				Next
			End If

			'Put the second document into the output document
			For Each page In inputDocumentTwo.Pages
				outputDocument.AddPage(page)
			Next
			outputDocument.Save(sResultantFile)
			outputDocument.Close()
			bMergeSucess = True
		Catch ioEX As InvalidOperationException
			bIOException = False
			bMergeSucess = False
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
												 GetDetailedErrorException(ioEX.Message, sFile1, sFile2, sResultantFile, typConnection),
												 MsgBoxStyle.Critical)

		Catch fmtEx As PdfSharp.Pdf.IO.PdfReaderException
			bIOException = False
			bMergeSucess = False
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
												 GetDetailedErrorException(fmtEx.Message, sFile1, sFile2, sResultantFile, typConnection),
												 MsgBoxStyle.Critical)

		Catch psEX As PdfSharpException
			bIOException = False
			bMergeSucess = False
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
												 GetDetailedErrorException(psEX.Message, sFile1, sFile2, sResultantFile, typConnection),
												 MsgBoxStyle.Critical)

		Catch ioEX As IOException
			bIOException = True
			bMergeSucess = False
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
												 GetDetailedErrorException(ioEX.Message, sFile1, sFile2, sResultantFile, typConnection),
												 MsgBoxStyle.Critical)

		Catch ex As Exception
			bIOException = False
			bMergeSucess = False
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
												 GetDetailedErrorException(ex.Message, sFile1, sFile2, sResultantFile, typConnection),
												 MsgBoxStyle.Critical)

		End Try
		Return bMergeSucess
	End Function


	Private Shared Function GetDetailedErrorException(ByVal sMessage As String, ByVal sFile1 As String, ByVal sFile2 As String, ByVal sResultantFile As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Try
			Return "" & sMessage & vbCrLf & vbCrLf &
			"File 1: " & sFile1 & vbCrLf &
			"File 2: " & sFile2 & vbCrLf &
			"Destination: " & sResultantFile & vbCrLf
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return ""
		End Try
	End Function


	''' <summary>
	''' Writes a debug message to the Visual Studio Output(ctrl + alt + O) window
	''' </summary>
	''' <param name="sMessage">Message to write</param>
	''' <param name="sFilePath">Automatically added by the compiler. Full path and filename of the file code is called from</param>
	''' <param name="iLineNumber">Automatically added by the compiler: Line number the call is happening from</param>
	''' <param name="sMemberName">Automatically added by the compiler: Method name the call is happening from</param>
	''' <remarks>Compile with conditional compilation constant DEBUG</remarks>
	Public Shared Sub DebugWriteline(ByVal Optional sMessage As String = "",
									 <System.Runtime.CompilerServices.CallerFilePath> ByVal Optional sFilePath As String = Nothing,
									 <System.Runtime.CompilerServices.CallerLineNumber> ByVal Optional iLineNumber As Integer = 0,
									 <System.Runtime.CompilerServices.CallerMemberName> ByVal Optional sMemberName As String = Nothing)

		' Debug.WriteLine only compiles into DEBUG builds. The caller file, line and member are
		' accepted but not written.
		Debug.WriteLine("The message is: " & sMessage)
	End Sub
	''' <summary>
	''' Writes a debug message naming the procedure it comes from.
	''' </summary>
	Public Shared Sub DebugWriteline(ByVal sMessage As String, ByVal sSubName As String)
		Debug.WriteLine("The message is: " & sSubName & ": " & sMessage)
	End Sub
	''' <summary>
	''' Writes a debug message to the Debug Log table
	''' </summary>
	''' <param name="sMessage">Message to write</param>
	''' <param name="sFilePath">Automatically added by the compiler.  Full path and filename of the file code is called from</param>
	''' <param name="iLineNumber">Automatically added by the compiler: Line number the call is happening from</param>
	''' <param name="sMemberName">Automatically added by the compiler: Method name the call is happening from</param>
	''' <example>
	''' clsCommonFunctions.LogDebugMessage("This is a log entry")
	''' </example>
	Public Shared Sub LogDebugMessage(ByVal sMessage As String, typConnection As LANTAVIA.Interfaces.IConnectionVars,
									  <System.Runtime.CompilerServices.CallerFilePath> ByVal Optional sFilePath As String = Nothing,
									  <System.Runtime.CompilerServices.CallerLineNumber> ByVal Optional iLineNumber As Integer = 0,
									  <System.Runtime.CompilerServices.CallerMemberName> ByVal Optional sMemberName As String = Nothing)
		Try
			' Without a connection and handler there is nowhere to store or report the entry, so
			' nothing is logged.
			If typConnection Is Nothing Then
				Exit Sub
			End If
			If typConnection.chlHandler Is Nothing Then
				Exit Sub
			End If
			Dim dbgLog As New LANTAVIA.Entities.cls_DebugLog
			' A handler UserID of zero or less falls back to the security object's user.
			If typConnection.chlHandler.UserID > 0 Then
				dbgLog.UserID = typConnection.chlHandler.UserID
			Else
				dbgLog.UserID = typConnection.chlHandler.SecurityObject.UserID
			End If
			dbgLog.LogWhen = Now
			dbgLog.Version = Application.ProductVersion
			' This keeps only the file name without ".vb", for example "C:\src\Forms\frmMain.vb"
			' becomes "frmMain".
			dbgLog.FilePath = sFilePath.Substring(sFilePath.LastIndexOf("\") + 1).Replace(".vb", "")
			dbgLog.LineNumber = iLineNumber
			dbgLog.MemberName = sMemberName
			dbgLog.DebugMessage = sMessage
			dbgLog.MachineName = Environment.MachineName

			' CallStack should start at the caller's frame. The trace is cut at the first mention
			' of this method's name, then past the end of that line, where vbCrLf is two
			' characters, hence the + 2.
			Dim sCallStack As String = Environment.StackTrace
			sCallStack = sCallStack.Substring(sCallStack.IndexOf(MethodBase.GetCurrentMethod.Name))
			sCallStack = sCallStack.Substring(sCallStack.IndexOf(vbCrLf) + 2)
			dbgLog.CallStack = sCallStack
			clsDebugLog.InsertDebugLog(dbgLog, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Shared Sub LogDebugMessageToFile(ByVal sLogToFilename As String, ByVal sMessage As String, typConnection As LANTAVIA.Interfaces.IConnectionVars,
											<System.Runtime.CompilerServices.CallerFilePath> ByVal Optional sFilePath As String = Nothing,
											<System.Runtime.CompilerServices.CallerLineNumber> ByVal Optional iLineNumber As Integer = 0,
											<System.Runtime.CompilerServices.CallerMemberName> ByVal Optional sMemberName As String = Nothing)
		Dim sWrite As String
		Try
			' An empty file name disables file logging.
			If sLogToFilename = "" Then
				Exit Sub
			End If
			sFilePath = sFilePath.Substring(sFilePath.LastIndexOf("\") + 1).Replace(".vb", "")
			' This gives one line per call, such as "PC01 @ <time> - frmMain (42), Sub Load:
			' message".
			sWrite = String.Format("{0} @ {1} - {2} ({3}), Sub {4}: {5}", Environment.MachineName, Now, sFilePath, iLineNumber, sMemberName, sMessage)
			' FileMode.Append creates the file if it is missing and otherwise adds to its end.
			Using outputFile As New StreamWriter(File.Open(sLogToFilename, FileMode.Append))
				outputFile.WriteLine(sWrite)
			End Using

		Catch ex As Exception
			' File logging works without a connection; errors are then dropped silently.
			If typConnection IsNot Nothing Then
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End If
		End Try
	End Sub

	''' <summary>
	''' Populates the elements within a structure of T with values from a DataRow
	''' </summary>
	Public Shared Sub PopulateStructureObject(ByVal typStructure As Object, ByVal rowSource As DataRow, typConnection As LANTAVIA.Interfaces.IConnectionVars)
		Dim lstProperties As List(Of PropertyInfo)
		Try
			lstProperties = typStructure.GetType.GetProperties.ToList
			For Each pInfo As PropertyInfo In lstProperties
				' Columns.Contains ignores case. A DBNull value leaves the property unchanged.
				If rowSource.Table.Columns.Contains(pInfo.Name) AndAlso
				  Not IsDBNull(rowSource.Item(pInfo.Name)) Then
					' On a type mismatch only String (via ToString) and Decimal (via CType) are
					' converted. Other mismatched properties are left untouched.
					If rowSource.Table.Columns(pInfo.Name).DataType <> pInfo.PropertyType Then
						If pInfo.PropertyType Is GetType(String) Then
							pInfo.SetValue(typStructure, rowSource.Item(pInfo.Name).ToString)
						ElseIf pInfo.PropertyType Is GetType(Decimal) Then
							pInfo.SetValue(typStructure, CType(rowSource.Item(pInfo.Name), Decimal))
						End If
					Else
						' A property without a setter throws here, and the remaining properties
						' stay unset.
						pInfo.SetValue(typStructure, rowSource.Item(pInfo.Name))
					End If
				End If
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Shared Sub PopulateDataRowWithStructureObject(ByVal typStructure As Object, ByVal rowSource As DataRow, typConnection As LANTAVIA.Interfaces.IConnectionVars, ParamArray sColumnsToAvoid() As String)
		Dim lstFields As List(Of FieldInfo)
		Dim sFieldName As String
		Try
			' Only public fields are written. A field "_Name" fills column "Name" when no "_Name"
			' column exists, and the exact field name is tried first.
			lstFields = typStructure.GetType.GetFields.ToList
			For Each objField As FieldInfo In lstFields
				sFieldName = objField.Name
				If sFieldName.StartsWith("_") Then
					sFieldName = sFieldName.Substring(1)
				End If
				If (rowSource.Table.Columns.Contains(objField.Name) Or rowSource.Table.Columns.Contains(sFieldName)) AndAlso
				 Not sColumnsToAvoid.Contains(objField.Name) Then
					If rowSource.Table.Columns.Contains(objField.Name) Then
						rowSource(objField.Name) = objField.GetValue(typStructure)
					Else
						rowSource(sFieldName) = objField.GetValue(typStructure)
					End If
				End If
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Populates a CheckedComboBox with values from a PARAM record and includes and ID and NameDesc column in the bound data view
	''' </summary>
	''' <param name="sParamName">Name of the paramm to bind to, e.g. REQUEST_TYPE</param>
	''' <example>
	'''  clsCommonFunctions.PopulateCheckedCombo(chkcmbIncludeRequestTypes, "REQUEST_TYPE", conTemp)
	''' </example>
	Public Shared Sub PopulateCheckedCombo(cmbCombo As DevExpress.XtraEditors.CheckedComboBoxEdit, ByVal sParamName As String, typConnection As LANTAVIA.Interfaces.IConnectionVars)
		Try
			' The view must expose ID and CodeAndDescription columns for the bindings below.
			Dim dvParam As DataView = clsParamVar.GetParamDataView(typConnection, sParamName, True, True)
			cmbCombo.Properties.DisplayMember = "CodeAndDescription"
			cmbCombo.Properties.ValueMember = "ID"
			cmbCombo.Properties.DataSource = dvParam
			' With List as the edit value type, the edit value holds the checked ID values rather
			' than a delimited string.
			cmbCombo.Properties.EditValueType = DevExpress.XtraEditors.Repository.EditValueTypeCollection.List
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub
	Public Shared Sub AddLine(Of T)(ByRef arr As T(), item As T)
		' ByRef is required because Array.Resize replaces the array. Every call copies the whole
		' array.
		Array.Resize(arr, arr.Length + 1)
		arr(arr.Length - 1) = item
	End Sub

	Public Shared Sub PopulateStructureField(ByVal typStructure As Object, ByVal sFieldName As String, ByVal objValue As Object, typConnection As LANTAVIA.Interfaces.IConnectionVars)
		Dim lstFields As List(Of FieldInfo)
		Try
			' Only a public field with an exactly matching name is set, and no match is a no-op.
			' For a boxed Structure, only the boxed object passed in changes.
			lstFields = typStructure.GetType.GetFields.ToList
			For Each fldInfo As FieldInfo In lstFields
				If fldInfo.Name = sFieldName Then
					fldInfo.SetValue(typStructure, objValue)
					Exit Sub
				End If
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Shared Sub CollapseNodeAndAllChildren(ByVal ndeNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode, typConnection As LANTAVIA.Interfaces.IConnectionVars)
		Try
			' Descendants are collapsed before their parent.
			For Each ndeChild As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode In ndeNode.Nodes
				If ndeChild.HasChildren Then
					CollapseNodeAndAllChildren(ndeChild, typConnection)
				End If
			Next
			ndeNode.Collapse(False)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	'Set the read only property of all columns on the grid gdvView except those passed in as the sColumnsToEnable parameter
	Public Shared Sub MakeReadonlyColumns(ByVal gdvView As LANTAVIAGrid.XtraDBGridView, typConnection As LANTAVIA.Interfaces.IConnectionVars, ParamArray sColumnsToEnable() As String)
		Try
			For Each clmTemp As DevExpress.XtraGrid.Columns.GridColumn In gdvView.Columns
				' Names match FieldName exactly. With no names given, every column becomes
				' read-only.
				If sColumnsToEnable.Contains(clmTemp.FieldName) Then
					clmTemp.OptionsColumn.ReadOnly = False
				Else
					clmTemp.OptionsColumn.ReadOnly = True
				End If
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	Public Shared Function GetImagingFormat(lImageFormatID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As ImageFormat
		Dim imgf As ImageFormat = ImageFormat.Bmp
		' IDs that resolve to no known format fall back to Bmp.
		Select Case clsParamVar.GetEnum(typConnection, "IMAGE_FORMAT", lImageFormatID, LANTAVIA.Enums.ReturnTypes.NumField1, False)
			Case LANTAVIA.Enums.EImageFormat.Jpeg
				imgf = ImageFormat.Jpeg
			Case LANTAVIA.Enums.EImageFormat.Gif
				imgf = ImageFormat.Gif
			Case LANTAVIA.Enums.EImageFormat.Tiff
				imgf = ImageFormat.Tiff
			Case LANTAVIA.Enums.EImageFormat.Png
				imgf = ImageFormat.Png
			Case LANTAVIA.Enums.EImageFormat.Bmp
				imgf = ImageFormat.Bmp
			Case Else
				imgf = ImageFormat.Bmp
		End Select
		Return imgf
	End Function

	Public Shared Function GetImagingFormatFromFormat(eFormat As LANTAVIA.Enums.EImageFormat, typConnection As LANTAVIA.Interfaces.IConnectionVars) As ImageFormat
		Dim imgf As ImageFormat = ImageFormat.Bmp
		Select Case eFormat
			Case LANTAVIA.Enums.EImageFormat.Jpeg
				imgf = ImageFormat.Jpeg
			Case LANTAVIA.Enums.EImageFormat.Gif
				imgf = ImageFormat.Gif
			Case LANTAVIA.Enums.EImageFormat.Tiff
				imgf = ImageFormat.Tiff
			Case LANTAVIA.Enums.EImageFormat.Png
				imgf = ImageFormat.Png
			Case LANTAVIA.Enums.EImageFormat.Bmp
				imgf = ImageFormat.Bmp
			Case Else
				imgf = ImageFormat.Bmp
		End Select
		Return imgf
	End Function

	''' <summary>
	''' Mapped columns are renamed in two passes. A direct rename could clash with a column that
	''' still holds its old name, for example when A maps to B and B maps to A, and
	''' DataColumnCollection rejects duplicate names. The suffix keeps every intermediate name
	''' unique.
	''' </summary>
	Public Shared Sub ImportMapColumnInToColumnOut(ByRef dtbImportFile As DataTable, ByRef sFormat As String, ByVal sParamTask As String, typConnection As clsConnectionVars)
		Try
			Dim sColumnIn, sTemp, sOutSuffix As String
			Dim sSQL As String
			sOutSuffix = "LANTAVIAReplacementText"
			Dim dtbColumns As DataTable
			sSQL = "SELECT TextField1 AS ColumnIn, TextField2 AS ColumnOut FROM PARAM WHERE PARAM = " & typConnection.dbcConnector.Str2SQL("IMPORT_MAP_COLUMNMAPPING") & " AND TextField3 = " & typConnection.dbcConnector.Str2SQL(sFormat) & " AND NumField2 = " & typConnection.dbcConnector.Str2SQL(sParamTask)
			dtbColumns = typConnection.dbcConnector.GetDataTable(sSQL)
			For Each rowTemp As DataRow In dtbColumns.Rows
				If Not IsDBNull(rowTemp("ColumnIn")) Then
					sColumnIn = rowTemp("ColumnIn").ToString.Trim
					' Dots in the mapped input name are matched as '#', so the import table's
					' columns must carry '#' where the mapping has '.'.
					sColumnIn = sColumnIn.Replace(".", "#")
					If dtbImportFile.Columns(sColumnIn) IsNot Nothing Then
						' If two mappings target the same ColumnOut, the second rename throws. The
						' handler then reports it, and the remaining mappings and the suffix
						' removal are skipped.
						sTemp = rowTemp("ColumnOut") & sOutSuffix
						dtbImportFile.Columns(sColumnIn).ColumnName = sTemp
					End If
				End If
			Next
			'Now remove the suffix
			For Each colTemp As DataColumn In dtbImportFile.Columns
				' This strips the suffix from every column, including an unmapped column whose
				' name happens to contain it.
				colTemp.ColumnName = colTemp.ColumnName.Replace(sOutSuffix, "")
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	End Class
