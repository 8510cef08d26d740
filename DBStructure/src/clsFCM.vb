Imports LANTAVIA.Interfaces
Imports System.Text
Imports LANTAVIA.Entities

''' <summary>
''' Builds the invoice export text: one header line per invoice, each followed by its detail lines,
''' all fixed width and ending in CRLF.
''' </summary>
Public Class clsFCM

#Region "Local Subs & Functions"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Adds the line header for an order.
    ''' </summary>
    ''' <param name="typFCMFile">[in] object including file creation properties and data.</param>
    ''' <param name="iCounter">[in] Counter in Header array.</param>
    ''' <param name="typConnection">[in] Connection object for Database connection.</param>
    ''' <remarks>
    '''     Called from 
    '''     	[GenerateFCMFile]
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetHeader(ByVal typFCMFile As cls_FCM_File, ByVal iCounter As Integer, ByVal typConnection As IConnectionVars) As StringBuilder

        ' Record layout: "N", type "T", "AU01", invoice number in 10 characters, date as yyyyMMdd,
        ' net amount, "AUD", gross amount, tax amount. On an exception the error is reported and
        ' passed on to the caller.
        Dim sbdString As New StringBuilder

        Try

            With sbdString
                .Append("N")
                .Append("T")
                .Append("AU01")
                ' Pads or cuts to exactly 10 characters after trimming. For example, "INV42"
                ' becomes "INV42" plus 5 spaces, and a 12-character number keeps its first 10.
                .Append(Left(typFCMFile.Header(iCounter).InvoiceNo.Trim & Space(10), 10))
                .Append(clsCommonFunctions.GetDateFormat(typFCMFile.Header(iCounter).InvoiceDate, typConnection, "yyyyMMdd"))
                .Append(clsCommonFunctions.GetNumberFormat(typFCMFile.Header(iCounter).TotalNetAmount, 13, 2, typConnection, False))
                .Append("AUD")
                .Append(clsCommonFunctions.GetNumberFormat(typFCMFile.Header(iCounter).TotalGrossAmount, 13, 2, typConnection, False))
                .Append(clsCommonFunctions.GetNumberFormat(typFCMFile.Header(iCounter).TotalTaxAmount, 13, 2, typConnection, False))
                .Append(vbCrLf)
            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Throw

        End Try

        Return sbdString

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Adds the line footer for a Transporter.
    ''' </summary>
    ''' <param name="typFCMFile">[in] object including file creation properties and data.</param>
    ''' <param name="typConnection">[in] Connection object for Database connection.</param>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetFooter(ByVal typFCMFile As cls_FCM_File, ByVal typConnection As IConnectionVars) As StringBuilder

        Dim sbdString As New StringBuilder

        Try

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sbdString

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Adds the line detail for a line.
    ''' </summary>
    ''' <param name="typFCMFile">[in] object including file creation properties and data.</param>
    ''' <param name="iHeaderCounter">[in] Counter in Header array.</param>
    ''' <param name="typConnection">[in] Connection object for Database connection.</param>
    ''' <remarks>
    '''     Called from 
    '''     	[GenerateFCMFile]
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetDetail(ByVal typFCMFile As cls_FCM_File, ByVal iHeaderCounter As Integer, ByVal typConnection As IConnectionVars) As StringBuilder

        ' Writes one "P" line for each detail whose _InvoiceID equals the header's. The whole
        ' Detail array is scanned per header, so details need not be grouped or sorted. Lines keep
        ' their array order, and a detail with no matching header is never written.
        Dim iCounter As Integer

        Dim sbdString As New StringBuilder

        Try

            For iCounter = 0 To typFCMFile.Detail.Length - 1

                If typFCMFile.Header(iHeaderCounter)._InvoiceID = typFCMFile.Detail(iCounter)._InvoiceID Then
                    With sbdString
                        .Append("N")
                        .Append("P")
                        .Append("AU01")
                        .Append(Left(typFCMFile.Header(iHeaderCounter).InvoiceNo.Trim & Space(10), 10))
                        .Append(clsCommonFunctions.GetDateFormat(typFCMFile.Header(iHeaderCounter).InvoiceDate, typConnection, "yyyyMMdd"))
                        ' The consignment number is fixed at 11 characters, trimmed, then padded
                        ' with spaces or cut.
                        .Append(Left(typFCMFile.Detail(iCounter).ConsignmentNo.Trim & Space(11), 11))
                        .Append("Z000")
                        .Append(clsCommonFunctions.GetNumberFormat(typFCMFile.Detail(iCounter).NetAmount, 13, 2, typConnection, False))
                        ' Tax code "F " only when the tax is exactly 0, otherwise "S ". Both codes
                        ' are 2 characters, so later fields keep their positions.
                        If typFCMFile.Detail(iCounter).TaxAmount = 0 Then
                            .Append("F ")
                        Else
                            .Append("S ")
                        End If
                        .Append("1")
                        .Append(clsCommonFunctions.GetNumberFormat(typFCMFile.Detail(iCounter).GrossAmount, 13, 2, typConnection, False))
                        .Append("AUD")
                        .Append(vbCrLf)
                    End With
                End If

            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sbdString

    End Function

#End Region

#Region "Enhanced Subs (Maintenance)"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Main Function to generates the FCM file.
    ''' </summary>
    ''' <param name="typFCMFile">[in] object including file creation properties and data.</param>
    ''' <param name="sRegisterNo">[in] Register Number, used in the export file name.</param>
    ''' <returns>
    '''     Boolean value.
    ''' </returns>
    ''' <remarks>
    '''     Calls
    '''     	<list type="bullet">
    '''     	    <item>
    '''     	        <description>GetHeader</description>
    '''     	    </item>
    '''     	    <item>
    '''     	        <description>GetDetail</description>
    '''     	    </item>
    '''     	</list>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GenerateFCMFile(ByRef typFCMFile As cls_FCM_File, ByVal sRegisterNo As String, ByVal typConnection As IConnectionVars) As Boolean

        ' Sets the export name, for example sRegisterNo "1234" gives "FCM_1234.txt". Lines are
        ' appended to the existing FileContent, so content already there is kept, and a second
        ' call writes every invoice again. Success is reported even when GetDetail handled an
        ' error of its own; an error in GetHeader makes the result False.
        Dim iHeaderCounter As Integer
        Dim sbdData As StringBuilder
        Dim blnSuccess As Boolean = False


        Try

            typFCMFile.Filename_ForExport = "FCM_" & sRegisterNo & ".txt"

            ' StringBuilder is a reference type, so appending to sbdData writes straight into
            ' typFCMFile.FileContent.
            sbdData = typFCMFile.FileContent

            For iHeaderCounter = 0 To typFCMFile.Header.Length - 1

                sbdData.Append(GetHeader(typFCMFile, iHeaderCounter, typConnection))
                sbdData.Append(GetDetail(typFCMFile, iHeaderCounter, typConnection))

            Next
            blnSuccess = True

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnSuccess

    End Function

#End Region

End Class
