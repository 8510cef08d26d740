' Shared helpers the document mailers use to fill merge fields and find receivers.
' ReplaceHashValues swaps each dictionary key for its value, ignoring case, one key at a time. For
' debtors and creditors, the receiver lookups first check the record's comms details for an e-mail
' type set for the mailing type and fall back to the caller's receiver type. The result is then
' passed to clsEmail.GetReceiverEmailByTypeOrDefault. Prospects skip the comms details lookup, and
' support notes resolve to their debtor.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Helpers the clsEmail_* document mailers share: merge-field replacement and the receivers of a
''' debtor, creditor, prospect or support note for a mailing type.
''' </summary>
Public Class clsEmail_Common

    ''' <summary>Each key of htValues (e.g. "&lt;&lt;CONSIGNMENTNO&gt;&gt;") found in sText is replaced by its value.</summary>
    Public Shared Function ReplaceHashValues(ByVal sText As String, ByVal htValues As IDictionary, ByVal typConnection As IConnectionVars) As String
        ' This plain-text overload inserts values as they are, with no HTML encoding.
        Return ReplaceHashValues(sText, htValues, False, typConnection)
    End Function

    ''' <summary>With bHtml the values are HTML-encoded and their line breaks become &lt;br&gt;, for a HTML body.</summary>
    Public Shared Function ReplaceHashValues(ByVal sText As String, ByVal htValues As IDictionary, ByVal bHtml As Boolean, ByVal typConnection As IConnectionVars) As String
        ' A Nothing text is treated as "", so callers always get a string back.
        Dim sReturn As String = If(sText, "")
        Try
            If htValues Is Nothing Then Return sReturn
            ' Hashtable order is not fixed. A value that itself contains another key may or may
            ' not be replaced later.
            For Each dicEntry As DictionaryEntry In htValues
                Dim sKey As String = If(dicEntry.Key, "").ToString
                If sKey = "" Then Continue For
                Dim sValue As String = If(dicEntry.Value Is Nothing, "", dicEntry.Value.ToString)
                ' Encoding runs before the break replacement, so the inserted <br> tags stay
                ' unencoded. CRLF is handled before a lone LF, so one break becomes one <br>. For
                ' example, "A & B" then CRLF then "C" becomes "A &amp; B<br>C".
                If bHtml Then sValue = System.Net.WebUtility.HtmlEncode(sValue).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
                ' CompareMethod.Text makes "<<refno>>" in the text match the key "<<REFNO>>".
                ' Start 1 with count -1 replaces every occurrence.
                sReturn = Microsoft.VisualBasic.Strings.Replace(sReturn, sKey, sValue, 1, -1, CompareMethod.Text)
            Next
        Catch ex As Exception
            ' After an error, the text as replaced so far is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' The e-mail type the record's comms details ([sTable]: sKeyColumn, ExportMailingTypeID,
    ''' EmailTypeID) name for the mailing type; lDefaultTypeID when they name none.
    ''' </summary>
    Private Shared Function GetCommsEmailTypeID(ByVal sTable As String, ByVal sKeyColumn As String, ByVal lReferenceID As Long, ByVal lTemplateForID As Long, ByVal lDefaultTypeID As Long, ByVal typConnection As IConnectionVars) As Long
        ' sTable and sKeyColumn are spliced into the SQL, so callers pass fixed names. The IDs
        ' travel as parameters.
        Dim sSQL As String = "SELECT [EmailTypeID] FROM [" & sTable & "] WHERE [" & sKeyColumn & "] = @ReferenceID AND [ExportMailingTypeID] = @TemplateForID"
        Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ReferenceID", lReferenceID}, {"@TemplateForID", lTemplateForID}})
        ' Only the first row counts. A NULL, zero or negative EmailTypeID falls back to the
        ' default. For example, a debtor whose comms row gives type 4 for this mailing type uses
        ' 4, and a debtor with no row uses lReceiverEmailTypeID.
        If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType._False AndAlso Not IsDBNull(dtsData.Tables(0).Rows(0)(0)) AndAlso CLng(dtsData.Tables(0).Rows(0)(0)) > 0 Then
            Return CLng(dtsData.Tables(0).Rows(0)(0))
        End If
        Return lDefaultTypeID
    End Function

    Public Shared Function GetDebtor_ReceiverEmail(ByVal lDebtorID As Long, ByVal lTemplateForID As Long, ByVal lReceiverEmailTypeID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lUserID As Long = 0) As List(Of cls_Email)
        Try
            ' Any exception in either lookup is reported and gives an empty receiver list.
            Dim lTypeID As Long = GetCommsEmailTypeID("DebtorCommsDetails", "DebtorID", lDebtorID, lTemplateForID, lReceiverEmailTypeID, typConnection)
            Return clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.DEBTOR, lDebtorID, lTypeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New List(Of cls_Email)
    End Function

    Public Shared Function GetCreditor_ReceiverEmail(ByVal lCreditorID As Long, ByVal lTemplateForID As Long, ByVal lReceiverEmailTypeID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lUserID As Long = 0) As List(Of cls_Email)
        Try
            Dim lTypeID As Long = GetCommsEmailTypeID("CreditorCommsDetails", "CreditorID", lCreditorID, lTemplateForID, lReceiverEmailTypeID, typConnection)
            Return clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.CREDITOR, lCreditorID, lTypeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New List(Of cls_Email)
    End Function

    Public Shared Function GetProspect_ReceiverEmail(ByVal lProspectID As Long, ByVal lTemplateForID As Long, ByVal lReceiverEmailTypeID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lUserID As Long = 0) As List(Of cls_Email)
        ' There is no Try here, so exceptions from the lookup reach the caller.
        Return clsEmail.GetReceiverEmailByTypeOrDefault(ReferenceType.PROSPECT, lProspectID, lReceiverEmailTypeID, typConnection)
    End Function

    ''' <summary>The support note's debtor's receivers for the mailing type.</summary>
    Public Shared Function GetSupportNote_ReceiverEmail(ByVal typSupportNote As cls_Support_Notes, ByVal lTemplateForID As Long, ByVal lReceiverEmailTypeID As Long, ByVal typConnection As IConnectionVars, Optional ByVal typEmailLogLine As cls_EmailLogLines = Nothing) As List(Of cls_Email)
        ' A note without a debtor (DebtorID 0 or below) returns an empty list without querying.
        If typSupportNote Is Nothing OrElse typSupportNote.DebtorID <= 0 Then Return New List(Of cls_Email)
        Return GetDebtor_ReceiverEmail(typSupportNote.DebtorID, lTemplateForID, lReceiverEmailTypeID, typConnection)
    End Function

End Class
