' Maps rows of the ServerConsignmentNewLine table to cls_ServerConsignmentNewLine entities and
' back, building the SELECT, INSERT, UPDATE and DELETE SQL by string concatenation. Reads flow
' from GetServerConsignmentNewLine or GetServerConsignmentNewLineList through
' GetSQL_ServerConsignmentNewLine and dbcConnector.GetDataSet into
' Populate_ServerConsignmentNewLineList. Writes start at SaveServerConsignmentNewLine, which looks
' the ID up to choose Insert or Update, and each of those builds its SQL and runs it through the
' connector's transaction calls. The only shared state is the IConnectionVars passed to every
' method: its connector holds the transaction and last error, and its handler receives caught
' exceptions instead of them being rethrown. Callers therefore see failure only as an empty list,
' a blank entity, False, or a LogCriticalError statement in place of SQL.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums

''' <summary>
''' Holds only Shared methods and no fields, so every call depends entirely on the connection object
''' passed in.
''' </summary>
Public Class clsServerConsignmentNewLine
    ''' <summary>
    ''' Converts the first table of a dataset into entities, one per row, in row order. The list
    ''' stays empty when DatasetIsEmpty returns Yes, which has no Case branch, or ErrorOccurred,
    ''' which is reported. A DBNull or missing column makes the implicit conversion throw. The catch
    ''' then reports it and returns the rows already converted. For example, a NULL Reference in the
    ''' third row yields a list of two.
    ''' </summary>
    Public Shared Function Populate_ServerConsignmentNewLineList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As Generic.List(Of LANTAVIA.Entities.cls_ServerConsignmentNewLine)
        Dim returnList As New Generic.List(Of LANTAVIA.Entities.cls_ServerConsignmentNewLine)
        Dim typTrueFalse As TrueFalseErrorType

        Try
            ' DatasetIsEmpty gives a three-way answer, and only No leads into the row loop.
            typTrueFalse = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typTrueFalse
                Case TrueFalseErrorType.ErrorOccurred
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.No

                    ' Only Tables(0) is read; any further tables in the dataset are ignored.
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typServerConsignmentNewLine As New LANTAVIA.Entities.cls_ServerConsignmentNewLine
                        typServerConsignmentNewLine.ID = drwRow("ID")
                        typServerConsignmentNewLine.ConsignmentID = drwRow("ConsignmentID")
                        typServerConsignmentNewLine.ServerConsignmentLineID = drwRow("ServerConsignmentLineID")
                        typServerConsignmentNewLine.LineNumber = drwRow("LineNumber")
                        typServerConsignmentNewLine.Reference = drwRow("Reference")
                        typServerConsignmentNewLine.ProductID = drwRow("ProductID")
                        typServerConsignmentNewLine.Description = drwRow("Description")
                        typServerConsignmentNewLine.CommodityID = drwRow("CommodityID")
                        typServerConsignmentNewLine.FreightTypeID = drwRow("FreightTypeID")
                        typServerConsignmentNewLine.ProdAltUOMID = drwRow("ProdAltUOMID")
                        typServerConsignmentNewLine.UOMID = drwRow("UOMID")
                        typServerConsignmentNewLine.ServerQueueID = drwRow("ServerQueueID")
                        returnList.Add(typServerConsignmentNewLine)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return returnList
    End Function

    ''' <summary>
    ''' Runs the UPDATE built below. With bWithinTxn False it owns the transaction: it begins one,
    ''' executes, commits only if the execute succeeded, and rolls back and reports if either step
    ''' returned False. With bWithinTxn True the caller must already have begun a transaction,
    ''' because ExecTransaction is still used. Nothing is committed or rolled back here, and a False
    ''' result is not reported, so the caller must check the return value.
    ''' </summary>
    Public Shared Function UpdateServerConsignmentNewLine(ByVal typServerConsignmentNewLine As LANTAVIA.Entities.cls_ServerConsignmentNewLine, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()
            Dim strSQL As String = GetSQL_Update_ServerConsignmentNewLine(typServerConsignmentNewLine, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bWithinTxn = False Then
                ' Reusing bResult lets a failed commit fall into the same rollback branch as a
                ' failed execute.
                If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()
                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' Only an owned transaction is rolled back, but the exception is reported in both
            ' modes.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Follows the same transaction ownership as the update, with two differences. After reporting
    ''' a failed execute or commit it clears the connector's stored exception. On an exception it
    ''' reports only when it owns the transaction, so inside a caller's transaction the exception is
    ''' swallowed and only False comes back.
    ''' </summary>
    Public Shared Function InsertServerConsignmentNewLine(ByVal typServerConsignmentNewLine As LANTAVIA.Entities.cls_ServerConsignmentNewLine, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            Dim strSQL As String = GetSQL_Insert_ServerConsignmentNewLine(typServerConsignmentNewLine, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bWithinTxn = False Then
                If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()
                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Clearing after reporting keeps a later GetErrorException call from returning
                    ' this same failure.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End If
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Upserts by ID. A lookup that finds no row returns a freshly constructed entity, whose ID is
    ''' expected to be 0, and that case inserts; any other ID updates. For example, ID 57 with an
    ''' existing row produces an UPDATE, while ID 0 normally matches nothing and produces an INSERT.
    ''' A lookup that fails with an exception also returns a blank entity, so Save then attempts an
    ''' insert.
    ''' </summary>
    Public Shared Function SaveServerConsignmentNewLine(ByVal typServerConsignmentNewLine As LANTAVIA.Entities.cls_ServerConsignmentNewLine, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bResult As Boolean
        Dim typServerConsignmentNewLineResult As LANTAVIA.Entities.cls_ServerConsignmentNewLine
        typServerConsignmentNewLineResult = GetServerConsignmentNewLine(typServerConsignmentNewLine.ID, typConnection)
        If typServerConsignmentNewLineResult.ID = 0 Then
            bResult = InsertServerConsignmentNewLine(typServerConsignmentNewLine, typConnection, bWithinTxn)
        Else
            bResult = UpdateServerConsignmentNewLine(typServerConsignmentNewLine, typConnection, bWithinTxn)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Builds the INSERT text. The numeric fields are appended bare through implicit string
    ''' conversion, while LineNumber, Reference and Description pass through Str2SQL. The column
    ''' list and value list must stay in the same order. ID is not written, and the entity is not
    ''' updated with any new ID afterwards.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ServerConsignmentNewLine(ByVal typServerConsignmentNewLine As LANTAVIA.Entities.cls_ServerConsignmentNewLine, ByVal typConnection As IConnectionVars) As String
        Dim strReturn As String = ""
        Try
            With typServerConsignmentNewLine
                strReturn = " INSERT INTO [ServerConsignmentNewLine] "
                strReturn &= " ( "
                strReturn &= "  [ConsignmentID] "
                strReturn &= ", [ServerConsignmentLineID] "
                strReturn &= ", [LineNumber] "
                strReturn &= ", [Reference] "
                strReturn &= ", [ProductID] "
                strReturn &= ", [Description] "
                strReturn &= ", [CommodityID] "
                strReturn &= ", [FreightTypeID] "
                strReturn &= ", [ProdAltUOMID] "
                strReturn &= ", [UOMID] "
                strReturn &= ", [ServerQueueID] "
                strReturn &= " ) "
                strReturn &= " VALUES "
                strReturn &= " ( "
                strReturn &= "  " & .ConsignmentID
                strReturn &= ", " & .ServerConsignmentLineID
                ' LineNumber goes through Str2SQL like the text fields, unlike the ID columns
                ' around it.
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                strReturn &= ", " & .ProductID
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strReturn &= ", " & .CommodityID
                strReturn &= ", " & .FreightTypeID
                strReturn &= ", " & .ProdAltUOMID
                strReturn &= ", " & .UOMID
                strReturn &= ", " & .ServerQueueID
                strReturn &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the method returns a statement that runs LogCriticalError with the
            ' method name instead of partial SQL, so a caller that executes the result logs the
            ' failure.
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Sets all eleven non-key columns and filters on ID. An entity with ID 57 ends in " WHERE [ID]
    ''' = 57". An ID that matches no row makes the statement change nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_ServerConsignmentNewLine(ByVal typConsignmentNewLine As LANTAVIA.Entities.cls_ServerConsignmentNewLine, ByVal typConnection As IConnectionVars) As String
        Dim strReturn As String = ""
        Try
            With typConsignmentNewLine
                strReturn = " UPDATE [ServerConsignmentNewLine] "
                strReturn &= " SET "
                strReturn &= " [ConsignmentID] = " & CStr(.ConsignmentID)
                strReturn &= ", [ServerConsignmentLineID] = " & CStr(.ServerConsignmentLineID)
                strReturn &= ", [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strReturn &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                strReturn &= ", [ProductID] = " & CStr(.ProductID)
                strReturn &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strReturn &= ", [CommodityID] = " & CStr(.CommodityID)
                strReturn &= ", [FreightTypeID] = " & CStr(.FreightTypeID)
                strReturn &= ", [ProdAltUOMID] = " & CStr(.ProdAltUOMID)
                strReturn &= ", [UOMID] = " & CStr(.UOMID)
                strReturn &= ", [ServerQueueID] = " & CStr(.ServerQueueID)
                strReturn &= " WHERE "
                strReturn &= " [ID] "
                strReturn &= " = "
                strReturn &= CStr(.ID)
            End With
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Only builds the DELETE text, using the form without FROM. No method in this class executes
    ''' it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ServerConsignmentNewLine(ByVal typServerConsignmentNewLine As LANTAVIA.Entities.cls_ServerConsignmentNewLine, ByVal typConnection As IConnectionVars) As String
        Dim strReturn As String
        Try
            strReturn = " DELETE [ServerConsignmentNewLine] "
            strReturn &= " WHERE "
            strReturn &= " [ID] = " & typServerConsignmentNewLine.ID
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Appends sCondition verbatim after the FROM clause, so it must begin with a space and a
    ''' keyword, as in " WHERE [ConsignmentID] = 12" or " ORDER BY [LineNumber]". An empty condition
    ''' selects every row. The selected column names must match those read in
    ''' Populate_ServerConsignmentNewLineList.
    ''' </summary>
    Public Shared Function GetSQL_ServerConsignmentNewLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strReturn As String
        Try
            strReturn = " SELECT "
            strReturn &= "  [ID] "
            strReturn &= ", [ConsignmentID] "
            strReturn &= ", [ServerConsignmentLineID] "
            strReturn &= ", [LineNumber] "
            strReturn &= ", [Reference] "
            strReturn &= ", [ProductID] "
            strReturn &= ", [Description] "
            strReturn &= ", [CommodityID] "
            strReturn &= ", [FreightTypeID] "
            strReturn &= ", [ProdAltUOMID] "
            strReturn &= ", [UOMID] "
            strReturn &= ", [ServerQueueID] "
            strReturn &= " FROM [ServerConsignmentNewLine] "
            strReturn &= sCondition
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Turns the ID into the clause " WHERE [ID] = 57" and passes it to the String overload, which
    ''' the String argument selects. The result is a blank entity when nothing matches.
    ''' </summary>
    Public Shared Function GetServerConsignmentNewLine(ByVal lServerConsignmentNewLineID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_ServerConsignmentNewLine
        Dim typServerConsignmentNewLine As New LANTAVIA.Entities.cls_ServerConsignmentNewLine
        Try
            typServerConsignmentNewLine = GetServerConsignmentNewLine(" WHERE [ID] = " & CStr(lServerConsignmentNewLineID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typServerConsignmentNewLine
    End Function

    ''' <summary>
    ''' Returns the first entity the query produces. With no ORDER BY in the clause, which row comes
    ''' first is up to the database. A blank entity is returned both when nothing matches and when
    ''' an exception was reported.
    ''' </summary>
    Public Shared Function GetServerConsignmentNewLine(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_ServerConsignmentNewLine
        Try
            Dim typServerConsignmentNewLine As LANTAVIA.Entities.cls_ServerConsignmentNewLine
            Dim lstServerConsignmentNewLineList As Generic.List(Of LANTAVIA.Entities.cls_ServerConsignmentNewLine)
            'Find the details on the database
            Dim strsql As String = GetSQL_ServerConsignmentNewLine(typConnection, sSearchClause)
            lstServerConsignmentNewLineList = Populate_ServerConsignmentNewLineList(typConnection.dbcConnector.GetDataSet(strsql), typConnection)
            If lstServerConsignmentNewLineList.Count > 0 Then
                'Pull the details from the first line found
                typServerConsignmentNewLine = lstServerConsignmentNewLineList.Item(0)
            Else
                'No line found so return an empty object
                typServerConsignmentNewLine = New LANTAVIA.Entities.cls_ServerConsignmentNewLine
            End If
            Return typServerConsignmentNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New LANTAVIA.Entities.cls_ServerConsignmentNewLine
    End Function

    ''' <summary>
    ''' Returns every matching entity. The list is empty when the query finds nothing or when an
    ''' exception was reported, and it may be partial if Populate_ServerConsignmentNewLineList
    ''' failed mid-table.
    ''' </summary>
    Public Shared Function GetServerConsignmentNewLineList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As Generic.List(Of LANTAVIA.Entities.cls_ServerConsignmentNewLine)
        Dim lstServerConsignmentNewLineList As New Generic.List(Of LANTAVIA.Entities.cls_ServerConsignmentNewLine)
        Try
            Dim strsql As String = GetSQL_ServerConsignmentNewLine(typConnection, sSearchClause)
            lstServerConsignmentNewLineList = Populate_ServerConsignmentNewLineList(typConnection.dbcConnector.GetDataSet(strsql), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstServerConsignmentNewLineList
    End Function

End Class
