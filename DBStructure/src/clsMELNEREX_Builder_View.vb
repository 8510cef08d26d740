' Maps rows of the MELNEREX_Builder_View table to cls_MELNEREX_Builder_View objects and back by
' building SQL text and running it through typConnection.dbcConnector. Reads go from
' GetMELNEREXBuilder_View or GetMELNEREXBuilder_Views to GetSQL_MELNEREXBuilder_View, then
' GetDataSet, then Populate_MELNEREXBuilder_View. Writes go from SaveMELNEREX_Builder_View to
' Insert or Update, which build their SQL with the GetSQL_ methods and run it with
' ExecTransaction. Every method is Shared and keeps no state between calls. Errors go to
' typConnection.chlHandler.Err_Handler instead of being thrown, so callers get a default object,
' an empty list, False or fallback SQL instead of an exception.
Option Strict Off
Option Explicit On

Imports LANTAVIA.Interfaces

Public Class clsMELNEREX_Builder_View
	
	''' <summary>
	''' Copies row lRow (the first row by default) of the first table into a new object, but only
	''' when DatasetIsEmpty reports false_. Text columns go through ToString, so a DBNull in them
	''' becomes "". The other columns are assigned as they come, relying on Option Strict Off for
	''' any conversion.
	''' </summary>
	Public Shared Function Populate_MELNEREXBuilder_View(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_MELNEREX_Builder_View
	
		Dim typMELNEREX_Builder_View As New cls_MELNEREX_Builder_View

        Try

            ' Any other result, such as an empty set, matches no Case and leaves the new object
            ' with its default values.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case LANTAVIA.Enums.TrueFalseErrorType.false_

                    ' An lRow at or past the row count throws here; the Catch reports it and the
                    ' unfilled object is still returned.
                    With dtsDataset.Tables(0).Rows(lRow)

                        typMELNEREX_Builder_View.ID = .Item("ID")
                        typMELNEREX_Builder_View.Name = .Item("Name").ToString
                        typMELNEREX_Builder_View.MELNEREXBuilderID = .Item("MELNEREXBuilderID")
                        typMELNEREX_Builder_View.ViewAlias = .Item("ViewAlias").ToString
                        typMELNEREX_Builder_View.ViewOrder = .Item("ViewOrder")
                        typMELNEREX_Builder_View.JoinType = .Item("JoinType")
                        typMELNEREX_Builder_View.JoinToViewID = .Item("JoinToViewID")
                        typMELNEREX_Builder_View.JoinToField = .Item("JoinToField").ToString
                        typMELNEREX_Builder_View.JoinFromField = .Item("JoinFromField").ToString

                    End With

                Case LANTAVIA.Enums.TrueFalseErrorType.error_occured

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select


        Catch exException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        ' The caller always gets an object, never Nothing; after a failure its ID keeps its
        ' default, which SaveMELNEREX_Builder_View reads as "not stored".
        Return typMELNEREX_Builder_View

    End Function

    ''' <summary>
    ''' Returns the result of ExecTransaction. When that is False, the connector's own exception is
    ''' passed to the error handler.
    ''' </summary>
    Public Shared Function Update_MELNEREXBuilder_View(ByVal typMELNEREX_Builder_View As cls_MELNEREX_Builder_View, ByVal typConnection As IConnectionVars) As Boolean

        Dim bInsert As Boolean = False
        Dim strSQL As String

        Try

            ' When Name or ViewAlias is empty, this returns "" and the handler has already been
            ' called.
            strSQL = GetSQL_Update_MELNEREXBuilder_View(typMELNEREX_Builder_View, typConnection)

            bInsert = typConnection.dbcConnector.ExecTransaction(strSQL)

            If Not bInsert Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return bInsert

    End Function

    ''' <summary>
    ''' On success the object's ID is overwritten with the connector's Identity value, so the
    ''' caller's instance carries the key of the new row.
    ''' </summary>
    Public Shared Function Insert_MELNEREXBuilder_View(ByVal typMELNEREXBuilder_View As cls_MELNEREX_Builder_View, ByVal typConnection As IConnectionVars) As Boolean

        Dim bInsert As Boolean = False

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_MELNEREXBuilder_View(typMELNEREXBuilder_View, typConnection)

            bInsert = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bInsert Then

                typMELNEREXBuilder_View.ID = typConnection.dbcConnector.Identity

            End If

            ' In VB, comparing a value to Nothing compares it to the type's default, so an ID
            ' still at 0 turns the result into False even after ExecTransaction succeeded.
            If typMELNEREXBuilder_View.ID = Nothing Then
                bInsert = False
            End If

        Catch exException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return bInsert

    End Function

    ''' <summary>
    ''' Looks up the stored row by the object's ID and inserts when nothing comes back, otherwise
    ''' updates. Example: a new object with ID 0 queries WHERE [ID] = 0, finds no row, so it is
    ''' inserted. An object with ID 12 whose row exists is updated. An ID whose row has been deleted
    ''' is inserted again and receives a new ID. Each save costs one extra SELECT.
    ''' </summary>
    Public Shared Function SaveMELNEREX_Builder_View(ByVal typMELNEREX_Builder_View As cls_MELNEREX_Builder_View, ByVal typConnection As IConnectionVars) As Boolean

        Return If(GetMELNEREXBuilder_View(typMELNEREX_Builder_View.ID, typConnection).ID = Nothing, Insert_MELNEREXBuilder_View(typMELNEREX_Builder_View, typConnection), Update_MELNEREXBuilder_View(typMELNEREX_Builder_View, typConnection))

    End Function

    ''' <summary>
    ''' Builds an INSERT that leaves [ID] out, so the database supplies the key. Text values pass
    ''' through Str2SQL. Numeric values are concatenated as their default string form.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MELNEREXBuilder_View(ByVal typMELNEREXBuilder_View As cls_MELNEREX_Builder_View, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typMELNEREXBuilder_View

                ' The VB = operator treats a Nothing string as equal to "", so this check also
                ' catches a Name that was never set.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If
                If .ViewAlias = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ViewAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                ' Example result: INSERT INTO [MELNEREX_Builder_View] ([Name], …) VALUES
                ' ('Orders', 5, 'o', 1, 2, 0, 'ID', 'OrderID'), with the quoting of the text
                ' values as Str2SQL produces it.
                strSQL = " INSERT INTO [MELNEREX_Builder_View] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [Name] "
                strSQL = strSQL & ", [MELNEREXBuilderID] "
                strSQL = strSQL & ", [ViewAlias] "
                strSQL = strSQL & ", [ViewOrder] "
                strSQL = strSQL & ", [JoinType] "
                strSQL = strSQL & ", [JoinToViewID] "
                strSQL = strSQL & ", [JoinToField] "
                strSQL = strSQL & ", [JoinFromField] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL = strSQL & ", " & .MELNEREXBuilderID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.ViewAlias)
                strSQL = strSQL & ", " & .ViewOrder
                strSQL = strSQL & ", " & .JoinType
                strSQL = strSQL & ", " & .JoinToViewID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.JoinToField)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.JoinFromField)
                strSQL = strSQL & " ) "

            End With

        Catch exException As Exception

            ' After an exception the caller receives this EXEC LogCriticalError statement instead
            ' of an INSERT. A caller such as Insert_MELNEREXBuilder_View runs that statement
            ' through ExecTransaction.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Applies the same two non-empty checks as the insert builder and writes every column except
    ''' [ID].
    ''' </summary>
    Public Shared Function GetSQL_Update_MELNEREXBuilder_View(ByVal typMELNEREXBuilder_View As cls_MELNEREX_Builder_View, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typMELNEREXBuilder_View

                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If
                If .ViewAlias = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ViewAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL = " UPDATE [MELNEREX_Builder_View] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL = strSQL & ", [MELNEREXBuilderID] = " & .MELNEREXBuilderID
                strSQL = strSQL & ", [ViewAlias] = " & typConnection.dbcConnector.Str2SQL(.ViewAlias)
                strSQL = strSQL & ", [ViewOrder] = " & .ViewOrder
                strSQL = strSQL & ", [JoinType] = " & .JoinType
                strSQL = strSQL & ", [JoinToViewID] = " & .JoinToViewID
                strSQL = strSQL & ", [JoinToField] = " & typConnection.dbcConnector.Str2SQL(.JoinToField)
                strSQL = strSQL & ", [JoinFromField] = " & typConnection.dbcConnector.Str2SQL(.JoinFromField)
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                ' Only the row whose ID matches is changed. MELNEREXBuilderID is rewritten too, so an
                ' update can move a view to another builder.
                strSQL = strSQL & .ID

            End With

        Catch exException As Exception

            ' As in the insert builder, a failure yields the LogCriticalError call in place of the
            ' UPDATE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Deletes the single row whose ID matches the object's ID. It only returns the SQL; nothing
    ''' here runs it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MELNEREXBuilder_View(ByVal typMELNEREXBuilder_View As cls_MELNEREX_Builder_View, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            ' DELETE without FROM is valid T-SQL.
            strSQL = " DELETE [MELNEREX_Builder_View] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typMELNEREXBuilder_View.ID

        Catch exException As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Overload that removes every view belonging to one builder, matched by MELNEREXBuilderID
    ''' rather than by ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MELNEREXBuilder_View(ByVal lBuilderID As Long, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [MELNEREX_Builder_View] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [MELNEREXBuilderID] = " & lBuilderID

        Catch exException As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended as given, straight after the table name. It must supply its own
    ''' leading space and keyword, for example " WHERE [MELNEREXBuilderID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_MELNEREXBuilder_View(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        ' The column order here matches the names read in Populate_MELNEREXBuilder_View, although
        ' Populate reads each column by name, not by position.
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [Name] "
            strSQL = strSQL & ", [MELNEREXBuilderID] "
            strSQL = strSQL & ", [ViewAlias] "
            strSQL = strSQL & ", [ViewOrder] "
            strSQL = strSQL & ", [JoinType] "
            strSQL = strSQL & ", [JoinToViewID] "
            strSQL = strSQL & ", [JoinToField] "
            strSQL = strSQL & ", [JoinFromField] "
            strSQL = strSQL & " FROM [MELNEREX_Builder_View] "
            ' With the default empty sCondition, the query returns every row of the table.
            strSQL = strSQL & sCondition

        Catch exException As Exception

            ' A failure returns the LogCriticalError call, which GetDataSet would then be asked to
            ' run.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Wraps the numeric ID in a WHERE clause and delegates to the String overload. On a miss, the
    ''' returned object keeps its default ID.
    ''' </summary>
    Public Shared Function GetMELNEREXBuilder_View(ByVal lMELNEREXBuilder_ViewID As Long, ByVal typConnection As IConnectionVars) As cls_MELNEREX_Builder_View

        Dim typMELNEREXBuilder_View As New cls_MELNEREX_Builder_View

        Try

            typMELNEREXBuilder_View = GetMELNEREXBuilder_View(" WHERE [ID] = " & lMELNEREXBuilder_ViewID, typConnection)

        Catch exException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return typMELNEREXBuilder_View

    End Function

    ''' <summary>
    ''' Only row 0 of the result is used. If the clause matches several rows, the others are
    ''' ignored. If it matches none, a fresh, unfilled object comes back.
    ''' </summary>
    Public Shared Function GetMELNEREXBuilder_View(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_MELNEREX_Builder_View

        Dim typMELNEREX_Builder_View As New cls_MELNEREX_Builder_View

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_MELNEREXBuilder_View(typConnection, sSearchClause)

            typMELNEREX_Builder_View = Populate_MELNEREXBuilder_View(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch exException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return typMELNEREX_Builder_View

    End Function

    ''' <summary>
    ''' Returns one object per row, in the order the database returns them, which is only fixed when
    ''' sSearchClause supplies an ORDER BY.
    ''' </summary>
    Public Shared Function GetMELNEREXBuilder_Views(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_MELNEREX_Builder_View)

        Dim lstMELNEREX_Builder_Views As New List(Of cls_MELNEREX_Builder_View)

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_MELNEREXBuilder_View(typConnection, sSearchClause)

            ' If GetDataSet returns no table, the Tables(0) access below throws and the Catch
            ' leaves the list empty.
            Dim dtsViews As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' The loop stays within the row count, so each Populate call gets a valid lRow. An
            ' exception part way through keeps the objects already added.
            For lRow As Integer = 0 To dtsViews.Tables(0).Rows.Count - 1
                lstMELNEREX_Builder_Views.Add(Populate_MELNEREXBuilder_View(dtsViews, typConnection, lRow))
            Next

        Catch exException As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exException, MsgBoxStyle.Critical)

        End Try

        Return lstMELNEREX_Builder_Views

    End Function

End Class
