' Maps rows of the MFG_ProductionLineCycleVariant table to and from
' cls_MFG_ProductionLineCycleVariant objects through shared functions. The GetSQL_ functions build
' SELECT, INSERT, UPDATE and DELETE text by concatenating field values. The Insert and Update
' functions run that text inside a transaction on typConnection.dbcConnector. The Get functions
' run the SELECT through GetDataSet and pass the result to the Populate functions. Each function
' catches its own exceptions, reports them through typConnection.chlHandler.Err_Handler, and
' returns a default value (empty string, False, empty list or new object) instead of throwing.
Imports System.Collections.Generic
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports LANTAVIA.Entities
Imports System.Web.HttpUtility
Imports LANTAVIA.Enums
Public Class clsMFG_ProductionLineCycleVariant
#Region "Populate Functions"
    Public Shared Function Populate_MFG_ProductionLineCycleVariantList(dtsDataset As DataSet, _
        typConnection As IConnectionVars, _
        Optional iRow As Integer = 0) As List(Of cls_MFG_ProductionLineCycleVariant)

        Dim lstMFG_ProductionLineCycleVariant As New List(Of cls_MFG_ProductionLineCycleVariant)

        Try
            ' DatasetIsEmpty returns a three-way result. Undefined means the check itself failed,
            ' so the connector's stored exception is reported. No means there are rows to read.
            ' Any other value, such as Yes, falls through and returns an empty list without any
            ' report.
            Dim dataError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If dataError <> TrueFalseErrorType.Undefined Then
                If dataError = TrueFalseErrorType.No Then
                    ' Only the first table of the dataset is read, so the SELECT must return
                    ' exactly the columns named below.
                    For Each datRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typMFG_ProductionLineCycleVariant As New cls_MFG_ProductionLineCycleVariant

                        With typMFG_ProductionLineCycleVariant
                            ' Columns are read by name and assigned with implicit conversion. If a
                            ' value such as DBNull cannot convert to the property type, it throws,
                            ' and the catch returns the rows already added while skipping the
                            ' rest.
                            .ID = datRow("ID")
                            .ProductLineCycleLineID = datRow("ProductLineCycleLineID")
                            .ProductID = datRow("ProductID")
                            .BOMID = datRow("BOMID")
                            .Qty = datRow("Qty")
                            .Position = datRow("Position")
                        End With

                        lstMFG_ProductionLineCycleVariant.Add(typMFG_ProductionLineCycleVariant)

                        datRow = Nothing
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)

        End Try

        Return lstMFG_ProductionLineCycleVariant

    End Function

    ''' <summary>
    ''' Fills a single object from a bound row view, for example the current row of a grid. A new
    ''' default object is always returned, even when the row is missing or a column fails to
    ''' convert.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCycleVariant(drvLine As DataRowView, _
        typConnection As IConnectionVars) As cls_MFG_ProductionLineCycleVariant

        Dim typMFG_ProductionLineCycleVariant As New cls_MFG_ProductionLineCycleVariant

        Try
            If drvLine Is Nothing Then
                ' A missing row is reported using whatever exception the connector last stored,
                ' because no exception exists here.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                With drvLine
                    ' If one assignment throws, the catch returns the object filled only up to
                    ' that column.
                    typMFG_ProductionLineCycleVariant.ID = .Item("ID")
                    typMFG_ProductionLineCycleVariant.ProductLineCycleLineID = .Item("ProductLineCycleLineID")
                    typMFG_ProductionLineCycleVariant.ProductID = .Item("ProductID")
                    typMFG_ProductionLineCycleVariant.BOMID = .Item("BOMID")
                    typMFG_ProductionLineCycleVariant.Qty = .Item("Qty")
                    typMFG_ProductionLineCycleVariant.Position = .Item("Position")
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typMFG_ProductionLineCycleVariant

    End Function

#End Region

#Region "Insert and Update Functions"
    ''' <summary>
    ''' Returns True only when both the statement and the commit succeed. Any other outcome rolls
    ''' back and reports, so the caller only needs to check the Boolean.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
        typConnection As IConnectionVars) As Boolean

        UpdateMFG_ProductionLineCycleVariant = False

        Try
            typConnection.dbcConnector.BeginTransaction()

            ' If the builder failed, it returns an EXEC LogCriticalError statement, and that
            ' statement is executed here in place of the update.
            Dim sSQL As String = GetSQL_Update_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant, typConnection)

            UpdateMFG_ProductionLineCycleVariant = typConnection.dbcConnector.ExecTransaction(sSQL)

            If UpdateMFG_ProductionLineCycleVariant Then
                ' The commit result replaces the exec result, so a failed commit also leads to the
                ' rollback below.
                UpdateMFG_ProductionLineCycleVariant = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This single check covers both a failed exec and a failed commit.
            If Not UpdateMFG_ProductionLineCycleVariant Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            ' An exception can come from BeginTransaction itself. In that case the rollback runs
            ' even though no transaction may be open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same begin, exec, commit or rollback sequence as the update. The difference is
    ''' that after reporting a failure, it also clears the connector's stored error.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
        typConnection As IConnectionVars) As Boolean

        InsertMFG_ProductionLineCycleVariant = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant, typConnection)

            InsertMFG_ProductionLineCycleVariant = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertMFG_ProductionLineCycleVariant Then
                InsertMFG_ProductionLineCycleVariant = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertMFG_ProductionLineCycleVariant Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clearing happens only on the non-exception failure path, after the stored
                ' exception has been passed to Err_Handler.
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the object's ID is ignored and the new row gets
    ''' whatever ID the table assigns. Values are appended unquoted using their string form, so each
    ''' field must render as a numeric literal.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineCycleVariant(
                typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
                typConnection As IConnectionVars) As String

        GetSQL_Insert_MFG_ProductionLineCycleVariant = ""

        Try

            With typMFG_ProductionLineCycleVariant
                GetSQL_Insert_MFG_ProductionLineCycleVariant = " INSERT INTO [MFG_ProductionLineCycleVariant] "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += " ( "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += "  [ProductLineCycleLineID] "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += ", [ProductID] "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += ", [BOMID] "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += ", [Qty] "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += ", [Position] "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += " ) "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += " VALUES "
                GetSQL_Insert_MFG_ProductionLineCycleVariant += " ( "
                ' For example, ProductLineCycleLineID 5, ProductID 12, BOMID 3, Qty 2 and Position
                ' 1 produce the tail " VALUES  (  5, 12, 3, 2, 1 ) ".
                GetSQL_Insert_MFG_ProductionLineCycleVariant += "  " & .ProductLineCycleLineID
                GetSQL_Insert_MFG_ProductionLineCycleVariant += ", " & .ProductID
                GetSQL_Insert_MFG_ProductionLineCycleVariant += ", " & .BOMID
                GetSQL_Insert_MFG_ProductionLineCycleVariant += ", " & .Qty
                GetSQL_Insert_MFG_ProductionLineCycleVariant += ", " & .Position
                GetSQL_Insert_MFG_ProductionLineCycleVariant += " ) "
            End With

        Catch ex As Exception
            ' On failure the result is a call to the LogCriticalError procedure named after this
            ' method, not an empty string. Callers that execute the result will therefore run that
            ' call.
            GetSQL_Insert_MFG_ProductionLineCycleVariant = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Updates every non-key column of the row whose ID matches the object's ID. An object still
    ''' holding its default ID therefore matches whatever row, if any, has that ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineCycleVariant(
            typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
            typConnection As IConnectionVars) As String

        GetSQL_Update_MFG_ProductionLineCycleVariant = ""

        Try

            With typMFG_ProductionLineCycleVariant
                GetSQL_Update_MFG_ProductionLineCycleVariant = " UPDATE [MFG_ProductionLineCycleVariant] "
                GetSQL_Update_MFG_ProductionLineCycleVariant += " SET "
                ' Each value is joined with & before +=, so += always adds string to string.
                GetSQL_Update_MFG_ProductionLineCycleVariant += "  [ProductLineCycleLineID] = " & .ProductLineCycleLineID
                GetSQL_Update_MFG_ProductionLineCycleVariant += ", [ProductID] = " & .ProductID
                GetSQL_Update_MFG_ProductionLineCycleVariant += ", [BOMID] = " & .BOMID
                GetSQL_Update_MFG_ProductionLineCycleVariant += ", [Qty] = " & .Qty
                GetSQL_Update_MFG_ProductionLineCycleVariant += ", [Position] = " & .Position
                GetSQL_Update_MFG_ProductionLineCycleVariant += " WHERE "
                GetSQL_Update_MFG_ProductionLineCycleVariant += " [ID] "
                GetSQL_Update_MFG_ProductionLineCycleVariant += " = "
                ' &= appends the bare ID as text. The + operator with a number operand could be
                ' treated as numeric addition instead.
                GetSQL_Update_MFG_ProductionLineCycleVariant &= .ID
            End With

        Catch ex As Exception
            GetSQL_Update_MFG_ProductionLineCycleVariant = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
#End Region

    ''' <summary>
    ''' Only builds the statement and does not execute it. For ID 7 the result is " DELETE
    ''' [MFG_ProductionLineCycleVariant]  WHERE  [ID] = 7", and the caller must run it, for example
    ''' inside its own transaction.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
        typConnection As IConnectionVars) As String

        GetSQL_Delete_MFG_ProductionLineCycleVariant = ""

        Try
            GetSQL_Delete_MFG_ProductionLineCycleVariant = " DELETE [MFG_ProductionLineCycleVariant] "
            GetSQL_Delete_MFG_ProductionLineCycleVariant += " WHERE "
            GetSQL_Delete_MFG_ProductionLineCycleVariant += " [ID] = " & typMFG_ProductionLineCycleVariant.ID

        Catch ex As Exception
            GetSQL_Delete_MFG_ProductionLineCycleVariant = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

#Region "Get Data Functions"
    ''' <summary>
    ''' The column list here must stay in step with the names read by the Populate functions.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineCycleVariant(typConnection As IConnectionVars,
            Optional sCondition As String = "") As String

        GetSQL_MFG_ProductionLineCycleVariant = ""

        Try
            GetSQL_MFG_ProductionLineCycleVariant = " SELECT "
            GetSQL_MFG_ProductionLineCycleVariant += "  [ID] "
            GetSQL_MFG_ProductionLineCycleVariant += ", [ProductLineCycleLineID] "
            GetSQL_MFG_ProductionLineCycleVariant += ", [ProductID] "
            GetSQL_MFG_ProductionLineCycleVariant += ", [BOMID] "
            GetSQL_MFG_ProductionLineCycleVariant += ", [Qty] "
            GetSQL_MFG_ProductionLineCycleVariant += ", [Position] "
            GetSQL_MFG_ProductionLineCycleVariant += " FROM [MFG_ProductionLineCycleVariant] "
            ' sCondition is appended verbatim with no separator. It must therefore begin with a
            ' space and a clause keyword, as in " WHERE [ID] = 7". An empty condition selects
            ' every row.
            GetSQL_MFG_ProductionLineCycleVariant += sCondition

        Catch ex As Exception
            GetSQL_MFG_ProductionLineCycleVariant = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Turns the numeric key into a WHERE clause, for example ID 42 gives " WHERE [ID] = 42". It
    ''' then defers to the string overload, which is picked because the argument is a String.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycleVariant(lMFG_ProductionLineCycleVariantID As Long, typConnection As IConnectionVars) As cls_MFG_ProductionLineCycleVariant

        Dim typMFG_ProductionLineCycleVariant As New cls_MFG_ProductionLineCycleVariant

        Try
            typMFG_ProductionLineCycleVariant = GetMFG_ProductionLineCycleVariant(" WHERE [ID] = " & CStr(lMFG_ProductionLineCycleVariantID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_ProductionLineCycleVariant

    End Function

    ''' <summary>
    ''' Returns the first matching row, or a new default object when nothing matches or an error
    ''' occurs. Callers cannot tell "not found" from "failed" except by the default property values.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycleVariant(sSearchClause As String, typConnection As IConnectionVars) As cls_MFG_ProductionLineCycleVariant

        Dim lstMFG_ProductionLineCycleVariant As New List(Of cls_MFG_ProductionLineCycleVariant)

        Try
            Dim sSQL As String = GetSQL_MFG_ProductionLineCycleVariant(typConnection, sSearchClause)
            lstMFG_ProductionLineCycleVariant = Populate_MFG_ProductionLineCycleVariantList(
                typConnection.dbcConnector.GetDataSet(sSQL),
                typConnection)
            ' When several rows match, all are loaded but only the first is kept, in whatever
            ' order the database returned them.
            If lstMFG_ProductionLineCycleVariant.Count > 0 Then
                Return lstMFG_ProductionLineCycleVariant.Item(0)
            Else
                Return New cls_MFG_ProductionLineCycleVariant
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, since both branches of the If above return.
        Return New cls_MFG_ProductionLineCycleVariant
    End Function

    ''' <summary>
    ''' Returns every matching row. The result is an empty list when no rows match, when the dataset
    ''' check fails, or when an exception occurs.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycleVariantList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_MFG_ProductionLineCycleVariant)

        Dim lstMFG_ProductionLineCycleVariant As New List(Of cls_MFG_ProductionLineCycleVariant)

        Try
            Dim sSQL As String = GetSQL_MFG_ProductionLineCycleVariant(typConnection, sSearchClause)
            ' Any exception raised by GetDataSet is caught here and leaves the list empty. Errors
            ' inside the Populate function are handled there instead, so the rows read before the
            ' error are kept.
            lstMFG_ProductionLineCycleVariant = Populate_MFG_ProductionLineCycleVariantList(
                typConnection.dbcConnector.GetDataSet(sSQL),
                typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstMFG_ProductionLineCycleVariant

    End Function
#End Region


End Class
