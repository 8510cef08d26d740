' Exports the rows of a stored query for one invoice as a comma-separated text file.
' CreateAttachment looks up the query text by name through clsGridInfo, fills in the %LangID% and
' %InvoiceID% placeholders and runs it. It then keeps, drops or renames the SKU_ByDebtor column
' according to the debtor flag read by ShowSKUInInvoiceAttachment. CreateFileFromDataSet cleans
' the target path with GetValidFilePathAndName, opens a fresh file through CreateFile and writes a
' header line plus one line per row, with every value in double quotes. Errors are reported
' through typConnection.chlHandler and reach the caller as a False result.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class clsInvoiceAttachment

    ''' <summary>
    ''' Returns True only when the named query returns at least one row and the whole file is
    ''' written. Every other outcome returns False.
    ''' </summary>
    Public Shared Function CreateAttachment(lInvoiceID As Long, sFilePathAndName As String, sSQLName As String, ByVal typConnection As IConnectionVars) As Boolean
        CreateAttachment = False

        Try
            Dim sSQLStatement As String = ""
            Dim dtsDataset As DataSet
            ' The debtor flag is read before the main query runs, so the column decision is
            ' already known when the data arrives.
            Dim bShowSKU As Boolean = ShowSKUInInvoiceAttachment(lInvoiceID, typConnection)
            ' Only the SQL_Statement of the grid entry whose Name matches sSQLName is used, and
            ' the name is passed through Str2SQL first.
            sSQLStatement = clsGridInfo.GetSQLStatement(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sSQLName), typConnection).SQL_Statement

            ' When no language object is present, language ID 1 is used. Both replacements are
            ' literal text swaps, so a statement without these placeholders passes through
            ' unchanged.
            sSQLStatement = sSQLStatement.Replace("%LangID%", If(typConnection.chlHandler.Language Is Nothing, 1, typConnection.chlHandler.Language.CurrentLanguageID))
            sSQLStatement = sSQLStatement.Replace("%InvoiceID%", lInvoiceID)

            With typConnection.dbcConnector
                dtsDataset = .GetDataSet(sSQLStatement)
                ' Only the False result (data present) leads to a file. Cancel reports the
                ' connector's error, and any other result leaves the function at False without a
                ' message.
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.False
                        ' Without the flag, the debtor-specific SKU column is removed so it never
                        ' reaches the file. With the flag, it is renamed to SKU, unless a SKU
                        ' column already exists, in which case both columns keep their own names.
                        If Not bShowSKU Then
                            If dtsDataset.Tables(0).Columns.Contains("SKU_ByDebtor") Then
                                dtsDataset.Tables(0).Columns.Remove("SKU_ByDebtor")
                            End If
                        ElseIf dtsDataset.Tables(0).Columns.Contains("SKU_ByDebtor") AndAlso Not dtsDataset.Tables(0).Columns.Contains("SKU") Then
                            dtsDataset.Tables(0).Columns("SKU_ByDebtor").ColumnName = "SKU"
                        End If
                        CreateAttachment = CreateFileFromDataSet(sFilePathAndName, dtsDataset, typConnection)
                    Case TrueFalseErrorType.Cancel
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the debtor's ShowSKUInInvoiceAttachment value through the invoice header's CustID.
    ''' Returns False when the invoice is not found or the query fails.
    ''' </summary>
    Private Shared Function ShowSKUInInvoiceAttachment(lInvoiceID As Long, ByVal typConnection As IConnectionVars) As Boolean
        ShowSKUInInvoiceAttachment = False

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT DTR.ShowSKUInInvoiceAttachment " & " FROM FMS_InvoiceHeader IVH "
            sSQL &= " JOIN Debtor DTR on DTR.ID = IVH.CustID "
            sSQL &= " WHERE IVH.ID = " & lInvoiceID

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then

                ' Only a first-row value that compares equal to "1" turns the flag on, and any
                ' other value leaves it False.
                If dtsDataset.Tables(0).Rows(0).Item(0) = "1" Then
                    ShowSKUInInvoiceAttachment = True
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Writes the first table of the dataset as quoted CSV. Returns True only if the cleaned path
    ''' is not empty, the dataset has rows, the file could be created and every line was written.
    ''' </summary>
    Private Shared Function CreateFileFromDataSet(sFilePathAndName As String, ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As Boolean
        CreateFileFromDataSet = False

        Dim objWriter As StreamWriter = Nothing
        Try

            'Check if Filepath is valid. if yes, clean the filename and change the filepath
            sFilePathAndName = GetValidFilePathAndName(sFilePathAndName, typConnection)

            'The filepath variable will contain a valid filepath if it could be created properly
            If sFilePathAndName <> "" Then
                ' An empty dataset returns False before any file is created or deleted.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                    'Try to create the file
                    Dim objFileStream As FileStream = CreateFile(sFilePathAndName, typConnection)

                    If Not objFileStream Is Nothing Then

                        ' ASCIIEncoding writes every character outside 7-bit ASCII as "?", so
                        ' accented text in names or descriptions does not survive in the file.
                        objWriter = New StreamWriter(objFileStream, New System.Text.ASCIIEncoding)

                        'write to the file
                        Dim sbBuffer As StringBuilder
                        Dim dtbTable As DataTable = dtsDataset.Tables(0)

                        sbBuffer = New StringBuilder()
                        For Each dtcColumn As DataColumn In dtbTable.Columns
                            ' Each name gets a leading comma, is wrapped in quotes, and has its
                            ' embedded quotes doubled. Substring(1) then drops the first comma.
                            ' For example, columns ID and Amount build ,"ID","Amount", which is
                            ' written as "ID","Amount".
                            sbBuffer.Append(",""" & dtcColumn.ColumnName.Replace("""", """""") & """")
                        Next
                        objWriter.WriteLine(sbBuffer.ToString.Substring(1))

                        For Each dtrRow As DataRow In dtbTable.Rows
                            sbBuffer = New StringBuilder()
                            For iColumn As Integer = 0 To dtbTable.Columns.Count - 1
                                ' Values are taken by position, so they line up with the header.
                                ' DBNull turns into an empty quoted field "".
                                sbBuffer.Append(",""" & dtrRow(iColumn).ToString.Replace("""", """""") & """")
                            Next
                            objWriter.WriteLine(sbBuffer.ToString.Substring(1))
                        Next
                        dtbTable = Nothing

                        ' Closing the writer also flushes it and closes the FileStream it wraps.
                        objWriter.Close()

                        'Succesfully wrote records to the file
                        CreateFileFromDataSet = True
                    End If

                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' After an error, the writer is closed if it had been created, so the file is not left
            ' locked.
            If Not objWriter Is Nothing Then
                objWriter.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed path with numbered brackets and the characters ? * | &gt; &lt; and
    ''' double quote removed, or "" for blank input or an error. Colons and backslashes are kept, so
    ''' drive letters and folders survive. The bracket patterns match only one or two digits:
    ''' "Invoice (3).csv" becomes "Invoice .csv", "(12)" is removed, but "(123)" matches neither
    ''' pattern and stays. The removal applies to folder names as well as the file name.
    ''' </summary>
    Private Shared Function GetValidFilePathAndName(sFilePathAndName As String, ByVal typConnection As IConnectionVars) As String
        GetValidFilePathAndName = ""

        Try
            sFilePathAndName = sFilePathAndName.Trim

            If sFilePathAndName <> "" Then

                'Remove numbered brackets such as (1) or (12)
                Dim oBracketRegexOne As New Regex("(\(\d\))", RegexOptions.ExplicitCapture)
                Dim oBracketRegexTwo As New Regex("(\(\d\d\))", RegexOptions.ExplicitCapture)
                sFilePathAndName = oBracketRegexOne.Replace(sFilePathAndName, "")
                sFilePathAndName = oBracketRegexTwo.Replace(sFilePathAndName, "")

                sFilePathAndName = Replace(sFilePathAndName, "?", "")
                sFilePathAndName = Replace(sFilePathAndName, "*", "")
                sFilePathAndName = Replace(sFilePathAndName, "|", "")
                sFilePathAndName = Replace(sFilePathAndName, ">", "")
                sFilePathAndName = Replace(sFilePathAndName, "<", "")
                sFilePathAndName = Replace(sFilePathAndName, Chr(34), "")
                GetValidFilePathAndName = sFilePathAndName

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Replaces any existing file with a new empty one and returns the open stream, which the
    ''' caller must close. If the delete fails, a message is shown and File.Create is still
    ''' attempted. If that throws, the error is reported and Nothing is returned, which
    ''' CreateFileFromDataSet treats as failure.
    ''' </summary>
    Private Shared Function CreateFile(sFilePathAndName As String, ByVal typConnection As IConnectionVars) As FileStream
        CreateFile = Nothing

        Try
            If File.Exists(sFilePathAndName) Then
                Try
                    File.Delete(sFilePathAndName)
                Catch ex As Exception 'At this point no more efforts are made to file access. If unsuccessful, filehandle is unavailable.
                    typConnection.chlHandler.MLMsg_Handler("clsExportClass_1", MsgBoxStyle.Exclamation, New String() {sFilePathAndName})
                End Try
            End If

            CreateFile = File.Create(sFilePathAndName)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
