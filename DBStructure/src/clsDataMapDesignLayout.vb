' Maps rows of the DataMapDesignLayout table to and from cls_DataMapDesignLayout entities by
' building SQL text and running it through the dbcConnector held in an IConnectionVars. Reads go
' from GetDataMapDesignLayout or GetDataMapDesignLayouts to GetSQL_DataMapDesignLayout, then
' dbcConnector.GetDataSet, then a Populate method that copies the six columns into entities.
' Writes go through SaveDataMapDesignLayout, which picks insert or update by ID; each of those
' opens a transaction, runs the generated statement, and commits or rolls back. Every method
' catches exceptions and passes them to chlHandler.Err_Handler, then falls back to a new entity, a
' list, an empty string or False.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Public Class clsDataMapDesignLayout

    ''' <summary>
    ''' Copies row iRow of the first table into a new entity. DatasetIsEmpty gives a three-way
    ''' result: FALSE copies the row, ERR reports the connector's stored exception, and any other
    ''' result leaves the new entity untouched. If a conversion throws partway, fields set before it
    ''' stay set. For example, a DBNull DataMapSelectID leaves ID filled and the rest unset.
    ''' </summary>
    Public Shared Function Populate_DataMapDesignLayout(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_DataMapDesignLayout

        Dim typDataMapDesignLayout As LANTAVIA.Entities.cls_DataMapDesignLayout = New LANTAVIA.Entities.cls_DataMapDesignLayout
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.FALSE

                    ' iRow defaults to 0, so a caller that does not pass it gets the first row
                    ' even when the query returned several. An iRow past the last row throws, and
                    ' the exception is reported by the Catch below.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' CLng and CInt throw on a DBNull column, while ToString on DBNull gives
                        ' an empty string. Null text columns therefore load as "", but null
                        ' numeric columns abort the copy.
                        typDataMapDesignLayout.ID = CLng(.Item("ID"))
                        typDataMapDesignLayout.DataMapSelectID = CLng(.Item("DataMapSelectID"))
                        typDataMapDesignLayout.TableTypeEnum = CInt(.Item("TableTypeEnum"))
                        typDataMapDesignLayout.TableName = .Item("TableName").ToString
                        typDataMapDesignLayout.Attribute = .Item("Attribute").ToString
                        typDataMapDesignLayout.Value = .Item("Value").ToString
                    End With

                Case TrueFalseErrorType.ERR
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDataMapDesignLayout

    End Function

    ''' <summary>
    ''' Builds one entity per row of the first table, in row order. If a row fails conversion, the
    ''' loop stops and the error is reported. The returned list then holds only the rows converted
    ''' before that one.
    ''' </summary>
    Public Shared Function Populate_DataMapDesignLayouts(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_DataMapDesignLayout)

        Dim typDataMapDesignLayouts As New List(Of LANTAVIA.Entities.cls_DataMapDesignLayout)

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.FALSE

                    For Each row As DataRow In dtsDataset.Tables(0).Rows
                        Dim typDataMapDesignLayout As New LANTAVIA.Entities.cls_DataMapDesignLayout
                        With row
                            typDataMapDesignLayout.ID = CLng(.Item("ID"))
                            typDataMapDesignLayout.DataMapSelectID = CLng(.Item("DataMapSelectID"))
                            typDataMapDesignLayout.TableTypeEnum = CInt(.Item("TableTypeEnum"))
                            typDataMapDesignLayout.TableName = .Item("TableName").ToString
                            typDataMapDesignLayout.Attribute = .Item("Attribute").ToString
                            typDataMapDesignLayout.Value = .Item("Value").ToString
                            ' Adding only after all six fields are set means a row that fails
                            ' conversion is never added half-filled.
                            typDataMapDesignLayouts.Add(typDataMapDesignLayout)
                        End With
                    Next

                Case TrueFalseErrorType.ERR
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typDataMapDesignLayouts

    End Function

    ''' <summary>
    ''' The function name doubles as the result variable. It ends True only when both
    ''' ExecTransaction and CommitTransaction return True.
    ''' </summary>
    Public Shared Function UpdateDataMapDesignLayout(ByVal typDataMapDesignLayout As LANTAVIA.Entities.cls_DataMapDesignLayout, ByVal typConnection As IConnectionVars) As Boolean
        UpdateDataMapDesignLayout = False
        Try
            Dim sSQL As String = ""
            ' The transaction is opened before the SQL is built, so a failure at any later step
            ' reaches a rollback, either in the check below or in the Catch.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_DataMapDesignLayout(typDataMapDesignLayout, typConnection)
            UpdateDataMapDesignLayout = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit result overwrites the execute result, so a failed commit also falls into
            ' the rollback branch below.
            If (UpdateDataMapDesignLayout) Then
                UpdateDataMapDesignLayout = typConnection.dbcConnector.CommitTransaction
            End If
            If Not (UpdateDataMapDesignLayout) Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same transaction flow as the update. Nothing here writes a new key back into the
    ''' entity, so it keeps its ID and a later Save of the same object inserts it again.
    ''' </summary>
    Public Shared Function InsertDataMapDesignLayout(ByVal typDataMapDesignLayout As LANTAVIA.Entities.cls_DataMapDesignLayout, ByVal typConnection As IConnectionVars) As Boolean
        InsertDataMapDesignLayout = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_DataMapDesignLayout(typDataMapDesignLayout, typConnection)
            InsertDataMapDesignLayout = typConnection.dbcConnector.ExecTransaction(sSQL)

            If (InsertDataMapDesignLayout) Then InsertDataMapDesignLayout = typConnection.dbcConnector.CommitTransaction
            If Not (InsertDataMapDesignLayout) Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Numeric fields are concatenated directly and text fields go through Str2SQL. For
    ''' DataMapSelectID 5 and TableTypeEnum 2, the VALUES list starts "  5, 2, " followed by the
    ''' three Str2SQL results. ID is not part of the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DataMapDesignLayout(typDataMapDesignLayout As LANTAVIA.Entities.cls_DataMapDesignLayout, ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_DataMapDesignLayout = ""
        Try
            Dim typ = typDataMapDesignLayout

            GetSQL_Insert_DataMapDesignLayout = " INSERT INTO [DataMapDesignLayout] "
            GetSQL_Insert_DataMapDesignLayout += " ( "
            GetSQL_Insert_DataMapDesignLayout += "  [DataMapSelectID] "
            GetSQL_Insert_DataMapDesignLayout += ", [TableTypeEnum] "
            GetSQL_Insert_DataMapDesignLayout += ", [TableName] "
            GetSQL_Insert_DataMapDesignLayout += ", [Attribute] "
            GetSQL_Insert_DataMapDesignLayout += ", [Value] "
            GetSQL_Insert_DataMapDesignLayout += " ) "
            GetSQL_Insert_DataMapDesignLayout += " VALUES "
            GetSQL_Insert_DataMapDesignLayout += " ( "
            GetSQL_Insert_DataMapDesignLayout += "  " & typ.DataMapSelectID
            GetSQL_Insert_DataMapDesignLayout += ", " & typ.TableTypeEnum
            GetSQL_Insert_DataMapDesignLayout += ", " & typConnection.dbcConnector.Str2SQL(typ.TableName)
            GetSQL_Insert_DataMapDesignLayout += ", " & typConnection.dbcConnector.Str2SQL(typ.Attribute)
            GetSQL_Insert_DataMapDesignLayout += ", " & typConnection.dbcConnector.Str2SQL(typ.Value)
            GetSQL_Insert_DataMapDesignLayout += " ) "
            typ = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_DataMapDesignLayout = ""
        End Try
    End Function
    ''' <summary>
    ''' Rewrites all five non-key columns of the row whose ID matches the entity. For ID 12, the
    ''' statement ends " WHERE  [ID]  = 12". On an exception it returns "", which
    ''' UpdateDataMapDesignLayout then passes to ExecTransaction.
    ''' </summary>
    Public Shared Function GetSQL_Update_DataMapDesignLayout(typDataMapDesignLayout As LANTAVIA.Entities.cls_DataMapDesignLayout, ByVal typConnection As IConnectionVars) As String

        GetSQL_Update_DataMapDesignLayout = ""
        Try
            Dim typ = typDataMapDesignLayout

            GetSQL_Update_DataMapDesignLayout = " UPDATE [DataMapDesignLayout] "
            GetSQL_Update_DataMapDesignLayout += " SET "
            GetSQL_Update_DataMapDesignLayout += "  [DataMapSelectID] = " & typ.DataMapSelectID
            GetSQL_Update_DataMapDesignLayout += ", [TableTypeEnum] = " & typ.TableTypeEnum
            GetSQL_Update_DataMapDesignLayout += ", [TableName] = " & typConnection.dbcConnector.Str2SQL(typ.TableName)
            GetSQL_Update_DataMapDesignLayout += ", [Attribute] = " & typConnection.dbcConnector.Str2SQL(typ.Attribute)
            GetSQL_Update_DataMapDesignLayout += ", [Value] = " & typConnection.dbcConnector.Str2SQL(typ.Value)

            GetSQL_Update_DataMapDesignLayout += " WHERE "
            GetSQL_Update_DataMapDesignLayout += " [ID] "

            GetSQL_Update_DataMapDesignLayout += " = "

            GetSQL_Update_DataMapDesignLayout += "" & typ.ID
            typ = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            GetSQL_Update_DataMapDesignLayout = ""
        End Try
    End Function
    ''' <summary>
    ''' Each item gets its own transaction. The Boolean results of insert and update are not
    ''' checked, so items saved before a failing one stay committed and the loop carries on.
    ''' </summary>
    Public Shared Sub SaveDataMapDesignLayout(ByVal dataMapDesignLayouts As List(Of LANTAVIA.Entities.cls_DataMapDesignLayout), ByVal typConnection As IConnectionVars)
        Try
            For Each dataMapDesignLayout In dataMapDesignLayouts
                ' ID 0 marks an unsaved entity and is inserted; any other value, including a
                ' negative one, is treated as an existing row and updated.
                If dataMapDesignLayout.ID = 0 Then
                    InsertDataMapDesignLayout(dataMapDesignLayout, typConnection)
                Else
                    UpdateDataMapDesignLayout(dataMapDesignLayout, typConnection)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only builds the DELETE text for the entity's ID; this method does not run it. For ID 7 the
    ''' result is " DELETE [DataMapDesignLayout]  WHERE  [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_DataMapDesignLayout(typDataMapDesignLayout As LANTAVIA.Entities.cls_DataMapDesignLayout, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_DataMapDesignLayout = ""
        Try
            GetSQL_Delete_DataMapDesignLayout = " DELETE [DataMapDesignLayout] "
            GetSQL_Delete_DataMapDesignLayout += " WHERE "
            GetSQL_Delete_DataMapDesignLayout += " [ID] = " & typDataMapDesignLayout.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_DataMapDesignLayout = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the fixed six-column SELECT with sCondition appended verbatim. An empty condition
    ''' selects every row, and " WHERE [DataMapSelectID] = 3" narrows the result to one
    ''' DataMapSelectID.
    ''' </summary>
    Public Shared Function GetSQL_DataMapDesignLayout(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_DataMapDesignLayout = ""

        Try
            GetSQL_DataMapDesignLayout = " SELECT "
            GetSQL_DataMapDesignLayout += "  [ID] "
            GetSQL_DataMapDesignLayout += ", [DataMapSelectID] "
            GetSQL_DataMapDesignLayout += ", [TableTypeEnum] "
            GetSQL_DataMapDesignLayout += ", [TableName] "
            GetSQL_DataMapDesignLayout += ", [Attribute] "
            GetSQL_DataMapDesignLayout += ", [Value] "
            GetSQL_DataMapDesignLayout += " FROM [DataMapDesignLayout] "
            ' The condition is appended as-is with no separator added. It relies on the trailing
            ' space after the table name and must itself be a complete WHERE or ORDER BY clause.
            GetSQL_DataMapDesignLayout += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_DataMapDesignLayout = ""
        End Try

    End Function

    ''' <summary>
    ''' Turns the ID into a clause and defers to the string overload. ID 7 becomes " WHERE [ID] =
    ''' 7". When no row matches, the entity comes back unfilled from Populate_DataMapDesignLayout.
    ''' </summary>
    Public Shared Function GetDataMapDesignLayout(ByVal lDataMapDesignLayoutID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_DataMapDesignLayout

        Dim typDataMapDesignLayout As LANTAVIA.Entities.cls_DataMapDesignLayout = New LANTAVIA.Entities.cls_DataMapDesignLayout
        Try
            typDataMapDesignLayout = GetDataMapDesignLayout(" WHERE [ID] = " & lDataMapDesignLayoutID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDataMapDesignLayout

    End Function


    ''' <summary>
    ''' Only the first returned row is used, even when the clause matches several rows.
    ''' </summary>
    Public Shared Function GetDataMapDesignLayout(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_DataMapDesignLayout

        Dim typDataMapDesignLayout As LANTAVIA.Entities.cls_DataMapDesignLayout = New LANTAVIA.Entities.cls_DataMapDesignLayout

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DataMapDesignLayout(typConnection, sSearchClause)
            ' The dataset goes straight to Populate_DataMapDesignLayout, whose DatasetIsEmpty
            ' check decides between copying, reporting and leaving the entity unfilled.
            typDataMapDesignLayout = Populate_DataMapDesignLayout(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDataMapDesignLayout

    End Function

    ''' <summary>
    ''' This is the list counterpart of the string overload above. It runs the same SELECT and
    ''' converts every returned row instead of only the first.
    ''' </summary>
    Public Shared Function GetDataMapDesignLayouts(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_DataMapDesignLayout)

        Dim typDataMapDesignLayouts As New List(Of LANTAVIA.Entities.cls_DataMapDesignLayout)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DataMapDesignLayout(typConnection, sSearchClause)
            ' Conversion errors are handled inside Populate_DataMapDesignLayouts. This Catch sees
            ' failures from building the SQL or fetching the dataset, and in that case the empty
            ' list created above is returned.
            typDataMapDesignLayouts = Populate_DataMapDesignLayouts(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDataMapDesignLayouts

    End Function

End Class
