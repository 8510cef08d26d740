' Maps rows of the DG_EPGDocument table to cls_DG_EPGDocument objects and back, and prints the
' stored PDF forms linked to a customer order. Reads go from GetDG_EPGDocument or
' GetDG_EPGDocumentList to GetSQL_DG_EPGDocument, then to the connector's GetDataSet, then to
' Populate_DG_EPGDocumentList. Inserts and updates build their SQL text and run it inside a
' transaction on the same connector. The PDF bytes travel as the @EPGImage parameter, while the
' other values are concatenated into the text. Errors are reported through the connection's
' chlHandler instead of being thrown, so callers get empty lists, blank objects, False or an EXEC
' LogCriticalError string.
Imports DevExpress.Pdf
Imports DevExpress.XtraPdfViewer
Imports System.IO
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports System.Drawing.Printing
Imports Print_Preview

''' <summary>
''' Every member except GetDetails is Shared and takes an IConnectionVars: its dbcConnector runs the
''' SQL and tracks the last error, and its chlHandler shows error messages.
''' </summary>
Public Class clsEPGDocument
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Builds one object per row of the dataset's first table, in row order. An exception part way
    ''' through, for example from a null mandatory column, is reported, and the rows converted
    ''' before it are still returned.
    ''' </summary>
    Public Shared Function Populate_DG_EPGDocumentList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_DG_EPGDocument)

        'declare function variables
        Dim typDG_EPGDocument As cls_DG_EPGDocument
        Dim lstDG_EPGDocument As New List(Of cls_DG_EPGDocument)

        Try

            ' Err reports the connector's stored exception and Dataset_Is_Empty leaves the list
            ' empty. Only False walks the rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) 'check for error
                Case TrueFalseErrorType.Err
                    'oops error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
                Case TrueFalseErrorType.Dataset_Is_Empty
                    'no orders
                    Exit Try
                Case TrueFalseErrorType.False

                    For Each drData As DataRow In dtsDataset.Tables(0).Rows
                        'new object
                        typDG_EPGDocument = New cls_DG_EPGDocument

                        'popuate object
                        typDG_EPGDocument.ID = drData.Item("ID") 'mandatory
                        ' ToString turns a DBNull Code or Description into an empty string, so
                        ' these two columns never throw on null.
                        typDG_EPGDocument.Code = drData.Item("Code").ToString
                        typDG_EPGDocument.Description = drData.Item("Description").ToString
                        ' The Document column is cast straight to a byte array and wrapped in a
                        ' new MemoryStream. A null Document therefore throws, and the Catch ends
                        ' the whole loop.
                        typDG_EPGDocument.Document = New System.IO.MemoryStream(CType(drData.Item("Document"), Byte()))
                        ' ID, EnteredByID, LastUserID and Active have no DBNull check. A null in
                        ' any of them throws like a null Document does.
                        typDG_EPGDocument.EnteredByID = drData.Item("EnteredByID") 'mandatory
                        ' The two date columns are assigned only when present. Otherwise the
                        ' property keeps the default that a new cls_DG_EPGDocument gives it.
                        If Not IsDBNull(drData.Item("DateEntered")) Then typDG_EPGDocument.DateEntered = drData.Item("DateEntered")
                        typDG_EPGDocument.LastUserID = drData.Item("LastUserID") 'mandatory
                        If Not IsDBNull(drData.Item("LastUpdated")) Then typDG_EPGDocument.LastUpdated = drData.Item("LastUpdated")
                        typDG_EPGDocument.Active = drData.Item("Active") 'mandatory

                        'add to collection
                        lstDG_EPGDocument.Add(typDG_EPGDocument)

                        'kill object
                        drData = Nothing

                    Next

            End Select 'dataset is empty

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)

        End Try

        ' The list is empty when the connector reported an error or the query returned no rows.
        Return lstDG_EPGDocument

    End Function

    ''' <summary>
    ''' Returns True only when both the execution and the commit succeed. A failed execution or
    ''' commit is rolled back and the connector's error is reported. An exception, including one
    ''' thrown after BeginTransaction, is also rolled back.
    ''' </summary>
    Public Shared Function UpdateDG_EPGDocument(ByVal typDG_EPGDocument As cls_DG_EPGDocument, ByVal typConnection As IConnectionVars) As Boolean

        'declare function variables
        Dim blnSuccessful As Boolean = False
        Dim SQL As String
        Dim dicParameters As New Hashtable

        Try
            typConnection.dbcConnector.BeginTransaction()
            'Add parameters to a hashtable
            dicParameters("@EPGImage") = typDG_EPGDocument.Document.ToArray

            ' When building the SQL fails, the text returned is the EXEC LogCriticalError call,
            ' and that call is what runs inside the transaction.
            SQL = GetSQL_Update_DG_EPGDocument(typDG_EPGDocument, typConnection)

            blnSuccessful = typConnection.dbcConnector.ExecTransaction(SQL, dicParameters)

            If blnSuccessful = True Then
                blnSuccessful = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This is reached both when ExecTransaction fails and when CommitTransaction fails, so
            ' both cases roll back.
            If Not blnSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)
        End Try

        Return blnSuccessful

    End Function

    ''' <summary>
    ''' Follows the same begin, execute, commit or roll back sequence as the update. It also calls
    ''' ClearErrorException on the connector after reporting a failure, which the update path does
    ''' not do.
    ''' </summary>
    Public Shared Function InsertDG_EPGDocument(ByVal typDG_EPGDocument As cls_DG_EPGDocument, ByVal typConnection As IConnectionVars) As Boolean

        'declare function variables
        Dim blnSuccessful As Boolean = False
        Dim sSQL As String
        Dim dicParameters As New Hashtable

        Try
            typConnection.dbcConnector.BeginTransaction()

            'Add parameters to a hashtable
            dicParameters("@EPGImage") = typDG_EPGDocument.Document.ToArray

            sSQL = GetSQL_Insert_DG_EPGDocument(typDG_EPGDocument, typConnection)

            blnSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL, dicParameters)

            If blnSuccessful = True Then
                blnSuccessful = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
                ' The stored exception has already been passed to Err_Handler on the line above,
                ' so it is cleared only after it has been shown.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)
        End Try

        Return blnSuccessful

    End Function

    Public Shared Function GetSQL_Insert_DG_EPGDocument(ByVal typDG_EPGDocument As cls_DG_EPGDocument, ByVal typConnection As IConnectionVars) As String

        Dim sReturn As String = ""

        Try
            With typDG_EPGDocument
                sReturn = " INSERT INTO [DG_EPGDocument] " _
                         & " ( " _
                         & "  [Code] " _
                         & ", [Description] " _
                         & ", [Document] " _
                         & ", [EnteredByID] " _
                         & ", [DateEntered] " _
                         & ", [LastUserID] " _
                         & ", [LastUpdated] " _
                         & ", [Active] " _
                         & " ) " _
                         & " VALUES " _
                         & " ( "

                sReturn &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' This is a named placeholder rather than literal bytes, so the binary PDF never
                ' appears in the SQL text.
                sReturn &= ", @EPGImage"
                sReturn &= ", " & .EnteredByID
                sReturn &= ", getdate() "
                sReturn &= ", " & .LastUserID
                sReturn &= ", getdate() "
                ' Active is a YesNoType, so it is written as its number, 1 or 0, in the SQL
                ' text.
                sReturn &= ", " & .Active
                sReturn &= " ) "

            End With 'typDG_EPGDocument

        Catch ex As Exception
            ' The failure text names this method, so whoever executes the result runs
            ' LogCriticalError in place of the insert.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Unlike the insert, this writes DateEntered from the object through Date2SQL, and only
    ''' LastUpdated takes getdate(). The object's ID goes into the WHERE clause; for example, ID 42
    ''' ends the text with " WHERE  [ID]  =  42".
    ''' </summary>
    Public Shared Function GetSQL_Update_DG_EPGDocument(ByVal typDG_EPGDocument As cls_DG_EPGDocument, ByVal typConnection As IConnectionVars) As String
        'declare function variables
        Dim sReturn As String = ""
        Try
            With typDG_EPGDocument
                sReturn = " UPDATE [DG_EPGDocument] " _
                        & " SET "
                sReturn &= " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                ' Like the insert, the document bytes come only from the @EPGImage parameter, so
                ' the executing caller must add it.
                sReturn &= ", [Document] = @EPGImage"
                sReturn &= ", [EnteredByID] = " & .EnteredByID
                sReturn &= ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sReturn &= ", [LastUserID] = " & .LastUserID
                sReturn &= ", [LastUpdated] = getdate() "
                sReturn &= ", [Active] = " & .Active
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= .ID

            End With

        Catch ex As Exception

            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)

        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Only builds the text and does not execute it. An object with ID 7 gives " DELETE
    ''' [DG_EPGDocument]  WHERE  [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_DG_EPGDocument(ByVal typDG_EPGDocument As cls_DG_EPGDocument, ByVal typConnection As IConnectionVars) As String
        'declare function variables
        Dim sReturn As String

        Try

            sReturn = " DELETE [DG_EPGDocument] " _
                    & " WHERE "
            sReturn &= " [ID] = " & typDG_EPGDocument.ID

        Catch ex As Exception

            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)


        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Lists every column that Populate_DG_EPGDocumentList reads by name, so a column added there
    ''' must also be added here. sCondition is appended verbatim after the FROM clause, whose
    ''' trailing space separates it. It must therefore be a full clause such as "WHERE Code =
    ''' 'Contacts'", and the default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_DG_EPGDocument(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        'declare function variables
        Dim sSQL As String

        Try

            sSQL = " SELECT " _
                 & "  [ID] " _
                 & ", [Code] " _
                 & ", [Description] " _
                 & ", [Document] " _
                 & ", [EnteredByID] " _
                 & ", [DateEntered] " _
                 & ", [LastUserID] " _
                 & ", [LastUpdated] " _
                 & ", [Active] " _
                 & " FROM [DG_EPGDocument] " _
                 & sCondition

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = " plus the number and delegates to the string overload. An ID with no
    ''' matching row yields a new blank object rather than Nothing.
    ''' </summary>
    Public Shared Function GetDG_EPGDocument(ByVal lDG_EPGDocumentID As Long, ByVal typConnection As IConnectionVars) As cls_DG_EPGDocument

        'declare function variables
        Dim typDG_EPGDocument As New cls_DG_EPGDocument

        Try
            '   get order
            typDG_EPGDocument = GetDG_EPGDocument(" WHERE [ID] = " & lDG_EPGDocumentID, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)

        End Try

        Return typDG_EPGDocument

    End Function

    ''' <summary>
    ''' Returns the first matching row, or a new blank cls_DG_EPGDocument when there is none. That
    ''' includes the cases where Populate_DG_EPGDocumentList returned an empty list because of a
    ''' connector error, so callers test ID &gt; 0 to see whether a row was found. If an exception
    ''' reaches the Catch, the function ends without a Return and so yields Nothing.
    ''' </summary>
    Public Shared Function GetDG_EPGDocument(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_DG_EPGDocument

        'declare function variables
        Dim sSQL As String
        Dim lstDG_EPGDocuments As List(Of cls_DG_EPGDocument)

        Try

            sSQL = GetSQL_DG_EPGDocument(typConnection, sCondition:=sSearchClause)

            lstDG_EPGDocuments = Populate_DG_EPGDocumentList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstDG_EPGDocuments.Count > 0 Then
                Return lstDG_EPGDocuments.Item(0)
            Else
                Return New cls_DG_EPGDocument
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns every matching row in query order. It gives an empty list when nothing matches or an
    ''' error has been reported.
    ''' </summary>
    Public Shared Function GetDG_EPGDocumentList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_DG_EPGDocument)

        'declare function variables
        Dim sSQL As String
        Dim lstDG_EPGDocument As New List(Of cls_DG_EPGDocument)

        Try

            sSQL = GetSQL_DG_EPGDocument(typConnection, sCondition:=sSearchClause)

            lstDG_EPGDocument = Populate_DG_EPGDocumentList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)

        End Try

        Return lstDG_EPGDocument

    End Function

    ''' <summary>
    ''' Looks for any other row with the same Code, ignoring the row whose ID is lExceptID. When
    ''' editing document 12, passing 12 keeps that document's own row from counting as a duplicate.
    ''' With the default of 0, every row with that Code counts. An error is reported and answered
    ''' with False.
    ''' </summary>
    Public Shared Function IsExist_DG_EPGDocument(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        'declare function variables
        Dim sSQL As String
        Dim blnExists As Boolean = False

        Try

            sSQL = GetSQL_DG_EPGDocument(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            With typConnection
                Select Case typConnection.dbcConnector.DatasetIsEmpty(.dbcConnector.GetDataSet(sSQL))
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.False
                        Return True
                    Case TrueFalseErrorType.Dataset_Is_Empty
                        Return False
                End Select
            End With 'typconnection

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)

        End Try

        Return blnExists

    End Function

    ''' <summary>
    ''' Passes the ByRef ID, code and description straight to clsCommonFunctions.GetDetail, pointed
    ''' at the DG_EPGDocument table and its Code and Description columns. sSearch1 and sSearch2 are
    ''' not passed on.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch,
                  "DG_EPGDocument",
                  "Code", "Description",
                  False, "", chlHandler, "")
    End Function

    ''' <summary>
    ''' We allow the user to specify a printer to use.  If the user has not specified a 
    ''' printer (because they need to use a different one for a specific form), we allow
    ''' them to specify a printer using the print preview screen.  When we get control
    ''' of the printer, then they can't change it, so we want to print as many pages as
    ''' we can in one pass.
    ''' </summary>
    ''' <param name="lCustomerOrderID"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PrintCustomerOrderEPGForms(ByVal lCustomerOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal pstSettings As PrinterSettings = Nothing)

        ' Declared outside the Try so that the Finally can dispose the viewer whichever way the
        ' method exits.
        Dim myPDFViewer As PdfViewer = Nothing

        Try
            'determine all of the DG documents linked to this order, and 
            'load them all into a single viewer to print
            Dim sSQL As String = "SELECT DISTINCT DG_EPGDocument.ID, DG_EPGDocument.Document "
            sSQL &= " FROM CustomerOrder "
            sSQL &= " INNER JOIN CustomerOrderLine ON CustomerOrderLine.CustomerOrderID = CustomerOrder.ID "
            sSQL &= " INNER JOIN Product ON Product.ID = CustomerOrderLine.ProductID "
            sSQL &= " INNER JOIN DG_UNIDInfo ON DG_UNIDInfo.ID = Product.DGUNIDNumberID "
            sSQL &= " INNER JOIN DG_EPGDocument ON DG_EPGDocument.ID = DG_UNIDInfo.EPGDocumentID"
            ' DISTINCT works on document ID and bytes, so a form shared by several products or
            ' lines on the order prints once. For example, three order lines whose products share
            ' one UNID entry give one row. Lines whose product has no UNID entry, or whose UNID
            ' entry has no EPG document, drop out of the inner joins.
            sSQL &= " WHERE CustomerOrder.ID = " & lCustomerOrderID

            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim ms As MemoryStream

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, eMsgBoxStyle:=MsgBoxStyle.Critical)
                    Return
                Case TrueFalseErrorType.Dataset_Is_Empty
                    ' The "nothing to print" message is shown only when no printer was passed in.
                    ' A caller that supplies a printer gets a silent return.
                    If pstSettings Is Nothing Then typConnection.chlHandler.MLMsg_Handler("clsEPGDocument_1", MsgBoxStyle.Exclamation)
                    Return
            End Select

            If pstSettings Is Nothing Then 'the caller did not specify a printer to use, so we'll need to produce a printdialog and get the user's selection
                ' Cancelling the print dialog returns before any viewer is created, so nothing is
                ' printed.
                If New PrintPreview(False).ShowPrintDialog(pstSettings) <> Windows.Forms.DialogResult.OK Then Return
            End If
            myPDFViewer = New PdfViewer
            'create printer settings, and set its printername property
            Dim privatePrinterSettings As PdfPrinterSettings = New PdfPrinterSettings()

            ' Only the printer name is carried from pstSettings into the PdfPrinterSettings used
            ' for every print below.
            privatePrinterSettings.Settings.PrinterName = pstSettings.PrinterName
            ' Turning off the status dialog keeps the viewer from showing one for each document in
            ' the loop.
            myPDFViewer.ShowPrintStatusDialog = False

            'before we print any orders, let's print the EPG Home Contacts form
            Dim ptyEPGDoc As cls_DG_EPGDocument = GetDG_EPGDocument("WHERE Code = 'Contacts'", typConnection)
            If ptyEPGDoc.ID > 0 Then
                myPDFViewer.LoadDocument(ptyEPGDoc.Document)
                myPDFViewer.Print(privatePrinterSettings)
                ' Each document is closed before the next is loaded, so the single viewer holds
                ' one document at a time.
                myPDFViewer.CloseDocument()
            End If

            For Each drData As DataRow In dtsDataSet.Tables(0).Rows
                ' get the unid form into a stream
                ms = New MemoryStream(CType(drData("Document"), Byte()))
                myPDFViewer.LoadDocument(ms)
                myPDFViewer.Print(privatePrinterSettings)
                myPDFViewer.CloseDocument()
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, eMsgBoxStyle:=MsgBoxStyle.Critical)
        Finally
            ' The early Returns above happen before the viewer exists, which is why this checks
            ' for Nothing before calling Dispose.
            If myPDFViewer IsNot Nothing Then myPDFViewer.Dispose()
        End Try

    End Sub

End Class
