' Maps MFG_ProductionLineCycle rows to cls_MFG_ProductionLineCycle entities and builds and runs
' the SQL that reads, inserts, updates and deletes them. Reads go through
' GetSQL_MFG_ProductionLineCycle, which adds a caller-supplied clause to a fixed SELECT.
' Populate_MFG_ProductionLineCycleList then turns the connector's dataset into a list, and the
' single-object getters take its first entry. Writes open a transaction on the shared
' typConnection.dbcConnector, run statements from the GetSQL_ builders, and commit only if every
' step reported success; otherwise they roll back and report through typConnection.chlHandler.
' SaveMFG_ProductionLineCycle also inserts the child lines and variants, using the connector's
' Identity after each insert to link children to the row just created.
Imports CentralHandlerLibrary
Imports LANTAVIA_DX_Controls
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIAGrid


''' <summary>
''' Every member except GetDetails is Shared, so an instance is needed only for the
''' AdvancedTextBox.iGetDetails implementation.
''' </summary>
Public Class clsMFG_ProductionLineCycle
    Implements AdvancedTextBox.iGetDetails

#Region "Populate Entity from Dataset"

    ''' <summary>
    ''' Builds one entity per row of the dataset's first table, in row order. The list is created
    ''' before the Try and returned after it, so an error state gives an empty list, and an
    ''' exception mid-loop returns the entities converted before the failing row.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCycleList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_MFG_ProductionLineCycle)

        Dim typMFG_ProductionLineCycleList As New List(Of cls_MFG_ProductionLineCycle)
        Dim typPLCStatus As TrueFalseErrorType

        Try

            ' DatasetIsEmpty is tri-state: only False means there are rows to read. Error reports
            ' the connector's stored exception and leaves the list empty.
            typPLCStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typPLCStatus = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)

            ElseIf typPLCStatus = TrueFalseErrorType.False Then
                For Each dtrDatarow As DataRow In dtsDataset.Tables(0).Rows

                    Dim typMFG_ProductionLineCycleData As New cls_MFG_ProductionLineCycle
                    ' CInt and CLng throw on DBNull, so ID, ProductLineID, Revision, Active and
                    ' EnteredByID must be non-null; a null one ends the loop through the Catch.
                    typMFG_ProductionLineCycleData.ID = CInt(dtrDatarow.Item("ID"))
                    typMFG_ProductionLineCycleData.ProductLineID = CInt(dtrDatarow.Item("ProductLineID"))
                    typMFG_ProductionLineCycleData.Revision = CInt(dtrDatarow.Item("Revision"))
                    ' Active is stored as an integer and cast to the YesNoType enum; the write
                    ' builders cast it back with CInt.
                    typMFG_ProductionLineCycleData.Active = CType(CInt(dtrDatarow.Item("Active")), YesNoType)
                    typMFG_ProductionLineCycleData.EnteredByID = CLng(dtrDatarow.Item("EnteredByID"))
                    ' EnteredDate is the only column checked for DBNull; when it is null, the
                    ' entity keeps its default EnteredDate.
                    If Not IsDBNull(dtrDatarow.Item("EnteredDate")) Then
                        typMFG_ProductionLineCycleData.EnteredDate = CDate(dtrDatarow.Item("EnteredDate"))
                    End If

                    typMFG_ProductionLineCycleList.Add(typMFG_ProductionLineCycleData)

                Next dtrDatarow
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_ProductionLineCycleList

    End Function

#End Region
#Region " Updates "

    ''' <summary>
    ''' Runs the single UPDATE from GetSQL_Update_MFG_ProductionLineCycle in its own transaction.
    ''' The child line and variant collections are not written.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As IConnectionVars) As Boolean

        Dim bCompleted As Boolean = False
        Try

            'Start the transaction
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_MFG_ProductionLineCycle(typMFG_ProductionLineCycle, typConnection)
            bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bCompleted Then
                'Commit the transaction
                bCompleted = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Catches both a failed execute and a failed commit, because bCompleted holds
            ' whichever ran last.
            If Not bCompleted Then
                'We have a problem so rollback the transaction
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception also rolls back, so a half-run transaction is not left open on the
            ' shared connector.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCompleted

    End Function
#End Region

    ''' <summary>
    ''' Never edits a row in place. When ID &gt; 0, it sets the old row to Active = 0 and inserts
    ''' the entity as a new row, then inserts every line and variant, all in one transaction.
    ''' Example: ID 12 with two lines of three variants each runs 1 update, 1 insert, 2 line inserts
    ''' and 6 variant inserts. If the seventh fails, everything rolls back, including the
    ''' deactivation of row 12.
    ''' </summary>
    Public Shared Function SaveMFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As IConnectionVars) As Boolean

        Dim bCompleted As Boolean = False
        Dim sSQL As String

        Try

            ' For a new entity (ID 0 or less), this result alone decides whether the insert runs.
            bCompleted = typConnection.dbcConnector.BeginTransaction()

            If typMFG_ProductionLineCycle.ID > 0 Then
                sSQL = "UPDATE MFG_ProductionLineCycle SET Active = 0 WHERE ID = " & typMFG_ProductionLineCycle.ID
                bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bCompleted Then
                sSQL = GetSQL_Insert_MFG_ProductionLineCycle(typMFG_ProductionLineCycle, typConnection)
                bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bCompleted Then
                ' The entity's ID becomes the new row's identity, so the old ID no longer appears
                ' on the object after a save.
                typMFG_ProductionLineCycle.ID = CInt(typConnection.dbcConnector.Identity)
            End If

            ' Order matters: each line's identity must be read right after its own insert, before
            ' its variant inserts run on the same connection.
            For Each typProductionLineCycleLine As cls_MFG_ProductionLineCycleLine In typMFG_ProductionLineCycle.ProductionLineCycleLines
                If Not bCompleted Then Exit For

                ' Children are relinked to the new parent ID, so their previous parent link is
                ' overwritten.
                typProductionLineCycleLine.ProductLineCycleID = typMFG_ProductionLineCycle.ID
                sSQL = clsMFG_ProductionLineCycleLine.GetSQL_Insert_MFG_ProductionLineCycleLines(typProductionLineCycleLine, typConnection)
                bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bCompleted Then Exit For

                typProductionLineCycleLine.ID = CInt(typConnection.dbcConnector.Identity)
                ' The variants of each line take that line's freshly read identity.
                For Each typProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant In typProductionLineCycleLine.ProductionLineCycleVariants
                    typProductionLineCycleVariant.ProductLineCycleLineID = typProductionLineCycleLine.ID
                    sSQL = clsMFG_ProductionLineCycleVariant.GetSQL_Insert_MFG_ProductionLineCycleVariant(typProductionLineCycleVariant, typConnection)
                    bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' This Exit For leaves only the variant loop; the check below carries the
                    ' failure out to the line loop.
                    If Not bCompleted Then Exit For

                Next

                If Not bCompleted Then Exit For

            Next

            ' Commit happens once, after every statement has succeeded.
            If bCompleted Then
                bCompleted = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bCompleted Then
                'We have a problem so rollback the transaction
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Rolls back whatever part of the chain ran before the exception.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCompleted

    End Function

#Region "Inserts"
    ''' <summary>
    ''' Inserts the header row alone in a transaction. Unlike Save, it does not read back the new ID
    ''' and writes no child rows.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As IConnectionVars) As Boolean

        Dim bCompleted As Boolean = False


        Try

            'Start the transaction
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_MFG_ProductionLineCycle(typMFG_ProductionLineCycle, typConnection)
            bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bCompleted Then
                'Commit the transaction
                bCompleted = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bCompleted Then
                'We have a problem so rollback the transaction
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                ' Clears the connector's stored error after reporting it, so a later call does not
                ' report the same exception again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCompleted

    End Function

    ''' <summary>
    ''' Field values are concatenated as numbers, the ID is left for the database to assign, and
    ''' EnteredDate comes from the server's GetDate(), not from the entity. Example: ProductLineID
    ''' 5, Revision 2, EnteredByID 7 gives "VALUES ( 5, 2, &lt;Active as int&gt;, 7, GetDate() )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typMFG_ProductionLineCycle
                sSQL = " INSERT INTO [MFG_ProductionLineCycle] "
                sSQL += " ( "
                sSQL += "  [ProductLineID] "
                sSQL += ", [Revision] "
                sSQL += ", [Active] "
                sSQL += ", [EnteredByID] "
                sSQL += ", [EnteredDate] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ProductLineID
                sSQL += ", " & .Revision
                sSQL += ", " & CInt(.Active)
                sSQL += ", " & .EnteredByID
                sSQL += ", GetDate() "
                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure, the caller gets an EXEC LogCriticalError statement in place of the
            ' insert, so whoever executes the returned text runs that.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "Updates"
    ''' <summary>
    ''' Writes only ProductLineID, Revision and Active for the row with the entity's ID. EnteredByID
    ''' and EnteredDate keep their stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typMFG_ProductionLineCycle
                sSQL = " UPDATE [MFG_ProductionLineCycle] "
                sSQL += " SET "
                sSQL += "  [ProductLineID] = " & .ProductLineID
                sSQL += ", [Revision] = " & .Revision
                sSQL += ", [Active] = " & CInt(.Active)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            ' Same fallback as the insert builder: the returned text becomes a LogCriticalError
            ' call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Builds a DELETE keyed only on the entity's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [MFG_ProductionLineCycle] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typMFG_ProductionLineCycle.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

    'Getting MFG_ProductionLineCycle
    Public Shared Function GetSQL_MFG_ProductionLineCycle(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        ' sCondition is appended right after the FROM, so it must begin with a space, for example
        ' " WHERE [ID] = 12". An empty condition selects all rows, and callers may append ORDER BY
        ' after the result, as the revision lookup does.
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ProductLineID] "
            sSQL += ", [Revision] "
            sSQL += ", [Active] "
            sSQL += ", [EnteredByID] "
            sSQL += ", [EnteredDate] "
            sSQL += " FROM [MFG_ProductionLineCycle] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function



    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload. The object created
    ''' above is replaced by that overload's result.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycle(ByVal lMFG_ProductionLineCycleID As Long, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineCycle

        Dim typMFG_ProductionLineCycle As New cls_MFG_ProductionLineCycle

        Try
            typMFG_ProductionLineCycle = GetMFG_ProductionLineCycle(" WHERE [ID] = " & lMFG_ProductionLineCycleID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_ProductionLineCycle

    End Function

    ''' <summary>
    ''' Returns only the first matching row, or a new empty entity when nothing matches. If an
    ''' exception escapes, it returns Nothing, because the variable starts as Nothing.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycle(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineCycle

        Dim typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle = Nothing
        Dim typMFG_ProductionLineCycleList As New List(Of cls_MFG_ProductionLineCycle)

        Try
            Dim sSQL As String = GetSQL_MFG_ProductionLineCycle(typConnection, sSearchClause)
            typMFG_ProductionLineCycleList = Populate_MFG_ProductionLineCycleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typMFG_ProductionLineCycleList.Count > 0 Then
                Return typMFG_ProductionLineCycleList(0)
            Else
                typMFG_ProductionLineCycle = New cls_MFG_ProductionLineCycle

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typMFG_ProductionLineCycle

    End Function

    Public Shared Function GetMFG_ProductionLineCycle(ByVal lProductLineID As Long, ByVal iRevision As Integer, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineCycle

        Dim typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle = Nothing
        Dim typMFG_ProductionLineCycleList As New List(Of cls_MFG_ProductionLineCycle)

        Try
            Dim sSQL As String
            Dim sSQLSearch As String = " WHERE [ProductLineID] = " & lProductLineID
            If iRevision > 0 Then sSQLSearch &= " AND Revision = " & iRevision

            sSQL = GetSQL_MFG_ProductionLineCycle(typConnection, sSQLSearch)
            ' Appended after the WHERE clause, so it must come last in the statement.
            sSQL &= " ORDER BY Revision DESC"
            typMFG_ProductionLineCycleList = Populate_MFG_ProductionLineCycleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typMFG_ProductionLineCycleList.Count > 0 Then
                Return typMFG_ProductionLineCycleList(0)
            Else
                typMFG_ProductionLineCycle = New cls_MFG_ProductionLineCycle
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typMFG_ProductionLineCycle

    End Function

    ''' <summary>
    ''' Returns every matching row. The list is empty when nothing matches or when the read fails.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycleList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_MFG_ProductionLineCycle)

        Dim typMFG_ProductionLineCycleList As New List(Of cls_MFG_ProductionLineCycle)

        Try
            Dim sSQL As String = GetSQL_MFG_ProductionLineCycle(typConnection, sSearchClause)
            typMFG_ProductionLineCycleList = Populate_MFG_ProductionLineCycleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_ProductionLineCycleList

    End Function


    ''' <summary>
    ''' Always returns False and leaves lID, sCode and sDescription unchanged.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Return False
    End Function
End Class
