' Maps rows of the POSFunction table to cls_POSFunction objects and back, building SQL text by
' concatenation and running it through typConnection.dbcConnector. Reads go from GetPOSFunction or
' GetPOSFunctions to GetSQL_POSFunction, then GetDataSet, then a Populate method that fills the
' four table columns and a ReferenceTypeID looked up from the POS_ATTRIBUTE_REFERENCE parameter.
' Writes open a transaction, execute one generated statement, then pass the function's ID and
' ReferenceTypeID to clsPOSAttribute, clsPOSDataBinding and clsPOSClickFunction for linked rows,
' committing only when the main statement succeeded. Every method reports failures through
' chlHandler.Err_Handler instead of throwing and returns a default value.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports ManageParameters
Imports LANTAVIA.Interfaces
Imports System.Reflection

''' <summary>
''' Holds no state: every member is Shared and receives the connection it works on as a parameter.
''' </summary>
Public Class clsPOSFunction

#Region "Basic"

#Region "Populate"

    ''' <summary>
    ''' Reads row iRow of the first table, the first row by default; an empty dataset returns a
    ''' blank object, and an out-of-range iRow lands in the Catch and returns the object as filled
    ''' so far.
    ''' </summary>
    Public Shared Function Populate_POSFunction(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSFunction
        Dim typPOSFunction As New cls_POSFunction
        Try

            ' DatasetIsEmpty is three-state: True means no rows, False means rows to read, and any
            ' other value means the query itself failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.[True]
                Case TrueFalseErrorType.[False]
                    With dtsDataset.Tables(0).Rows(iRow)

                        typPOSFunction.ID = .Item("ID")
                        typPOSFunction.POSGroupID = .Item("POSGroupID")
                        ' ToString turns a DBNull Name or Description into an empty string instead
                        ' of failing.
                        typPOSFunction.Name = .Item("Name").ToString
                        typPOSFunction.Description = .Item("Description").ToString

                        ' ReferenceTypeID is not a table column; it is the parameter entry for
                        ' PosFunction, the same for every function, and is the type key that
                        ' attribute, binding and click-function rows use alongside the function's
                        ' ID.
                        Dim lReferenceTypeID As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.PosFunction, False).ID
                        typPOSFunction.ReferenceTypeID = lReferenceTypeID

                    End With
                Case Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned even after an error, so callers get a blank object rather than Nothing.
        Return typPOSFunction
    End Function

    ''' <summary>
    ''' Builds one object per row in table order; no rows gives an empty list, and an exception
    ''' mid-loop keeps the objects already added.
    ''' </summary>
    Public Shared Function Populate_POSFunctions(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_POSFunction)
        Dim Collection As New List(Of cls_POSFunction)
        Dim eErr As TrueFalseErrorType

        Try

            eErr = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case eErr
                Case TrueFalseErrorType.[True]
                    ' nessun record
                Case TrueFalseErrorType.[False]

                    ' ok, ci sono dati e procedo con la scrittura
                    For Each rowFound As DataRow In dtsDataset.Tables(0).Rows

                        With rowFound

                            Dim typPOSFunction As New cls_POSFunction With {
                                .ID = rowFound.Item("ID")
                            }

                            typPOSFunction.ID = .Item("ID")
                            typPOSFunction.POSGroupID = .Item("POSGroupID")
                            typPOSFunction.Name = .Item("Name").ToString
                            typPOSFunction.Description = .Item("Description").ToString

                            ' Looked up again for each row even though the value is the same for
                            ' all of them.
                            Dim lReferenceTypeID As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.PosFunction, False).ID
                            typPOSFunction.ReferenceTypeID = lReferenceTypeID

                            Collection.Add(typPOSFunction)

                        End With

                    Next
                Case Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Collection
    End Function

#End Region

#Region "Update"


    ''' <summary>
    ''' Rewrites the POSFunction row, then replaces the function's data bindings and click functions
    ''' with the lists on the object, keyed by ID and ReferenceTypeID, so ReferenceTypeID must
    ''' already be set, as Populate does; attributes are not touched here.
    ''' </summary>
    Public Shared Function UpdatePOSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As IConnectionVars) As Boolean
        Dim Result As Boolean = False
        Try

            ' The child saves are called between Begin and Commit so they run while this
            ' transaction is open.
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_POSFunction(typPOSFunction, typConnection)
            Result = typConnection.dbcConnector.ExecTransaction(sSQL)

            clsPOSDataBinding.SavePOSDataBindings(typPOSFunction.ID, typPOSFunction.ReferenceTypeID, typConnection, typPOSFunction.DataBindingList)
            clsPOSClickFunction.SavePOSClickFunctions(typPOSFunction.ID, typPOSFunction.ReferenceTypeID, typConnection, typPOSFunction.ClickFunctionList)

            ' Result reflects only the UPDATE; the child saves' outcomes are not read before
            ' committing.
            If Result Then
                Result = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Covers both a failed UPDATE and a failed commit.
            If Not Result Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Result
    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts the row, takes the database-assigned ID, then inserts every attribute, data binding
    ''' and click function on the object linked to that ID, all inside one transaction.
    ''' </summary>
    Public Shared Function InsertPOSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As IConnectionVars) As Boolean
        Dim Result As Boolean = False
        Try

            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String
            sSQL = GetSQL_Insert_POSFunction(typPOSFunction, typConnection)
            Result = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Read straight after the INSERT and before any child insert runs its own statement on
            ' the same connector; the caller's object keeps this ID even if the transaction later
            ' rolls back.
            typPOSFunction.ID = typConnection.dbcConnector.Identity

            ' Resolved here because a new object has not passed through Populate and may carry no
            ' ReferenceTypeID.
            typPOSFunction.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.PosFunction, False).ID

            ' Each child is stamped with the parent's keys before its insert, e.g. a new function
            ' with ID 42 gives every attribute ReferenceID 42 and the PosFunction reference type.
            For Each attribute In typPOSFunction.AttributeList
                attribute.ReferenceID = typPOSFunction.ID
                attribute.ReferenceTypeID = typPOSFunction.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(attribute, typConnection)
            Next

            For Each typPOSDataBinding In typPOSFunction.DataBindingList
                typPOSDataBinding.ReferenceID = typPOSFunction.ID
                typPOSDataBinding.ReferenceTypeID = typPOSFunction.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typPOSDataBinding, typConnection)
            Next

            For Each typPOSClickFunction In typPOSFunction.ClickFunctionList
                typPOSClickFunction.ReferenceID = typPOSFunction.ID
                typPOSClickFunction.ReferenceTypeID = typPOSFunction.ReferenceTypeID
                clsPOSClickFunction.InsertPOSClickFunction(typPOSClickFunction, typConnection)
            Next

            If Result Then
                Result = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not Result Then
                typConnection.dbcConnector.RollbackTransaction()
                'debug riga sotto per visualizzare il messaggio di errore
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the reported error so a later check on this connector does not pick it up
                ' again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Result
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Does not remove the POSFunction row: it sets POSGroupID to 0 on the caller's object, writes
    ''' that with the UPDATE statement, then removes binding and click-function links; the object
    ''' keeps POSGroupID 0 even if the transaction rolls back.
    ''' </summary>
    Public Shared Function DeletePOSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As IConnectionVars) As Boolean
        Dim Result As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            typPOSFunction.POSGroupID = 0
            Dim sSQL As String = GetSQL_Update_POSFunction(typPOSFunction, typConnection)
            Result = typConnection.dbcConnector.ExecTransaction(sSQL)


            ' Uses the object's ReferenceTypeID, so it must be populated for the right links to be
            ' matched.
            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSFunction.ID, typPOSFunction.ReferenceTypeID, typConnection)
            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSFunction.ID, typPOSFunction.ReferenceTypeID, typConnection)

            If Result Then
                Result = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not Result Then
                typConnection.dbcConnector.RollbackTransaction()
                'debug riga sotto per visualizzare il messaggio di errore
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Result
    End Function

#End Region


#Region "Query"

    ''' <summary>
    ''' ID is left out of the column list because the database assigns it; POSGroupID goes in as a
    ''' bare number and the text columns go through Str2SQL, e.g. POSGroupID 3 yields VALUES ( 3,
    ''' followed by the converted Name and Description.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSFunction

                sSQL = " INSERT INTO [POSFunction] "

                sSQL &= " ( "
                sSQL &= "  [POSGroupID] "
                sSQL &= ", [Name] "
                sSQL &= ", [Description] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .POSGroupID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " ) "

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An empty string on failure tells ExecTransaction callers nothing usable was built.
            sSQL = ""
        End Try
        Return sSQL
    End Function
    'inserisco la tabella e le modifiche alla key nella query di modifica
    Public Shared Function GetSQL_Update_POSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSFunction

                sSQL = " UPDATE [POSFunction] "
                sSQL &= " SET "
                sSQL &= "  [POSGroupID] = " & .POSGroupID
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= "" & .ID

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function
    'cancello dalla tabella 
    Public Shared Function GetSQL_Delete_POSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [POSFunction] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSFunction.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is pasted raw between FROM and GROUP BY, so it must be a whole clause with its
    ''' leading space, such as " WHERE [ID] = 5", or empty to return every row.
    ''' </summary>
    Public Shared Function GetSQL_POSFunction(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [PF].[ID] "
            sSQL &= ", [PF].[POSGroupID] "

            sSQL &= ", [PF].[Name] "
            sSQL &= ", [PF].[Description] "

            sSQL &= " FROM [POSFunction] [PF] "

            sSQL &= sCondition

            ' Grouping on every selected column makes identical result rows appear once.
            sSQL &= " GROUP BY "
            sSQL &= "  [PF].[ID] "
            sSQL &= ", [PF].[POSGroupID] "
            sSQL &= ", [PF].[Name] "
            sSQL &= ", [PF].[Description] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

#End Region

#End Region

#Region "Get"

    ''' <summary>
    ''' Overload chosen by a Long argument; it wraps the ID into a WHERE clause and defers to the
    ''' string overload.
    ''' </summary>
    Public Shared Function GetPOSFunction(ByVal lPOSFunctionID As Long, ByVal typConnection As IConnectionVars) As cls_POSFunction
        Dim typPOSFunction As New cls_POSFunction
        Try
            typPOSFunction = GetPOSFunction(" WHERE [ID] = " & lPOSFunctionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSFunction
    End Function

    ''' <summary>
    ''' Only the first matching row is mapped; a search with no match returns a blank object.
    ''' </summary>
    Public Shared Function GetPOSFunction(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSFunction
        Dim typPOSFunction As New cls_POSFunction
        Try

            Dim sSQL As String = GetSQL_POSFunction(typConnection, sSearchClause)
            typPOSFunction = Populate_POSFunction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSFunction
    End Function

    ''' <summary>
    ''' Same query path as the single-item overload, but maps every returned row.
    ''' </summary>
    Public Shared Function GetPOSFunctions(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSFunction)
        Dim typPOSFunctions As New List(Of cls_POSFunction)
        Try
            Dim sSQL As String = GetSQL_POSFunction(typConnection, sSearchClause)
            typPOSFunctions = Populate_POSFunctions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSFunctions
    End Function

#End Region

#Region "IsExist"

    ''' <summary>
    ''' True when another row has the given Name, ignoring the row whose ID is lExceptID, e.g.
    ''' renaming function 7 passes lExceptID 7 so its own current name does not count as a clash.
    ''' </summary>
    Public Shared Function IsExist_POSFunction(ByVal sCode As String, ByVal typConnection As IConnectionVars,
                                         Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim Ds As DataSet
            Dim sSQL As String

            ' The unqualified [Name] and [ID] resolve to the single aliased table [PF].
            sSQL = GetSQL_POSFunction(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

            Ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(Ds)
                Case TrueFalseErrorType.Error
                    ' A failed query is reported and treated as no duplicate found.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) : Return False
                Case TrueFalseErrorType.False : Return True
                Case TrueFalseErrorType.True : Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after a caught exception, giving False.
        Return bReturn
    End Function


#End Region


End Class
