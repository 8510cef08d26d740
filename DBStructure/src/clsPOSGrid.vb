' Loads, saves and detaches POS grid records in the [POSGrid] table, mapping rows to cls_POSGrid
' objects. Reads go from GetPOSGrid or GetPOSGrids, through GetSQL_POSGrid, to the connector's
' GetDataSet and then Populate_POSGrid or Populate_POSGrids. Writes open a transaction on the
' shared connector, run the SQL built by the GetSQL_ functions, and pass the grid's ID and
' ReferenceTypeID to the click-function, data-binding and attribute helpers. The transaction is
' committed or rolled back at the end. Every method reports failures through chlHandler and
' returns a default value instead of throwing.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports System.Reflection

Public Class clsPOSGrid

#Region "Populate"

    ''' <summary>
    ''' Maps one row, chosen by iRow, from the first table. DatasetIsEmpty has three outcomes: Error
    ''' reports the connector's exception, True returns the fresh default object, and False reads
    ''' the row. If iRow is past the last row, Rows(iRow) throws before any field is set, so the
    ''' caller still gets a default object. A DBNull in ID, POSGroupID or SQLStatementName makes the
    ''' conversion throw, and the object comes back only partly filled. ToString turns a null Name
    ''' or Description into an empty string.
    ''' </summary>
    Public Shared Function Populate_POSGrid(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As cls_POSGrid

        Dim dtrRow As DataRow
        Dim typPOSGrid As New cls_POSGrid

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    ' nothing populated
                    ' leave object as it is
                Case TrueFalseErrorType.False
                    dtrRow = dtsDataset.Tables(0).Rows(iRow)

                    ' Populate Control
                    typPOSGrid.ID = CLng(dtrRow("ID"))

                    typPOSGrid.POSGroupID = CLng(dtrRow("POSGroupID"))

                    typPOSGrid.SQLStatementName = CType(dtrRow("SQLStatementName"), String)

                    typPOSGrid.Name = dtrRow("Name").ToString

                    typPOSGrid.Description = dtrRow("Description").ToString

                    ' ReferenceTypeID is not a column of this row. It is looked up from the
                    ' POS_ATTRIBUTE_REFERENCE parameter for the GRID kind, so every grid gets the
                    ' same value. Child records are keyed by this value together with ID.
                    Dim lAttributeReference As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.GRID, False).ID
                    typPOSGrid.ReferenceTypeID = lAttributeReference

                    dtrRow = Nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSGrid

    End Function

    ''' <summary>
    ''' Does the same mapping as Populate_POSGrid for every row, in dataset order. If a row throws,
    ''' the Catch returns the rows added so far, so the list can be shorter than the dataset.
    ''' </summary>
    Public Shared Function Populate_POSGrids(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_POSGrid)

        Dim dtrRow As DataRow
        Dim typPOSGrid As cls_POSGrid
        Dim lstPOSGrids As New List(Of cls_POSGrid)

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    ' nothing populated
                    ' leave object as it is
                Case TrueFalseErrorType.False
                    For Each dtrRow In dtsDataset.Tables(0).Rows

                        ' Populate Control
                        typPOSGrid = New cls_POSGrid With {.ID = CLng(dtrRow("ID"))}
                        typPOSGrid.ID = CLng(dtrRow("ID"))

                        typPOSGrid.POSGroupID = CLng(dtrRow("POSGroupID"))

                        typPOSGrid.SQLStatementName = dtrRow("SQLStatementName").ToString

                        typPOSGrid.Name = dtrRow("Name").ToString

                        typPOSGrid.Description = dtrRow("Description").ToString

                        ' This runs one parameter lookup for each row.
                        Dim lAttributeReference As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.GRID, False).ID
                        typPOSGrid.ReferenceTypeID = lAttributeReference

                        lstPOSGrids.Add(typPOSGrid)
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSGrids

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Rewrites the grid row and replaces its click functions and data bindings, all inside one
    ''' connector transaction. Attributes are not saved here. Commit is attempted only when the
    ''' grid's UPDATE succeeded. A failed commit, a failed UPDATE or any exception rolls back and
    ''' reports the error.
    ''' </summary>
    Public Shared Function UpdatePOSGrid(typPOSGrid As cls_POSGrid, typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""

            ' SQL it
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_POSGrid(typPOSGrid, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The saves key on ReferenceTypeID as well as ID, so the object needs the
            ' ReferenceTypeID that Populate gave it.
            clsPOSClickFunction.SavePOSClickFunctions(typPOSGrid.ID, typPOSGrid.ReferenceTypeID, typConnection, typPOSGrid.ClickFunctionList)

            clsPOSDataBinding.SavePOSDataBindings(typPOSGrid.ID, typPOSGrid.ReferenceTypeID, typConnection, typPOSGrid.DataBindingList)

            ' Run it

            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            bResult = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts the grid, then its attributes, click functions and data bindings, in one
    ''' transaction. The new ID must be read right after the INSERT, because each child is stamped
    ''' with it before its own insert. The commit decision rests on the grid INSERT's result.
    ''' </summary>
    Public Shared Function InsertPOSGrid(typPOSGrid As cls_POSGrid, typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""

            ' SQL it
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_POSGrid(typPOSGrid, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The database assigns ID, since the INSERT leaves it out. It is read back here,
            ' before any other statement runs.
            typPOSGrid.ID = typConnection.dbcConnector.Identity()

            ' Takes the place of whatever ReferenceTypeID the caller set, so children always get
            ' the GRID reference type.
            typPOSGrid.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.GRID, False).ID

            For Each typAttribute As cls_POSAttribute In typPOSGrid.AttributeList
                typAttribute.ReferenceID = typPOSGrid.ID
                typAttribute.ReferenceTypeID = typPOSGrid.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(typAttribute, typConnection)

            Next

            For Each typClickFunction As cls_POSClickFunction In typPOSGrid.ClickFunctionList
                typClickFunction.ReferenceID = typPOSGrid.ID
                typClickFunction.ReferenceTypeID = typPOSGrid.ReferenceTypeID
                clsPOSClickFunction.InsertPOSClickFunction(typClickFunction, typConnection)

            Next

            For Each typDataBinding As cls_POSDataBinding In typPOSGrid.DataBindingList
                typDataBinding.ReferenceID = typPOSGrid.ID
                typDataBinding.ReferenceTypeID = typPOSGrid.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typDataBinding, typConnection)

            Next


            ' Run it
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Resets the connector's stored error once it is reported, so it does not leak
                ' into the next operation's report.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            bResult = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Does not delete the row. It sets POSGroupID to 0 and writes the whole grid through the
    ''' UPDATE statement, which detaches the grid from its group. It then removes the data-binding
    ''' and click-function links, and commits only if the UPDATE succeeded. The caller's object
    ''' keeps POSGroupID = 0 afterwards, even on rollback.
    ''' </summary>
    Public Shared Function DeletePOSGrid(typPOSGrid As cls_POSGrid, typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()


            typPOSGrid.POSGroupID = 0
            sSQL = GetSQL_Update_POSGrid(typPOSGrid, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSGrid.ID, typPOSGrid.ReferenceTypeID, typConnection)

            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSGrid.ID, typPOSGrid.ReferenceTypeID, typConnection)

            ' Run it
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            bResult = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

#End Region

#Region "SQL"

    ''' <summary>
    ''' Builds an INSERT for the four data columns. POSGroupID is a number and is concatenated as it
    ''' is. The text fields go through Str2SQL. If building fails, it returns "".
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSGrid(typPOSGrid As cls_POSGrid, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typPOSGrid
                sSQL = " INSERT INTO [POSGrid] "
                sSQL &= " ( "

                sSQL &= "  [POSGroupID] "
                sSQL &= ", [Name] "
                sSQL &= ", [Description] "
                sSQL &= ", [SQLStatementName] "

                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "

                sSQL &= "  " & .POSGroupID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SQLStatementName)

                sSQL &= " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Builds an UPDATE of every data column, keyed on ID. For example, ID 12 and POSGroupID 3 give
    ''' " UPDATE [POSGrid]  SET   [POSGroupID] = 3, [Name] = …  WHERE  [ID]  = 12". The text values
    ''' are formatted by Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSGrid(typPOSGrid As cls_POSGrid, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typPOSGrid
                sSQL = " UPDATE [POSGrid] "
                sSQL &= " SET "

                sSQL &= "  [POSGroupID] = " & .POSGroupID
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [SQLStatementName] = " & typConnection.dbcConnector.Str2SQL(.SQLStatementName)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a DELETE statement keyed on the grid's ID. It returns "" if building fails.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSGrid(typPOSGrid As cls_POSGrid, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [POSGrid] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSGrid.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is spliced in verbatim between FROM and GROUP BY, so it can only be a leading
    ''' WHERE clause, including its keyword and a leading space. Anything like ORDER BY would
    ''' produce invalid SQL. An empty condition selects all rows. The GROUP BY lists every selected
    ''' column, so each distinct row appears once.
    ''' </summary>
    Public Shared Function GetSQL_POSGrid(typConnection As IConnectionVars, Optional sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "

            sSQL &= "  [PGRD].[ID] "
            sSQL &= ", [PGRD].[POSGroupID] "
            sSQL &= ", [PGRD].[SQLStatementName] "

            sSQL &= ", [PGRD].[Name] "
            sSQL &= ", [PGRD].[Description] "

            sSQL &= " FROM [POSGrid] [PGRD] "

            ' An unqualified [ID] in the condition resolves to [PGRD].[ID], because only one table
            ' is in the FROM.
            sSQL &= sCondition

            sSQL &= " GROUP BY "

            sSQL &= "  [PGRD].[ID] "
            sSQL &= ", [PGRD].[POSGroupID] "
            sSQL &= ", [PGRD].[SQLStatementName] "

            sSQL &= ", [PGRD].[Name] "
            sSQL &= ", [PGRD].[Description] "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Delegates to the string overload. For ID 5 the clause is " WHERE [ID] = 5". No match and a
    ''' failure both return a new default cls_POSGrid.
    ''' </summary>
    Public Shared Function GetPOSGrid(lPOSGridID As Long, typConnection As IConnectionVars) As cls_POSGrid

        Dim typPOSGrid As New cls_POSGrid

        Try
            typPOSGrid = GetPOSGrid(" WHERE [ID] = " & lPOSGridID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSGrid

    End Function

    ''' <summary>
    ''' Returns the first matching row mapped to an object, or a default object when there is no
    ''' match or an error occurs. Rows after the first are ignored.
    ''' </summary>
    Public Shared Function GetPOSGrid(sSearchClause As String, typConnection As IConnectionVars) As cls_POSGrid

        Dim typPOSGrid As New cls_POSGrid

        Try
            Dim sSQL As String = ""

            ' SQL it
            sSQL = GetSQL_POSGrid(typConnection, sSearchClause)

            ' Run it
            typPOSGrid = Populate_POSGrid(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSGrid

    End Function

    ''' <summary>
    ''' Returns every row that matches sSearchClause. It gives an empty list for no match or a
    ''' dataset error, and a partial list if mapping fails partway through.
    ''' </summary>
    Public Shared Function GetPOSGrids(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_POSGrid)

        Dim lstPOSGrids As New List(Of cls_POSGrid)

        Try
            Dim sSQL As String = ""

            ' SQL it
            sSQL = GetSQL_POSGrid(typConnection, sSearchClause)

            ' Run it
            lstPOSGrids = Populate_POSGrids(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSGrids

    End Function

#End Region

End Class
