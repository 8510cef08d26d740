' Maps rows of the link table between functions and function groups to cls_Function_FunctionGroup
' objects, and writes them back. Reads go through GetSQL_Function_FunctionGroup, which appends a
' caller-supplied clause to a fixed SELECT. Populate_Function_FunctionGroupList then turns the
' connector's DataSet into a list. Insert and update build their statement with the matching
' GetSQL_ method and run it in a transaction on the connector passed in, committing on success and
' rolling back otherwise. All connector and error-handler access goes through the IConnectionVars
' argument.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Has only shared members and keeps no state of its own; everything arrives through parameters.
''' </summary>
Public Class clsFunction_FunctionGroup


#Region " ----- Essential Routines (Populate/ Insert / Update / Delete) ---------- "

    ' Function_FunctionGroup DataSet:  Populate cls_Function_FunctionGroup objects and 
    ' populate that into a collection
    Public Shared Function Populate_Function_FunctionGroupList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, _
                                         Optional ByVal iRow As Integer = 0) As List(Of cls_Function_FunctionGroup)

        ' Created before the Try, so the caller gets a list rather than Nothing on empty input, a
        ' dataset error or an exception. After an exception partway through the loop, the rows
        ' already read are kept.
        Dim typFunction_FunctionGroupCollection As New List(Of cls_Function_FunctionGroup)

        Try
            ' DatasetIsEmpty gives one of three states. Error is reported with the connector's
            ' stored exception, and True (no rows) returns quietly with the empty list.
            Dim enmIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If enmIsEmpty = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 typConnection.dbcConnector.GetErrorException, _
                                                 MsgBoxStyle.Critical)
                Return typFunction_FunctionGroupCollection
            ElseIf enmIsEmpty = TrueFalseErrorType.True Then
                Return typFunction_FunctionGroupCollection
            End If

            ' Only the first table of the DataSet is read.
            For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows
                With dtrDataRow
                    Dim typFunction_FunctionGroup As New cls_Function_FunctionGroup

                    ' These column names match the SELECT built by GetSQL_Function_FunctionGroup.
                    ' A result set without one of them makes Item throw, and the Catch handles it.
                    typFunction_FunctionGroup.ID = .Item("ID")
                    typFunction_FunctionGroup.FunctionID = .Item("FunctionID")
                    typFunction_FunctionGroup.FunctionGroupID = .Item("FunctionGroupID")

                    typFunction_FunctionGroupCollection.Add(typFunction_FunctionGroup)

                End With
            Next    ' for every row in the datatable

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFunction_FunctionGroupCollection

    End Function

    ' Function_FunctionGroup Update:  Update one record in the database
    Public Shared Function UpdateFunction_FunctionGroup(ByVal typFunction_FunctionGroup As cls_Function_FunctionGroup, _
                           ByVal typConnection As IConnectionVars) As Boolean
        ' Starts as False, so any path that does not reach a successful commit reports failure.
        UpdateFunction_FunctionGroup = False

        Try
            ' to specify a transaction...
            typConnection.dbcConnector.BeginTransaction()

            ' The statement is built after the transaction opens. If building fails, the text is a
            ' LogCriticalError call, and that call is what gets executed in the transaction.
            Dim strSQLStatement As String = GetSQL_Update_Function_FunctionGroup(typFunction_FunctionGroup, typConnection)
            UpdateFunction_FunctionGroup = typConnection.dbcConnector.ExecTransaction(strSQLStatement)

            ' Commit only follows a successful execute, and its own result becomes the return
            ' value, so a failed commit also counts as failure.
            If UpdateFunction_FunctionGroup Then
                UpdateFunction_FunctionGroup = typConnection.dbcConnector.CommitTransaction
            End If

            ' A failed execute or a failed commit rolls back, then reports the connector's stored
            ' exception.
            If Not UpdateFunction_FunctionGroup Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 typConnection.dbcConnector.GetErrorException, _
                                                 MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Rolls back the transaction opened above before reporting the exception.
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

            Return False
        End Try
    End Function

    ' Function_FunctionGroup Insert:  Insert one record into the database
    Public Shared Function InsertFunction_FunctionGroup(ByVal typFunction_FunctionGroup As cls_Function_FunctionGroup, _
                ByVal typConnection As IConnectionVars) As Boolean
        ' Starts as False; only an execute followed by a successful commit turns it True.
        InsertFunction_FunctionGroup = False

        Try
            ' to specify a transaction...
            typConnection.dbcConnector.BeginTransaction()

            Dim strSQLStatement As String = GetSQL_Insert_Function_FunctionGroup(typFunction_FunctionGroup, typConnection)
            InsertFunction_FunctionGroup = typConnection.dbcConnector.ExecTransaction(strSQLStatement)

            If InsertFunction_FunctionGroup Then
                InsertFunction_FunctionGroup = typConnection.dbcConnector.CommitTransaction
            End If

            If Not InsertFunction_FunctionGroup Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 typConnection.dbcConnector.GetErrorException, _
                                                 MsgBoxStyle.Critical)
                ' Unlike the update path, the stored exception is cleared here after it has been
                ' reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

            Return False
        End Try

    End Function

#End Region

#Region " ----- Required SQL Code Generating functions ----- "
    ''' <summary>
    ''' Only the two foreign keys are in the column list; ID is not written. For example, FunctionID
    ''' 3 and FunctionGroupID 5 give VALUES (  3, 5 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_Function_FunctionGroup(ByVal typFunction_FunctionGroup As cls_Function_FunctionGroup, _
                        ByVal typConnection As IConnectionVars) As String

        Dim strSQLStatement As String = ""

        Try

            With typFunction_FunctionGroup

                strSQLStatement = " INSERT INTO [Function_FunctionGroup] "
                strSQLStatement += " ( "
                strSQLStatement += "  [FunctionID] "
                strSQLStatement += ", [FunctionGroupID] "
                strSQLStatement += " ) "
                strSQLStatement += " VALUES "
                strSQLStatement += " ( "
                strSQLStatement += "  " & .FunctionID
                strSQLStatement += ", " & .FunctionGroupID
                strSQLStatement += " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text is a LogCriticalError call with this method's name, so
            ' the caller still gets a statement instead of an empty string.
            strSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQLStatement

    End Function

    ''' <summary>
    ''' Rewrites both foreign keys of the row chosen by ID. For example, ID 12 gives WHERE [ID] =
    ''' 12.
    ''' </summary>
    Public Shared Function GetSQL_Update_Function_FunctionGroup(ByVal typFunction_FunctionGroup As cls_Function_FunctionGroup, _
                        ByVal typConnection As IConnectionVars) As String

        Dim strSQLStatement As String = ""

        Try

            With typFunction_FunctionGroup

                strSQLStatement = " UPDATE [Function_FunctionGroup] "
                strSQLStatement += " SET "
                strSQLStatement += "  [FunctionID] = " & .FunctionID
                strSQLStatement += ", [FunctionGroupID] = " & .FunctionGroupID
                strSQLStatement += " WHERE "
                strSQLStatement += " [ID] "
                strSQLStatement += " = "
                strSQLStatement &= .ID

            End With

        Catch ex As Exception
            strSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQLStatement

    End Function

    ''' <summary>
    ''' Only the object's ID is read to pick the row.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Function_FunctionGroup(ByVal typFunction_FunctionGroup As cls_Function_FunctionGroup, _
                        ByVal typConnection As IConnectionVars) As String

        Dim strSQLStatement As String = ""

        Try

            strSQLStatement = " DELETE [Function_FunctionGroup] "
            strSQLStatement += " WHERE "
            strSQLStatement += " [ID] = " & typFunction_FunctionGroup.ID

        Catch ex As Exception
            strSQLStatement = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQLStatement

    End Function
#End Region

#Region " ----- Required Functions - (Get one record)  ----- "

    ''' <summary>
    ''' sCondition is appended as-is after the FROM, so it must bring its own keyword and leading
    ''' space, such as " WHERE [ID] = 4". Left empty, the query selects every row.
    ''' </summary>
    Public Shared Function GetSQL_Function_FunctionGroup(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_Function_FunctionGroup = ""

        Try
            GetSQL_Function_FunctionGroup = " SELECT "
            GetSQL_Function_FunctionGroup += "  [ID] "
            GetSQL_Function_FunctionGroup += ", [FunctionID] "
            GetSQL_Function_FunctionGroup += ", [FunctionGroupID] "
            GetSQL_Function_FunctionGroup += " FROM [Function_FunctionGroup] "
            GetSQL_Function_FunctionGroup += sCondition
        Catch ex As Exception
            GetSQL_Function_FunctionGroup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ' Function_FunctionGroup Get:  Retrieve one record from the database for the passed ID
    Public Shared Function GetFunction_FunctionGroup(ByVal lFunction_FunctionGroupID As Long, ByVal typConnection As IConnectionVars) As cls_Function_FunctionGroup
        ' Starts with a fresh object, which is still returned if the lookup throws.
        GetFunction_FunctionGroup = New cls_Function_FunctionGroup

        Try
            ' Passing a String selects the clause overload below, not a recursive call to this
            ' one.
            GetFunction_FunctionGroup = GetFunction_FunctionGroup(" WHERE [ID] = " & lFunction_FunctionGroupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Function_FunctionGroup Get:  Retreive one record from the database for the passed condition
    Public Shared Function GetFunction_FunctionGroup(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_Function_FunctionGroup
        Dim atypFunction_FunctionGroups As New List(Of cls_Function_FunctionGroup)

        Try
            Dim strSQL As String = GetSQL_Function_FunctionGroup(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            atypFunction_FunctionGroups = Populate_Function_FunctionGroupList(dtsDataset, typConnection)
            ' When the clause matches several rows, only the first is returned, and the SELECT
            ' sets no order.
            If atypFunction_FunctionGroups.Count > 0 Then Return atypFunction_FunctionGroups.Item(0)

            ' A new, empty object means no match; the same is returned after an exception.
            Return New cls_Function_FunctionGroup

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New cls_Function_FunctionGroup

    End Function

    ' FunctionGroup Get:  Retreive the records from the database for the passed condition
    Public Shared Function GetFunction_FunctionGroupList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_Function_FunctionGroup)
        ' An empty list is returned when nothing matches or an error occurs.
        Dim atypFunction_FunctionGroups As New List(Of cls_Function_FunctionGroup)

        Try
            Dim strSQL As String = GetSQL_Function_FunctionGroup(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            atypFunction_FunctionGroups = Populate_Function_FunctionGroupList(dtsDataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return atypFunction_FunctionGroups

    End Function

#End Region
End Class
