' Maps rows of the PurchaseOrderCostDetailTemplate table to and from
' cls_PurchaseOrderCostDetailTemplate entities and keeps a template group in step with a purchase
' order's cost details. The GetSQL_ functions only build SQL text by concatenating entity values.
' The other functions run that text through typConnection.dbcConnector and report failures through
' typConnection.chlHandler.Err_Handler. A group is the set of rows sharing ProductID, SupplierID,
' IncotermID, OrderTypeID and PackageTypeID, and InsertPurchaseOrderCostDetail_List rebuilds one
' such group by deactivating it, reusing or inserting rows, then deleting what stayed inactive.
Imports System.Data.SqlClient
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports System.Reflection

''' <summary>
''' Holds only Shared functions and no state, so every call gets everything it needs through its
''' arguments, chiefly the IConnectionVars that carries both the database connector and the error
''' handler.
''' </summary>
Public Class clsPurchaseOrderCostDetailTemplate

    ''' <summary>
    ''' Copies one row of the first table in dtsDataset into a new entity; iRow picks the row and
    ''' defaults to the first. When the connector reports the dataset empty, no case matches and the
    ''' entity comes back as newly constructed.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderCostDetailTemplate(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate

        Dim typPurchaseOrderCostDetailTemplate As New LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate

        Try

            ' DatasetIsEmpty returns a three-way TrueFalseErrorType, so a failed query is told
            ' apart from one that found nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    ' Columns are read by name, so the dataset must come from a query that returns
                    ' all of them, such as the one GetSQL_PurchaseOrderCostDetailTemplate builds.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typPurchaseOrderCostDetailTemplate.ID = .Item("ID")
                        typPurchaseOrderCostDetailTemplate.ProductID = .Item("ProductID")
                        typPurchaseOrderCostDetailTemplate.SupplierID = .Item("SupplierID")
                        typPurchaseOrderCostDetailTemplate.IncotermID = .Item("IncotermID")
                        typPurchaseOrderCostDetailTemplate.OrderTypeID = .Item("OrderTypeID")
                        typPurchaseOrderCostDetailTemplate.PackageTypeID = .Item("PackageTypeID")
                        typPurchaseOrderCostDetailTemplate.PurchaseCostID = .Item("PurchaseCostID")
                        typPurchaseOrderCostDetailTemplate.Rate1 = .Item("Rate1")
                        typPurchaseOrderCostDetailTemplate.Rate1IsPercent = .Item("Rate1IsPercent")
                        typPurchaseOrderCostDetailTemplate.Rate2Multiply = .Item("Rate2Multiply")
                        typPurchaseOrderCostDetailTemplate.Rate3Divide = .Item("Rate3Divide")
                        ' Only LastUpdated is guarded against DBNull; every other column is
                        ' assigned as read, and if the column is null the entity keeps its
                        ' LastUpdated from construction.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typPurchaseOrderCostDetailTemplate.LastUpdated = .Item("LastUpdated")
                        End If
                        typPurchaseOrderCostDetailTemplate.UpdatedByID = .Item("UpdatedByID")
                        typPurchaseOrderCostDetailTemplate.Active = .Item("Active")
                    End With

                ' The connector's stored exception is passed on because in this case no .NET
                ' exception has been thrown here.
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select


        Catch ex As System.Exception
            ' Any fields set before the exception stay set, so the caller can get back a partly
            ' filled entity rather than Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostDetailTemplate

    End Function
    ''' <summary>
    ''' Saves the entity over the row whose ID matches it, inside its own transaction, and returns
    ''' True only when both the statement and the commit succeed.
    ''' </summary>
    Public Shared Function UpdatePurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim cSQL As String = ""

            ' The transaction is opened before the SQL is built, so the Catch below always has a
            ' transaction to roll back.
            typConnection.dbcConnector.BeginTransaction()
            cSQL = GetSQL_Update_PurchaseOrderCostDetailTemplate(typPurchaseOrderCostDetailTemplate, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(cSQL)
            ' A failed commit also turns bReturn False, which sends it into the rollback and error
            ' report below.
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same transaction flow as UpdatePurchaseOrderCostDetailTemplate but adds a new row; the
    ''' entity's ID is not part of the insert.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim cSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            cSQL = GetSQL_Insert_PurchaseOrderCostDetailTemplate(typPurchaseOrderCostDetailTemplate, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(cSQL)
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update path, the connector's stored exception is cleared after
                ' reporting, so a later GetErrorException call will not see this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an INSERT whose column list and VALUES list are in the same order; a column added or
    ''' moved in one list must be matched in the other. Values are concatenated unquoted, so every
    ''' field except LastUpdated must render as a SQL literal on its own.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim cReturn As String = ""
        Try
            With typPurchaseOrderCostDetailTemplate
                cReturn = " INSERT INTO [PurchaseOrderCostDetailTemplate] "
                cReturn = cReturn + " ( "
                cReturn = cReturn + "  [ProductID] "
                cReturn = cReturn + ", [SupplierID] "
                cReturn = cReturn + ", [IncotermID] "
                cReturn = cReturn + ", [PurchaseCostID] "
                cReturn = cReturn + ", [Rate1] "
                cReturn = cReturn + ", [Rate1IsPercent] "
                cReturn = cReturn + ", [Rate2Multiply] "
                cReturn = cReturn + ", [Rate3Divide] "
                cReturn = cReturn + ", [LastUpdated] "
                cReturn = cReturn + ", [UpdatedByID] "
                cReturn = cReturn + ", [Active] "
                cReturn = cReturn + ", [OrderTypeID] "
                cReturn = cReturn + ", [PackageTypeID] "
                cReturn = cReturn + " ) "
                cReturn = cReturn + " VALUES "
                cReturn = cReturn + " ( "
                ' Values are written with & so each field is turned into its string form before
                ' joining.
                cReturn = cReturn + "  " & .ProductID
                cReturn = cReturn + ", " & .SupplierID
                cReturn = cReturn + ", " & .IncotermID
                cReturn = cReturn + ", " & .PurchaseCostID
                cReturn = cReturn + ", " & .Rate1
                cReturn = cReturn + ", " & .Rate1IsPercent
                cReturn = cReturn + ", " & .Rate2Multiply
                cReturn = cReturn + ", " & .Rate3Divide
                ' Date2SQL is the only value passed through the connector for formatting, since a
                ' date cannot be placed into the SQL unquoted.
                cReturn = cReturn + ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                cReturn = cReturn + ", " & .UpdatedByID
                cReturn = cReturn + ", " & .Active
                cReturn = cReturn + ", " & .OrderTypeID
                cReturn = cReturn + ", " & .PackageTypeID
                cReturn = cReturn + " ) "
            End With
        Catch ex As System.Exception
            ' On failure the caller gets a call to LogCriticalError naming this function instead
            ' of an insert, so running the returned text records the failure rather than writing a
            ' partial row.
            cReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cReturn
    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row whose ID equals the entity's ID; with
    ''' ID 42 the text ends in " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim cReturn As String = ""
        Try

            With typPurchaseOrderCostDetailTemplate
                cReturn = " UPDATE [PurchaseOrderCostDetailTemplate] "
                cReturn = cReturn + " SET "
                cReturn = cReturn + "  [ProductID] = " & .ProductID
                cReturn = cReturn + ", [SupplierID] = " & .SupplierID
                cReturn = cReturn + ", [IncotermID] = " & .IncotermID
                cReturn = cReturn + ", [PurchaseCostID] = " & .PurchaseCostID
                cReturn = cReturn + ", [Rate1] = " & .Rate1
                cReturn = cReturn + ", [Rate1IsPercent] = " & .Rate1IsPercent
                cReturn = cReturn + ", [Rate2Multiply] = " & .Rate2Multiply
                cReturn = cReturn + ", [Rate3Divide] = " & .Rate3Divide
                ' The entity's LastUpdated is ignored here and the database server's current time
                ' from getdate() is stored instead, unlike the insert, which writes the entity's
                ' value.
                cReturn = cReturn + ", [LastUpdated] = getdate() "
                cReturn = cReturn + ", [UpdatedByID] = " & .UpdatedByID
                cReturn = cReturn + ", [Active] = " & .Active
                cReturn = cReturn + ", [OrderTypeID] = " & .OrderTypeID
                cReturn = cReturn + ", [PackageTypeID] = " & .PackageTypeID
                cReturn = cReturn + " WHERE "
                cReturn = cReturn + " [ID] "
                cReturn = cReturn + " = "
                ' The ID is appended directly after " = " with no trailing space, so anything
                ' added after it must start with a space.
                cReturn = cReturn & .ID
            End With
        Catch ex As Exception
            cReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cReturn
    End Function

    ''' <summary>
    ''' Builds a DELETE for a single row by ID and only returns the text; nothing here runs it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderCostDetailTemplate(ByVal typPurchaseOrderCostDetailTemplate As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim cReturn As String = ""
        Try
            cReturn = " DELETE [PurchaseOrderCostDetailTemplate] "
            cReturn = cReturn + " WHERE "
            cReturn = cReturn + " [ID] = " & typPurchaseOrderCostDetailTemplate.ID
        Catch ex As System.Exception
            cReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cReturn
    End Function

    ''' <summary>
    ''' Runs a DELETE of every row in the entity's group, matched on all five group keys and not on
    ''' ID or PurchaseCostID, with no transaction of its own.
    ''' </summary>
    Public Shared Function Delete_PurchaseOrderCostDetailTemplate_Group(ByVal typPurchaseOrderCostDetailTemplate As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim cSQL As String = ""
        Dim bReturn As Boolean
        Try
            cSQL = " DELETE [PurchaseOrderCostDetailTemplate] "
            cSQL = cSQL & " WHERE "
            cSQL = cSQL & " ProductID = " & typPurchaseOrderCostDetailTemplate.ProductID
            cSQL = cSQL & " AND SupplierID = " & typPurchaseOrderCostDetailTemplate.SupplierID
            cSQL = cSQL & " AND IncotermID = " & typPurchaseOrderCostDetailTemplate.IncotermID
            cSQL = cSQL & " AND OrderTypeID = " & typPurchaseOrderCostDetailTemplate.OrderTypeID
            cSQL = cSQL & " AND PackageTypeID = " & typPurchaseOrderCostDetailTemplate.PackageTypeID


            ' bReturn is set only by this call, so if building the SQL throws, the function
            ' returns the Boolean default of False.
            bReturn = typConnection.dbcConnector.ExecSQL(cSQL)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the SELECT for every column of the table; sCondition is appended directly after the
    ''' table name, so it must start with a space and its own keyword.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderCostDetailTemplate(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim cReturn As String = ""
        Try
            cReturn = " SELECT "
            cReturn = cReturn + "  [ID] "
            cReturn = cReturn + ", [ProductID] "
            cReturn = cReturn + ", [SupplierID] "
            cReturn = cReturn + ", [IncotermID] "
            cReturn = cReturn + ", [PurchaseCostID] "
            cReturn = cReturn + ", [Rate1] "
            cReturn = cReturn + ", [Rate1IsPercent] "
            cReturn = cReturn + ", [Rate2Multiply] "
            cReturn = cReturn + ", [Rate3Divide] "
            cReturn = cReturn + ", [LastUpdated] "
            cReturn = cReturn + ", [UpdatedByID] "
            cReturn = cReturn + ", [Active] "
            cReturn = cReturn + ", [OrderTypeID] "
            cReturn = cReturn + ", [PackageTypeID] "
            cReturn = cReturn + " FROM [PurchaseOrderCostDetailTemplate] "
            ' With sCondition left empty, the query returns the whole table.
            cReturn = cReturn + sCondition
        Catch ex As System.Exception
            cReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cReturn
    End Function

    ''' <summary>
    ''' Looks up one row by its ID by passing a WHERE clause to the String overload; for ID 42 the
    ''' clause is " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetailTemplate(ByVal lPurchaseOrderCostDetailTemplateID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate
        Dim typPurchaseOrderCostDetailTemplate As New LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate
        Try
            ' The Long argument selects the other overload because that overload takes the clause
            ' as a String.
            typPurchaseOrderCostDetailTemplate = GetPurchaseOrderCostDetailTemplate(" WHERE [ID] = " & lPurchaseOrderCostDetailTemplateID, typConnection)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostDetailTemplate
    End Function
    ''' <summary>
    ''' Runs the SELECT with the caller's clause and maps the result, so if the clause matches
    ''' several rows only the first is returned.
    ''' </summary>
    Public Shared Function GetPurchaseOrderCostDetailTemplate(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate
        Dim typPurchaseOrderCostDetailTemplate As New LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate
        Try
            Dim cSQL As String = ""
            cSQL = GetSQL_PurchaseOrderCostDetailTemplate(typConnection, sSearchClause)
            ' No row index is passed, so Populate_PurchaseOrderCostDetailTemplate reads row 0 of
            ' the result.
            typPurchaseOrderCostDetailTemplate = Populate_PurchaseOrderCostDetailTemplate(typConnection.dbcConnector.GetDataSet(cSQL), typConnection)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrderCostDetailTemplate
    End Function

    ''' <summary>
    ''' Makes the template group named by typTemplateGroup match the cost details of
    ''' typPurchaseOrder, reusing existing rows for cost types that stay. Example: the group holds
    ''' rows for PurchaseCostID 5 and 7 and the order has details for 5 and 9; all rows go inactive,
    ''' 5 finds its inactive row and is updated back to active, 9 finds none and is inserted, and
    ''' the final delete removes 7.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderCostDetail_List(ByVal typPurchaseOrder As LANTAVIA.Entities.cls_PurchaseOrder, ByVal typTemplateGroup As LANTAVIA.Entities.cls_PurchaseOrderCostDetailTemplate, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Dim bReturn As Boolean
        Dim cSQL As String
        Dim dstCheck As DataSet
        Dim typTemplateItem As cls_PurchaseOrderCostDetailTemplate
        Dim dteLastUpdated As Date

        Try
            cSQL = ""
            ' One timestamp is taken for the whole run, so every row written by this call gets the
            ' same LastUpdated value before it is written.
            dteLastUpdated = Date.Now

            ' Marking the whole group inactive first lets the lookup below find rows that can be
            ' reused and lets the final delete remove rows no longer wanted.
            cSQL = "UPDATE PurchaseOrderCostDetailTemplate Set Active = 0 WHERE "
            cSQL = cSQL & " ProductID = " & typTemplateGroup.ProductID
            cSQL = cSQL & " AND SupplierID = " & typTemplateGroup.SupplierID
            cSQL = cSQL & " AND IncotermID = " & typTemplateGroup.IncotermID
            cSQL = cSQL & " AND OrderTypeID = " & typTemplateGroup.OrderTypeID
            cSQL = cSQL & " AND PackageTypeID = " & typTemplateGroup.PackageTypeID

            bReturn = typConnection.dbcConnector.ExecSQL(cSQL)

            ' Each qualifying detail is saved in its own transaction through the Update or Insert
            ' functions, while the surrounding deactivate and delete statements run outside any
            ' transaction.
            For Each typPurchaseOrderCostDetail As cls_PurchaseOrderCostDetail In typPurchaseOrder.PurchaseOrderCostDetails
                ' Details with no cost type, a zero Rate1 or a negative CostMethodENum are
                ' skipped, so their old rows stay inactive and are deleted at the end.
                If typPurchaseOrderCostDetail.PurchaseCostID > 0 AndAlso typPurchaseOrderCostDetail.Rate1 <> 0 AndAlso typPurchaseOrderCostDetail.CostMethodENum >= 0 Then

                    typTemplateItem = New cls_PurchaseOrderCostDetailTemplate
                    ' Only inactive rows are searched. If two details share a PurchaseCostID, the
                    ' first reactivates the old row and the second finds nothing inactive, so a
                    ' second row is inserted.
                    cSQL = "SELECT ID from PurchaseOrderCostDetailTemplate WHERE "
                    cSQL = cSQL & " ProductID = " & typTemplateGroup.ProductID
                    cSQL = cSQL & " AND SupplierID = " & typTemplateGroup.SupplierID
                    cSQL = cSQL & " AND IncotermID = " & typTemplateGroup.IncotermID
                    cSQL = cSQL & " AND OrderTypeID = " & typTemplateGroup.OrderTypeID
                    cSQL = cSQL & " AND PackageTypeID = " & typTemplateGroup.PackageTypeID
                    cSQL = cSQL & " AND PurchaseCostID = " & typPurchaseOrderCostDetail.PurchaseCostID
                    cSQL = cSQL & " AND Active = 0 "
                    dstCheck = typConnection.dbcConnector.GetDataSet(cSQL)
                    ' If the lookup finds nothing or fails, the template item keeps the ID it had
                    ' when constructed, which leads to the insert branch below as long as that ID
                    ' is not above zero.
                    If typConnection.dbcConnector.DatasetIsEmpty(dstCheck) = TrueFalseErrorType.False Then
                        ' Only the first matching row is used; any other inactive rows with the
                        ' same cost type stay inactive and are removed by the final delete.
                        If dstCheck.Tables(0).Rows(0).Item(0) > 0 Then typTemplateItem.ID = dstCheck.Tables(0).Rows(0).Item(0)
                    End If

                    With typTemplateItem
                        .ProductID = typTemplateGroup.ProductID
                        .SupplierID = typTemplateGroup.SupplierID
                        .IncotermID = typTemplateGroup.IncotermID
                        .OrderTypeID = typTemplateGroup.OrderTypeID
                        .PackageTypeID = typTemplateGroup.PackageTypeID
                        .PurchaseCostID = typPurchaseOrderCostDetail.PurchaseCostID
                        .Rate1 = typPurchaseOrderCostDetail.Rate1
                        .Rate1IsPercent = typPurchaseOrderCostDetail.Rate1IsPercent
                        .Rate2Multiply = typPurchaseOrderCostDetail.Rate2Multiply
                        .Rate3Divide = typPurchaseOrderCostDetail.Rate3Divide
                        .LastUpdated = dteLastUpdated
                        .UpdatedByID = typConnection.chlHandler.UserID
                        ' Setting Active back to Yes is what keeps a reused row out of the final
                        ' delete.
                        .Active = LANTAVIA.Enums.YesNoType.Yes
                        ' A positive ID means an inactive row was found above, so it is
                        ' overwritten and reactivated instead of adding a duplicate.
                        If .ID > 0 Then
                            UpdatePurchaseOrderCostDetailTemplate(typTemplateItem, typConnection)
                        Else
                            InsertPurchaseOrderCostDetailTemplate(typTemplateItem, typConnection)
                        End If
                    End With
                End If
            Next

            ' Removes every group row still inactive, that is the rows whose cost type is no
            ' longer in the order's qualifying details.
            cSQL = "DELETE from PurchaseOrderCostDetailTemplate WHERE Active = 0 AND "
            cSQL = cSQL & " ProductID = " & typTemplateGroup.ProductID
            cSQL = cSQL & " AND SupplierID = " & typTemplateGroup.SupplierID
            cSQL = cSQL & " AND IncotermID = " & typTemplateGroup.IncotermID
            cSQL = cSQL & " AND OrderTypeID = " & typTemplateGroup.OrderTypeID
            cSQL = cSQL & " AND PackageTypeID = " & typTemplateGroup.PackageTypeID

            ' bReturn reflects only this final delete; results of the first update and of each
            ' per-detail save are not combined into it.
            bReturn = typConnection.dbcConnector.ExecSQL(cSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The function declares no return type, so the Boolean is returned as Object.
        Return bReturn
    End Function

End Class
