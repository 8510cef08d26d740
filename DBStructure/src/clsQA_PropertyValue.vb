' Loads, looks up and saves QA property value header records in the QA_PropertyValue table,
' working through the shared connector and handler carried by an IConnectionVars. The GetSQL_
' builders produce statement text, and the Get and Exist methods run the SELECT builder and turn
' rows into cls_QA_PropertyValue objects through Populate_QA_PropertyValue. Saving first matches
' an existing record on product, supplier, batch and the two dates, then updates or inserts. Each
' write also saves the record's lines through clsQA_PropertyValueLine, inside a transaction that
' is owned here unless the caller says it is already in one. Errors are reported through the
' handler rather than thrown, so callers see empty objects, empty strings or False.
Imports System.Reflection
Imports System.Windows.Forms
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports DBStructure.clsQA_PropertyValue

''' <summary>
''' Every member is Shared, so the class holds no state of its own; all state lives in the passed
''' objects and in the connector's open transaction.
''' </summary>
Public Class clsQA_PropertyValue

    ''' <summary>
    ''' Reads row iRow of the first table into a new object; if the dataset is empty or the read
    ''' fails, the object comes back with its default values, so callers cannot tell "not found"
    ''' from "error" by the result alone.
    ''' </summary>
    Public Shared Function Populate_QA_PropertyValue(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars _
    , Optional ByVal iRow As Integer = 0) As cls_QA_PropertyValue

        Dim typQA_PropertyValue As New cls_QA_PropertyValue
        Try
            Dim TrueFalseError As TrueFalseErrorType

            ' The connector reports three states: True for an empty dataset, False for one holding
            ' rows, and Err for a failed query.
            TrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If TrueFalseError <> TrueFalseErrorType.Err Then
                Select Case TrueFalseError
                    ' An empty result is not an error, so nothing is copied and the fresh default
                    ' object is returned.
                    Case TrueFalseErrorType.True

                    Case TrueFalseErrorType.False
                        With dtsDataset.Tables(0).Rows(iRow)
                            typQA_PropertyValue.ID = .Item("ID")
                            typQA_PropertyValue.ProductID = .Item("ProductID")
                            typQA_PropertyValue.SupplierID = .Item("SupplierID")
                            ' ToString turns a database null into an empty string, which matches
                            ' the empty batch that the product-level lookup searches for.
                            typQA_PropertyValue.Serial_Batch = .Item("Serial_Batch").ToString()
                            ' Nullable date columns are copied only when present, so a null leaves
                            ' the property at its default Date (year 1), which the existence check
                            ' treats as "no date".
                            If Not IsDBNull(.Item("MfgDate")) Then typQA_PropertyValue.MfgDate = .Item("MfgDate")
                            If Not IsDBNull(.Item("UseByDate")) Then typQA_PropertyValue.UseByDate = .Item("UseByDate")
                            typQA_PropertyValue.EnteredByID = .Item("EnteredByID")
                            If Not IsDBNull(.Item("EnteredDate")) Then typQA_PropertyValue.EnteredDate = .Item("EnteredDate")
                            typQA_PropertyValue.LastUserID = .Item("LastUserID")
                            If Not IsDBNull(.Item("LastUpdated")) Then typQA_PropertyValue.LastUpdated = .Item("LastUpdated")
                            typQA_PropertyValue.Active = .Item("Active")
                        End With
                End Select
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typQA_PropertyValue
    End Function

    ''' <summary>
    ''' Looks for a record with the same product, supplier, batch and dates, and on a match writes
    ''' the found ID back into the ByRef object so a later update targets that row.
    ''' </summary>
    Public Shared Function IsExistQA_PropertyValue(ByRef typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars) As Boolean
        Dim bIsExist As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim SQLCondition As String = ""
            Dim dtsData As DataSet

            With typQA_PropertyValue
                SQLCondition = " WHERE [ProductID] = " & .ProductID
                SQLCondition &= " AND [SupplierID] = " & .SupplierID
                SQLCondition &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                ' An unset Date has year 1; for example 01/01/0001 fails the test and produces "IS
                ' NULL", because a plain equality would never match a null column.
                If .MfgDate.Year > 1 Then
                    SQLCondition &= " AND [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                Else
                    SQLCondition &= " AND [MfgDate] IS NULL "
                End If
                If .UseByDate.Year > 1 Then
                    SQLCondition &= " AND [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                Else
                    SQLCondition &= " AND [UseByDate] IS NULL "
                End If
            End With

            ' The condition starts with a space and WHERE, as GetSQL_QA_PropertyValue appends it
            ' verbatim after the FROM clause.
            sSQL = GetSQL_QA_PropertyValue(typConnection, SQLCondition)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' If several rows match, the first row's ID is taken.
                    typQA_PropertyValue.ID = dtsData.Tables(0).Rows(0)("ID")
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception or a query error, so failures read as "does not exist".
        Return bIsExist
    End Function
    ''' <summary>
    ''' Rewrites the header row by ID, then saves its lines. With bInTransaction False this method
    ''' begins, commits or rolls back its own transaction; with True the caller owns the transaction
    ''' and this method only executes statements.
    ''' </summary>
    Public Shared Function UpdateQA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bIsUpdated As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The SQL is built before the transaction starts, so a builder failure does not leave
            ' a transaction open.
            sSQL = GetSQL_Update_QA_PropertyValue(typQA_PropertyValue, typConnection)
            If Not bInTransaction AndAlso Not typConnection.dbcConnector.BeginTransaction Then Return False

            bIsUpdated = typConnection.dbcConnector.ExecSQL(sSQL)

            If bIsUpdated Then
                ' Lines are saved only after the header update succeeded, and on the same
                ' connection, so they fall inside the same transaction.
                bIsUpdated = clsQA_PropertyValueLine.SavePropertyValueLines(typQA_PropertyValue, typConnection)
            End If

            ' A failed commit turns the result False, which then triggers the rollback below.
            If bIsUpdated And Not bInTransaction Then
                bIsUpdated = typConnection.dbcConnector.CommitTransaction
            End If

            ' When the caller owns the transaction, a False result is returned without rollback or
            ' report, leaving both to the caller.
            If Not bIsUpdated And Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Only a transaction begun here is rolled back; an outer transaction is left for the
            ' caller to end.
            If Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsUpdated
    End Function
    ''' <summary>
    ''' Inserts a new header row, stores its new identity on the object, then saves its lines;
    ''' transaction handling follows the same ownership rule as UpdateQA_PropertyValue.
    ''' </summary>
    Public Shared Function InsertQA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bIsInserted As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_QA_PropertyValue(typQA_PropertyValue, typConnection)
            If Not bInTransaction AndAlso Not typConnection.dbcConnector.BeginTransaction Then Return False

            bIsInserted = typConnection.dbcConnector.ExecSQL(sSQL)
            ' The identity is read straight after the insert and before the lines are saved, so
            ' the line save can link the lines to the new header ID.
            typQA_PropertyValue.ID = typConnection.dbcConnector.Identity()

            If bIsInserted Then
                bIsInserted = clsQA_PropertyValueLine.SavePropertyValueLines(typQA_PropertyValue, typConnection)
            End If

            If Not bInTransaction Then
                If bIsInserted Then
                    bIsInserted = typConnection.dbcConnector.CommitTransaction
                End If
            End If

            ' Unlike the update path, a failure is reported even when the caller owns the
            ' transaction; the rollback is still left to the caller.
            If Not bIsInserted Then
                If Not bInTransaction Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            If Not bInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsInserted
    End Function
    ''' <summary>
    ''' Builds the INSERT text for one header; a zero ProductID is reported and gives an empty
    ''' string instead of a statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typQA_PropertyValue
                If .ProductID = 0 Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[ProductID] cannot be zero.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [QA_PropertyValue] "
                sSQL &= " ( "
                sSQL &= "  [ProductID] "
                sSQL &= ", [SupplierID] "
                sSQL &= ", [Serial_Batch] "
                sSQL &= ", [MfgDate] "
                sSQL &= ", [UseByDate] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [Active] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ProductID
                sSQL &= ", " & .SupplierID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", " & .EnteredByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                ' LastUserID comes from the handler's current user, not from the object, and
                ' LastUpdated is stamped by the database clock.
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", getdate() "
                sSQL &= ", " & .Active
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' On an exception the caller receives a call to LogCriticalError naming this method
            ' instead of the insert, so executing the result still runs a statement.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row with the object's ID; EnteredByID and
    ''' EnteredDate are written back from the object, so they must hold the values loaded earlier or
    ''' they are overwritten.
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typQA_PropertyValue
                If .ProductID = 0 Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[ProductID] cannot be zero.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                ' Like the insert builder, a zero ProductID yields an empty string, which the
                ' update path passes on to ExecSQL.
                sSQL = " UPDATE [QA_PropertyValue] "
                sSQL &= " SET "
                sSQL &= "  [ProductID] = " & .ProductID
                sSQL &= ", [SupplierID] = " & .SupplierID
                sSQL &= ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", [EnteredByID] = " & .EnteredByID
                sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [Active] = " & .Active

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = " & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE by ID alone; unlike the insert and update builders, it does not check
    ''' ProductID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [QA_PropertyValue] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typQA_PropertyValue.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the base SELECT with sCondition appended unchanged, so the condition must carry its
    ''' own leading space and WHERE; the column list matches the fields Populate_QA_PropertyValue
    ''' reads.
    ''' </summary>
    Public Shared Function GetSQL_QA_PropertyValue(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [SupplierID] "
            sSQL &= ", [Serial_Batch] "
            sSQL &= ", [MfgDate] "
            sSQL &= ", [UseByDate] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [EnteredDate] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [Active] "
            sSQL &= " FROM [QA_PropertyValue] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Gets one record by ID by building a WHERE clause and handing it to the string overload;
    ''' lines are not loaded.
    ''' </summary>
    Public Shared Function GetQA_PropertyValue(ByVal lQA_PropertyValueID As Long, ByVal typConnection As IConnectionVars) As cls_QA_PropertyValue
        Dim typQA_PropertyValue As New cls_QA_PropertyValue
        Try
            typQA_PropertyValue = GetQA_PropertyValue(" WHERE [ID] = " & lQA_PropertyValueID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertyValue
    End Function

    ''' <summary>
    ''' Runs the search and returns only the first matching row as an object, or a default object if
    ''' nothing matches; this overload does not load property value lines.
    ''' </summary>
    Public Shared Function GetQA_PropertyValue(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_QA_PropertyValue
        Dim typQA_PropertyValue As New cls_QA_PropertyValue
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_QA_PropertyValue(typConnection, sSearchClause)
            typQA_PropertyValue = Populate_QA_PropertyValue(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typQA_PropertyValue
    End Function
    ''' <summary>
    ''' Returns one object per matching row, each with its lines loaded; if an error occurs
    ''' mid-loop, the items added so far are still returned.
    ''' </summary>
    Public Shared Function GetQA_PropertyValues(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_QA_PropertyValue)
        Dim typQA_PropertyValues As New List(Of cls_QA_PropertyValue)
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim typQA_PropertyValue As New cls_QA_PropertyValue

            sSQL = GetSQL_QA_PropertyValue(typConnection, sSearchClause)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Populate_QA_PropertyValue creates a new object for each row, so every list entry is
            ' a separate instance even though one variable is reused.
            For count As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                typQA_PropertyValue = Populate_QA_PropertyValue(dtsData, typConnection, count)

                ' Lines are loaded per row, which costs one extra lookup for each header returned.
                clsQA_PropertyValueLine.LoadPropertyValueLines(typQA_PropertyValue, typConnection)
                typQA_PropertyValues.Add(typQA_PropertyValue)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typQA_PropertyValues
    End Function

    ''' <summary>
    ''' Finds the product-level record for a product and supplier, the one with an empty batch and
    ''' no dates, as opposed to a batch-specific record, and loads its lines.
    ''' </summary>
    Public Shared Function GetQA_PropertyValue(ByVal lProductID As Long, lSupplierID As Long, bFindSupplierID As Boolean, ByVal typConnection As IConnectionVars) As cls_QA_PropertyValue
        Dim typQA_PropertyValue As New cls_QA_PropertyValue
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Dim lFoundSupplierID As Long

            'Look for a Supplier if requested.
            If bFindSupplierID Then
                ' Prompting is turned off here: a single supplier is taken silently, several open
                ' the chooser, and none gives supplier 0. If the check returns False, the passed
                ' lSupplierID is kept.
                If CheckForSupplier(lProductID, lFoundSupplierID, False, typConnection) Then
                    lSupplierID = lFoundSupplierID
                End If
            End If

            sCondition = " WHERE [ProductID] = " & lProductID.ToString()
            sCondition &= " AND [SupplierID] = " & lSupplierID
            sCondition &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL("")
            sCondition &= " AND [MfgDate] IS NULL "
            sCondition &= " AND [UseByDate] IS NULL "

            sSQL = GetSQL_QA_PropertyValue(typConnection, sCondition)
            typQA_PropertyValue = Populate_QA_PropertyValue(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            clsQA_PropertyValueLine.LoadPropertyValueLines(typQA_PropertyValue, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typQA_PropertyValue
    End Function

    ''' <summary>
    ''' Resolves which supplier applies to a product from its active supplier-product rows. It
    ''' returns True with lFoundSupplierID set when a supplier is settled (0 when there are none),
    ''' and False when the user declines or cancels, or on error.
    ''' </summary>
    Public Shared Function CheckForSupplier(ByVal lProductID As Long, ByRef lFoundSupplierID As Long,
                                            bPromptIfThereIsASupplierEntry As Boolean, ByVal typConnection As IConnectionVars) As Boolean

        'This will check the supplier table and see if there is a Supplier entry
        'then it will show supplier name and will let user pick a supplier from list
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            'Try to load the supplier information from supplier_product table:
            sCondition = " WHERE [ProductID] = " & lProductID.ToString & " AND Active = " & YesNoType.Yes
            sSQL = clsSupplierProduct.GetSQL_WMS_SupplierProduct(typConnection, sCondition, False)

            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.True
                    lFoundSupplierID = 0
                    Return True
                Case TrueFalseErrorType.False
                    Dim isOK As MsgBoxResult = MsgBoxResult.Retry
                    ' DefaultView.Count is used as the row count, and the same view bounds the
                    ' later search loop.
                    Dim lSupplierCount As Long = dtsData.Tables(0).DefaultView.Count
                    Dim lSuppID As Long
                    Dim typSupplierProduct As cls_WMS_SupplierProduct

                    If lSupplierCount = 1 Then 'Only 1 supplier found
                        typSupplierProduct = clsSupplierProduct.Populate_WMS_SupplierProduct(dtsData, typConnection, 0)

                        ' The supplier ID is set before any prompt, so it stays filled even when
                        ' the user answers No and the method returns False.
                        lFoundSupplierID = typSupplierProduct.SupplierID
                        If bPromptIfThereIsASupplierEntry Then
                            isOK = typConnection.chlHandler.MLMsg_Handler("frmQA_PropertyValue_8", MsgBoxStyle.DefaultButton1 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                            Return isOK = MsgBoxResult.Yes
                        Else
                            Return True
                        End If
                    ElseIf lSupplierCount = 0 Then
                        lFoundSupplierID = 0
                        Return True
                    Else 'more than 1 supplier found
                        If bPromptIfThereIsASupplierEntry Then
                            isOK = typConnection.chlHandler.MLMsg_Handler("frmQA_PropertyValue_7", MsgBoxStyle.DefaultButton1 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                            If isOK = MsgBoxResult.Yes Then
                                ' Retry is used as the loop flag: it sends both the prompted Yes
                                ' and the unprompted path into the chooser loop below.
                                isOK = MsgBoxResult.Retry
                            Else
                                Return False
                            End If
                        Else
                            isOK = MsgBoxResult.Retry
                        End If
                    End If

                    While isOK = MsgBoxResult.Retry
                        ' The chooser returns a supplier-product row ID, not a supplier ID, so it
                        ' is matched against each row's ID and then turned into that row's
                        ' SupplierID.
                        If ChooseSupplier(lProductID, lSuppID, typConnection) Then
                            For i As Integer = 0 To dtsData.Tables(0).DefaultView.Count - 1
                                typSupplierProduct = clsSupplierProduct.Populate_WMS_SupplierProduct(dtsData, typConnection, i)
                                If lSuppID = typSupplierProduct.ID Then
                                    lFoundSupplierID = typSupplierProduct.SupplierID
                                    Return True
                                End If
                            Next
                            ' Reached when the chosen row is not among the loaded rows; the loop
                            ' runs again only if the user's answer equals Retry, otherwise it ends
                            ' and the method returns False.
                            isOK = typConnection.chlHandler.MLMsg_Handler("frmQA_PropertyValue_5", MsgBoxStyle.OkCancel Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question)
                        Else
                            Return False
                        End If
                    End While

                    Return False
                Case TrueFalseErrorType.Err
                    ' A query error is reported and falls through to the final return of False.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Opens a lookup limited to the given product and returns True with the selected
    ''' supplier-product ID; no selection or an error returns False.
    ''' </summary>
    Private Shared Function ChooseSupplier(ByVal lProductID As Long, ByRef lChosenSupplierProductID As Long,
                                           ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim AdvancedSearch As New AdvancedTextBox.AdvancedTextBox
            Dim Creditor As New clsCreditor

            With AdvancedSearch
                .CentralHandler = typConnection.chlHandler
                .DetailsObject = Creditor

                .MenuName = "mnusupplierproduct_listbox"
                .ParamName = ""
                .Code = ""
                .Text = ""
                .AlwaysExactMatch = True

                ' The product lock and SearchField1Value together restrict the list to rows for
                ' lProductID.
                .SearchCondition("LOCK_PRODUCT") = True
                .SearchField1Value = lProductID

                .LookupCode(True)
                ' An ID of zero or less means the user picked nothing.
                If .ID > 0 Then
                    lChosenSupplierProductID = .ID
                    Return True
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Saves by natural key instead of by the incoming ID: a match turns into an update of the
    ''' found row, because IsExistQA_PropertyValue writes that row's ID into the object, otherwise a
    ''' new row is inserted.
    ''' </summary>
    Public Shared Function SaveQAPropertyValue(ByVal typQAPropertyValue As cls_QA_PropertyValue, ByVal typConnection As IConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean
        Dim bIsSaved As Boolean = False
        Try
            ' A lookup error makes IsExistQA_PropertyValue return False, so that case also takes
            ' the insert path.
            If IsExistQA_PropertyValue(typQAPropertyValue, typConnection) Then
                bIsSaved = UpdateQA_PropertyValue(typQAPropertyValue, typConnection, bInTransaction)
            Else
                ' EnteredByID and EnteredDate are stamped only for new rows; updates keep whatever
                ' values the object already holds.
                typQAPropertyValue.EnteredByID = typConnection.chlHandler.UserID
                typQAPropertyValue.EnteredDate = Now

                bIsSaved = InsertQA_PropertyValue(typQAPropertyValue, typConnection, bInTransaction)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsSaved
    End Function

    '######## ENDCLASS ########
End Class
