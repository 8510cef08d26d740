' Builds the SQL text for the FMS_PromptPaymentDist table and maps its rows into
' cls_FMS_PromptPaymentDist objects, using shared functions that each take an IConnectionVars for
' the connector, the error handler and the current language. Reads go through
' GetSQL_FMS_PromptPaymentDist and GetDataSet, and the result comes back either as a DataView or,
' row by row through Populate_FMS_PromptPaymentDist, as an object array. Saving replaces a
' payment's distribution lines as a whole: the delete for the payment ID comes first, then one
' insert per line. The SQL builders start from "" and, if an exception is caught, return an EXEC
' LogCriticalError call naming the method instead. InsertBASDetail separately turns the payment's
' category-tagged lines into BAS detail rows for the period that covers the payment date.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsPromptPaymentDist
    ''' <summary>
    ''' Copies row lRow (default 0, the first row) of the dataset's first table into a new object.
    ''' If the dataset is empty or reports an error, the object keeps its default values. If an
    ''' exception occurs, such as lRow past the last row, it is reported and the partly filled
    ''' object is still returned.
    ''' </summary>
    Public Shared Function Populate_FMS_PromptPaymentDist(dtsDataset As System.Data.DataSet, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_FMS_PromptPaymentDist
        Dim typReturnStructure As New cls_FMS_PromptPaymentDist
        Try
            ' Only DatasetNotEmpty fills the object. DatasetError is reported, and any other
            ' result falls through with nothing copied.
            Dim typError As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typError
                Case LANTAVIA.Enums.TrueFalseErrorType.DatasetError
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case LANTAVIA.Enums.TrueFalseErrorType.DatasetNotEmpty
                    ' lRow is a Long, so CInt throws an overflow for values above
                    ' Integer.MaxValue, and that exception is caught below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typReturnStructure.ID = .Item("ID")
                        typReturnStructure.PromptPaymentID = .Item("PromptPaymentID")
                        typReturnStructure.GL_LocationID = .Item("GL_LocationID")
                        typReturnStructure.GL_AccountID = .Item("GL_AccountID")
                        ' Description goes through ToString, so a DBNull there becomes an empty
                        ' string. The other columns are assigned as they come from the row.
                        typReturnStructure.Description = .Item("Description").ToString
                        typReturnStructure.Amount = .Item("Amount")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typReturnStructure
    End Function
    ''' <summary>
    ''' The ID column is left out of the list, so the object's ID is never written. For
    ''' PromptPaymentID 7, location 2, account 15 and Amount 100, the values part reads "(  7, 2,
    ''' 15, &lt;Str2SQL text&gt;, 100 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_PromptPaymentDist(typFMS_PromptPaymentDist As cls_FMS_PromptPaymentDist, typConnection As IConnectionVars) As String
        GetSQL_Insert_FMS_PromptPaymentDist = ""
        Try
            With typFMS_PromptPaymentDist
                GetSQL_Insert_FMS_PromptPaymentDist = " INSERT INTO [FMS_PromptPaymentDist] "
                GetSQL_Insert_FMS_PromptPaymentDist += " ( "
                GetSQL_Insert_FMS_PromptPaymentDist += "  [PromptPaymentID] "
                GetSQL_Insert_FMS_PromptPaymentDist += ", [GL_LocationID] "
                GetSQL_Insert_FMS_PromptPaymentDist += ", [GL_AccountID] "
                GetSQL_Insert_FMS_PromptPaymentDist += ", [Description] "
                GetSQL_Insert_FMS_PromptPaymentDist += ", [Amount] "
                GetSQL_Insert_FMS_PromptPaymentDist += " ) "
                GetSQL_Insert_FMS_PromptPaymentDist += " VALUES "
                GetSQL_Insert_FMS_PromptPaymentDist += " ( "
                GetSQL_Insert_FMS_PromptPaymentDist += "  " & .PromptPaymentID
                GetSQL_Insert_FMS_PromptPaymentDist += ", " & .GL_LocationID
                GetSQL_Insert_FMS_PromptPaymentDist += ", " & .GL_AccountID
                ' Description is the only value passed through Str2SQL. The numeric fields are
                ' concatenated directly into the text.
                GetSQL_Insert_FMS_PromptPaymentDist += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_FMS_PromptPaymentDist += ", " & .Amount
                GetSQL_Insert_FMS_PromptPaymentDist += " ) "
            End With
        Catch ex As Exception
            ' Because the failure text is itself a statement, a batch built by concatenating these
            ' results still contains a call at this position rather than a half-built insert.
            GetSQL_Insert_FMS_PromptPaymentDist = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Copies every distribution line of the original payment onto the new payment in one INSERT
    ''' ... SELECT, keeping location, account and description but negating Amount. For example,
    ''' original lines of 100 and -30 become -100 and 30, so the two payments' lines together sum to
    ''' zero. If the original has no lines, nothing is inserted.
    ''' </summary>
    Public Shared Function GetSQL_CreateContraDistLines(lOrigPromptPaymentID As Long, lNewPromptPaymentID As Long, typConnection As IConnectionVars) As String
        GetSQL_CreateContraDistLines = ""
        Try
            GetSQL_CreateContraDistLines = " INSERT INTO [FMS_PromptPaymentDist] "
            GetSQL_CreateContraDistLines += " ( "
            GetSQL_CreateContraDistLines += "  [PromptPaymentID] "
            GetSQL_CreateContraDistLines += ", [GL_LocationID] "
            GetSQL_CreateContraDistLines += ", [GL_AccountID] "
            GetSQL_CreateContraDistLines += ", [Description] "
            GetSQL_CreateContraDistLines += ", [Amount] "
            GetSQL_CreateContraDistLines += " ) "
            GetSQL_CreateContraDistLines += " SELECT "
            GetSQL_CreateContraDistLines += "  " & lNewPromptPaymentID & " AS PromptPaymentID"
            GetSQL_CreateContraDistLines += ", GL_LocationID "
            GetSQL_CreateContraDistLines += ", GL_AccountID "
            GetSQL_CreateContraDistLines += ", Description "
            GetSQL_CreateContraDistLines += ", Amount * -1 "
            ' Both IDs are concatenated as numbers. The new payment ID appears as a constant in
            ' the select list, so every copied row gets it.
            GetSQL_CreateContraDistLines += " FROM FMS_PromptPaymentDist WHERE PromptPaymentID = " & lOrigPromptPaymentID
        Catch ex As Exception
            GetSQL_CreateContraDistLines = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every column of the one row whose ID matches the object's ID, including
    ''' PromptPaymentID, so this can also move a line to another payment. The ID itself is only used
    ''' in the WHERE clause.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_PromptPaymentDist(typFMS_PromptPaymentDist As cls_FMS_PromptPaymentDist, typConnection As IConnectionVars) As String
        GetSQL_Update_FMS_PromptPaymentDist = ""
        Try
            With typFMS_PromptPaymentDist
                GetSQL_Update_FMS_PromptPaymentDist = " UPDATE [FMS_PromptPaymentDist] "
                GetSQL_Update_FMS_PromptPaymentDist += " SET "
                GetSQL_Update_FMS_PromptPaymentDist += "  [PromptPaymentID] = " & .PromptPaymentID
                GetSQL_Update_FMS_PromptPaymentDist += ", [GL_LocationID] = " & .GL_LocationID
                GetSQL_Update_FMS_PromptPaymentDist += ", [GL_AccountID] = " & .GL_AccountID
                GetSQL_Update_FMS_PromptPaymentDist += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_FMS_PromptPaymentDist += ", [Amount] = " & .Amount
                GetSQL_Update_FMS_PromptPaymentDist += " WHERE "
                GetSQL_Update_FMS_PromptPaymentDist += " [ID] "
                GetSQL_Update_FMS_PromptPaymentDist += " = "
                GetSQL_Update_FMS_PromptPaymentDist += CStr(.ID)
            End With
        Catch ex As Exception
            GetSQL_Update_FMS_PromptPaymentDist = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Removes all distribution lines of a payment, not a single line by its own ID.
    ''' SavePromptPaymentDistLines uses it as the first half of its replace.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_PromptPaymentDist(lPromptPaymentID As Long, typConnection As IConnectionVars) As String
        GetSQL_Delete_FMS_PromptPaymentDist = ""
        Try
            GetSQL_Delete_FMS_PromptPaymentDist = " DELETE FROM [FMS_PromptPaymentDist] WHERE PromptPaymentID = " & lPromptPaymentID
        Catch ex As Exception
            GetSQL_Delete_FMS_PromptPaymentDist = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' The optional sCondition is appended unchanged after the last join, so it must be empty or
    ''' begin with its own WHERE (or other trailing clause). Both callers in this class pass " WHERE
    ''' PromptPaymentID = n".
    ''' </summary>
    Public Shared Function GetSQL_FMS_PromptPaymentDist(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        GetSQL_FMS_PromptPaymentDist = ""
        Try
            GetSQL_FMS_PromptPaymentDist = " SELECT "
            GetSQL_FMS_PromptPaymentDist += "  [FMS_PromptPaymentDist].[ID] "
            GetSQL_FMS_PromptPaymentDist += ", [FMS_PromptPaymentDist].[PromptPaymentID] "
            GetSQL_FMS_PromptPaymentDist += ", [FMS_PromptPaymentDist].[GL_LocationID] "
            GetSQL_FMS_PromptPaymentDist += ", [FMS_PromptPaymentDist].[GL_AccountID] "
            GetSQL_FMS_PromptPaymentDist += ", [FMS_PromptPaymentDist].[Description] "
            GetSQL_FMS_PromptPaymentDist += ", [FMS_PromptPaymentDist].[Amount] "
            GetSQL_FMS_PromptPaymentDist += ", [FMS_GL_Account].[GL_AccountNo] AS [GL_AcctNo] "
            GetSQL_FMS_PromptPaymentDist += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "GL_AcctName")
            GetSQL_FMS_PromptPaymentDist += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location")
            GetSQL_FMS_PromptPaymentDist += " FROM [FMS_PromptPaymentDist] "
            ' All joins are LEFT joins, so a distribution line with no matching account, location
            ' or translation is still returned, with NULL in the joined columns.
            GetSQL_FMS_PromptPaymentDist += " LEFT JOIN [FMS_GL_Account] ON FMS_GL_Account.ID = FMS_PromptPaymentDist.GL_AccountID "
            GetSQL_FMS_PromptPaymentDist += " LEFT JOIN FMS_Account ON FMS_Account.ID = FMS_GL_Account.AccountID "
            GetSQL_FMS_PromptPaymentDist += " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
            ' The language filter sits in the join condition rather than in a WHERE clause, so a
            ' missing translation leaves the name empty instead of dropping the line.
            GetSQL_FMS_PromptPaymentDist += " AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_FMS_PromptPaymentDist += " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = "
            GetSQL_FMS_PromptPaymentDist += " [FMS_PromptPaymentDist].[GL_LocationID] "
            GetSQL_FMS_PromptPaymentDist += " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = "
            GetSQL_FMS_PromptPaymentDist += " [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_FMS_PromptPaymentDist += sCondition
        Catch ex As Exception
            GetSQL_FMS_PromptPaymentDist = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataView over the first table of the query result. On a dataset error it returns
    ''' the new, table-less DataView created above. Because the Case Else branch handles both the
    ''' empty and non-empty results, an empty query still yields a view over its empty table.
    ''' </summary>
    Public Shared Function GetPromptPaymentDists(lPromptPaymentID As Long, typConnection As IConnectionVars) As System.Data.DataView
        Try
            Dim sSQL As String = ""
            Dim typDataset As System.Data.DataSet
            Dim VK_ReturnData As DataView = New DataView
            sSQL = GetSQL_FMS_PromptPaymentDist(typConnection, " WHERE PromptPaymentID = " & lPromptPaymentID)
            typDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim typError As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typDataset)
            Select Case typError
                Case LANTAVIA.Enums.TrueFalseErrorType.DatasetError
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case Else
                    ' SetDefault is applied to the dataset before it is wrapped, so the view sees
                    ' the dataset as SetDefault leaves it.
                    gcmlFunction.SetDefault(typDataset, "")
                    VK_ReturnData = New DataView(typDataset.Tables(0))
            End Select
            GetPromptPaymentDists = VK_ReturnData
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Returns one object per distribution line of the payment. The array starts with upper bound
    ''' -1 (zero elements), so on an error or exception the caller gets an empty array rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetPromptPaymentDistLines(lPromptPaymentID As Long, typConnection As IConnectionVars) As cls_FMS_PromptPaymentDist()
        Dim typReturn(-1) As cls_FMS_PromptPaymentDist
        Try
            Dim sSQL As String = ""
            Dim typDataset As System.Data.DataSet
            ReDim typReturn(-1)
            sSQL = GetSQL_FMS_PromptPaymentDist(typConnection, " WHERE PromptPaymentID = " & lPromptPaymentID)
            typDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim typError As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typDataset)
            Select Case typError
                Case LANTAVIA.Enums.TrueFalseErrorType.DatasetError
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return typReturn
            End Select
            gcmlFunction.SetDefault(typDataset, "")
            ' ReDim Preserve grows the array by one slot per row, copying it each time.
            ' Populate_FMS_PromptPaymentDist is then called with the row index, and it re-checks
            ' the dataset before reading that row.
            For iLoop As Integer = 0 To typDataset.Tables(0).Rows.Count - 1
                ReDim Preserve typReturn(iLoop)
                typReturn(iLoop) = Populate_FMS_PromptPaymentDist(typDataset, typConnection, iLoop)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Overwrites each line's PromptPaymentID with the payment's ID, which changes the caller's
    ''' objects, and then runs the delete and the inserts together. An empty DistLines runs only the
    ''' delete, which clears the payment's lines. A null DistLines throws on Length, the exception
    ''' is caught, and the function returns False.
    ''' </summary>
    Public Shared Function SavePromptPaymentDistLines(typPromptPayment As cls_FMS_PromptPayment, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = clsPromptPaymentDist.GetSQL_Delete_FMS_PromptPaymentDist(typPromptPayment.ID, typConnection)
            For iLoop As Integer = 0 To typPromptPayment.DistLines.Length - 1
                typPromptPayment.DistLines(iLoop).PromptPaymentID = typPromptPayment.ID
                ' The statements are joined with no separator. Each insert begins with a space, so
                ' the delete's trailing ID and the next INSERT keyword stay apart.
                sSQL &= GetSQL_Insert_FMS_PromptPaymentDist(typPromptPayment.DistLines(iLoop), typConnection)
                ' The delete and all inserts are sent as one batch through a single
                ' ExecTransaction call, so a failed statement fails the whole save.
            Next
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Records BAS detail for a prompt payment from its payment lines, not from the distribution
    ''' lines handled above. It returns False when no BAS period is found or an exception occurs. It
    ''' returns True with no database call when no line carries a BAS category. Otherwise it returns
    ''' the result of one transaction containing all the inserts.
    ''' </summary>
    Public Shared Function InsertBASDetail(typPromptPayment As cls_FMS_PromptPayment, typConnection As IConnectionVars) As Boolean
        ' The function value starts as False, so both the Exit Function below and the Catch block
        ' return False.
        InsertBASDetail = False
        Try
            Dim Detail_LinkedList As New LinkedList(Of cls_FMS_BAS_Detail)
            Dim BAS_Detail As System.Collections.Generic.LinkedList(Of cls_FMS_BAS_Detail).Enumerator
            Dim NewBASPeriod As New cls_FMS_BAS_Calendar
            Dim sInsertSQL As String

            ' NewBASPeriod is filled by this call. Its ID is used for every detail row built
            ' below.
            If Not clsBAS_Calendar.GetBASPeriod(typPromptPayment.PaymentDate, NewBASPeriod, True, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_9", vbExclamation, typPromptPayment.PaymentDate.ToString)
                Exit Function
            End If
            sInsertSQL = ""

            Dim dtLines As DataTable = clsPromptPaymentLine.GetPromptPaymentLinesDataset(typPromptPayment.ID, typConnection).Tables(0)
            For iLoop As Integer = 0 To (dtLines.Rows.Count - 1)
                ' Lines whose BASCategoryID is 0 produce no BAS detail row.
                If dtLines.Rows(iLoop)("BASCategoryID") <> 0 Then
                    Dim typBASDetail As New cls_FMS_BAS_Detail
                    typBASDetail.BASPeriodID = NewBASPeriod.ID
                    typBASDetail.DocID = typPromptPayment.ID
                    typBASDetail.BASCategoryID = dtLines.Rows(iLoop)("BASCategoryID")
                    typBASDetail.GrossAmount = dtLines.Rows(iLoop)("Amount")
                    ' Gross is the line amount and Net is that amount minus its GST. For example,
                    ' Amount 110 with GSTAmount 10 gives gross 110, net 100 and GST 10.
                    typBASDetail.NetAmount = dtLines.Rows(iLoop)("Amount") - dtLines.Rows(iLoop)("GSTAmount")
                    typBASDetail.GSTAmount = dtLines.Rows(iLoop)("GSTAmount")
                    ' The document type lookup runs once for each qualifying line, inside the
                    ' loop.
                    typBASDetail.DocTypeID = typConnection.prmParameters.GetParamID("BAS_DOCUMENT_TYPE", LANTAVIA.Enums.SearchParam_Types.CustomCode, CStr(6), LANTAVIA.Enums.SearchParam_SortByTypes.DisplayOrder)
                    typBASDetail.DocDate = typPromptPayment.PaymentDate
                    typBASDetail.RefCode = ""
                    typBASDetail.RefName = typPromptPayment.PayeeName
                    Detail_LinkedList.AddLast(typBASDetail)
                End If
            Next


            ' With no qualifying lines there is nothing to record, and this counts as success.
            If Detail_LinkedList.Count = 0 Then
                Return True
            End If

            ' Each detail row's insert is appended to one string, so all of them run in the single
            ' transaction below.
            BAS_Detail = Detail_LinkedList.GetEnumerator
            While BAS_Detail.MoveNext
                sInsertSQL &= clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(BAS_Detail.Current, typConnection, "")
            End While
            ' If the appended inserts come back as empty text, no transaction runs and the
            ' function value stays False.
            If sInsertSQL <> "" Then
                Return typConnection.dbcConnector.ExecTransaction(sInsertSQL)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function
End Class
