' Maps rows of the TMS_ConsignmentContainer table to and from cls_TMS_ConsignmentContainer
' objects. SQL builder methods produce INSERT, UPDATE, DELETE and SELECT text by string
' concatenation. The Get methods run the SELECT through the connector and hand the resulting
' DataSet to Populate_TMS_ConsignmentContainerList. The save paths pass the built text to the
' connector's ExecTransaction. Insert and update manage their own transaction unless told
' otherwise, while SaveContainers only executes statements and leaves begin, commit and rollback
' to its caller. Errors are sent to chlHandler.Err_Handler and signalled by return values (False,
' an empty list, Nothing or a substituted LogCriticalError command) instead of being rethrown.
#Region " Imports "
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsHandler
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports DBStructure.clsConsignmentExtraCharge
#End Region

''' <summary>
''' Holds only Shared methods and no fields, so every call works solely from its arguments and the
''' connection passed in.
''' </summary>
Public Class clsConsignmentContainer
#Region " Methods "

#Region " Populate Methods "
    ''' <summary>
    ''' Reads only Tables(0). DatasetIsEmpty gives a three-way result: Empty returns an empty list,
    ''' and Error reports the connector's stored exception and also returns an empty list. The list
    ''' is filled one row at a time, so an exception part way through returns the rows converted
    ''' before the failing one.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentContainerList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentContainer)
        Dim typTMS_ConsignmentContainerList As New List(Of cls_TMS_ConsignmentContainer)
        Dim enmError As TrueFalseErrorType
        Try
            enmError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enmError
                Case TrueFalseErrorType.Empty
                    '  do nothing, return empty list
                Case TrueFalseErrorType.NoError
                    Dim dr As DataRow
                    For Each dr In dtsDataset.Tables(0).Rows
                        Dim typTMS_ConsignmentContainer As New cls_TMS_ConsignmentContainer
                        ' These columns are converted with CLng or CInt and no null check, so a
                        ' DBNull in any of them throws and ends population at this row.
                        typTMS_ConsignmentContainer.ID = CLng(dr("ID"))
                        typTMS_ConsignmentContainer.ConsignmentID = CLng(dr("ConsignmentID"))
                        typTMS_ConsignmentContainer.CNItemLineID = CLng(dr("CNItemLineID"))
                        typTMS_ConsignmentContainer.ContainerID = CLng(dr("ContainerID"))
                        typTMS_ConsignmentContainer.PickupOffsiteTypeID = CLng(dr("PickupOffsiteTypeID"))
                        typTMS_ConsignmentContainer.ReturnOffsiteTypeID = CLng(dr("ReturnOffsiteTypeID"))
                        ' DehireDueDate is the only column here that may be null. When it is, the
                        ' property keeps whatever value a new cls_TMS_ConsignmentContainer starts
                        ' with.
                        If Not IsDBNull(dr("DehireDueDate")) Then
                            typTMS_ConsignmentContainer.DehireDueDate = CDate(dr("DehireDueDate"))
                        End If
                        ' The flags are stored as integers and cast through CInt to YesNoType. The
                        ' SQL builders below write them back with CInt.
                        typTMS_ConsignmentContainer.DirectDeliveryFlag = CType(CInt(dr("DirectDeliveryFlag")), YesNoType)
                        typTMS_ConsignmentContainer.PickupSenderID = CLng(dr("PickupSenderID"))
                        typTMS_ConsignmentContainer.PickupDirectFlag = CType(CInt(dr("PickupDirectFlag")), YesNoType)
                        typTMS_ConsignmentContainer.DropOffReceiverID = CLng(dr("DropOffReceiverID"))
                        typTMS_ConsignmentContainer.DropOffDirectFlag = CType(CInt(dr("DropOffDirectFlag")), YesNoType)
                        ' populate original containerid
                        If dtsDataset.Tables(0).Columns.Contains("OrigContainerID") Then
                            ' The SELECT aliases the same ContainerID column as OrigContainerID,
                            ' so this field keeps the container ID as loaded, separate from the
                            ' ContainerID property.
                            typTMS_ConsignmentContainer._OrigContainerID = CLng(dr("OrigContainerID"))
                        End If
                        ' populate container number
                        If dtsDataset.Tables(0).Columns.Contains("ContainerNo") Then
                            ' ContainerNo comes from a LEFT JOIN. When no container matches it is
                            ' DBNull, and ToString turns that into an empty string.
                            typTMS_ConsignmentContainer._ContainerNo = dr("ContainerNo").ToString
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("ContainerTypeID") Then
                            typTMS_ConsignmentContainer._ContainerTypeID = CLng(dr("ContainerTypeID"))
                        End If
                        typTMS_ConsignmentContainerList.Add(typTMS_ConsignmentContainer)
                        dr = Nothing
                    Next
                ' The connector reported a failure while filling the dataset, so its stored
                ' exception is reported and the list stays empty.
                Case TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            ' Handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_ConsignmentContainerList
    End Function
#End Region

#Region " Update Methods "
    ''' <summary>
    ''' Always opens its own transaction. Commit runs only if the UPDATE succeeded, and the commit's
    ''' own result replaces bCompletion, so a failed commit also leads to rollback and an error
    ''' report.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As IConnectionVars) As Boolean
        Dim bCompletion As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim strSQLcmd As String = GetSQL_Update_TMS_ConsignmentContainer(typTMS_ConsignmentContainer, typConnection)
            bCompletion = typConnection.dbcConnector.ExecTransaction(strSQLcmd)
            If bCompletion Then
                bCompletion = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bCompletion Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception after BeginTransaction would otherwise leave the transaction open, so
            ' it is rolled back before reporting.
            typConnection.dbcConnector.RollbackTransaction()
            ' Handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bCompletion
    End Function
#End Region

#Region " Insert Methods "
    ''' <summary>
    ''' With bWithinTxn True, the statement joins the caller's open transaction. The method then
    ''' only executes it and returns the result, with no commit, rollback or error report, so the
    ''' caller must handle a False. The database-assigned ID is not copied back into the object
    ''' here.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bCompletion As Boolean = False
        Try
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            Dim strSQLcmd As String = GetSQL_Insert_TMS_ConsignmentContainer(typTMS_ConsignmentContainer, typConnection)
            bCompletion = typConnection.dbcConnector.ExecTransaction(strSQLcmd)
            ' Commit, rollback and error reporting happen only when this method opened the
            ' transaction itself.
            If Not bWithinTxn Then
                If bCompletion Then
                    bCompletion = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bCompletion Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Clears the connector's stored error once it has been reported, so a later
                    ' GetErrorException does not return this same failure.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            ' Inside a caller's transaction the rollback is left to the caller.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If

            ' Handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bCompletion
    End Function
#End Region
#End Region

#Region " Save Lines Methods "
    ''' <summary>
    ''' Saves every container line of a consignment as part of the caller's transaction, since it
    ''' never begins or commits one. bCompletion starts True, so an empty ContainerLines returns
    ''' True. Statements already executed before a failure are not undone here.
    ''' </summary>
    Public Shared Function SaveContainers(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean
        Dim bCompletion As Boolean = True
        Try
            Dim strSQLcmd As String
            Dim lOrigConsignmentContainerID As Long

            For Each typLine As cls_TMS_ConsignmentContainer In typConsignment.ContainerLines
                ' Copies the parent's ID onto each line first, so lines of a newly inserted
                ' consignment get its ID before their SQL is built.
                typLine.ConsignmentID = typConsignment.ID
                ' _Deleted is tested before ID, so a deleted line issues a DELETE even if it was
                ' never inserted.
                If typLine._Deleted Then ' this record was marked for deletion
                    strSQLcmd = clsConsignmentContainer.GetSQL_Delete_TMS_ConsignmentContainer(typLine, typConnection)
                    bCompletion = typConnection.dbcConnector.ExecTransaction(strSQLcmd)
                ElseIf typLine.ID > 0 Then  ' there is an ID
                    ' issue UPDATE command for the one record
                    strSQLcmd = clsConsignmentContainer.GetSQL_Update_TMS_ConsignmentContainer(typLine, typConnection)
                    bCompletion = typConnection.dbcConnector.ExecTransaction(strSQLcmd)
                Else
                    ' issue insert command for the one record
                    strSQLcmd = clsConsignmentContainer.GetSQL_Insert_TMS_ConsignmentContainer(typLine, typConnection)
                    bCompletion = typConnection.dbcConnector.ExecTransaction(strSQLcmd)
                    ' New lines carry a temporary ID that extra charge lines use as
                    ' ConsignmentContainerID. The old value is kept so those charges can be found
                    ' after the real ID replaces it.
                    lOrigConsignmentContainerID = typLine.ID     '   to be used in the related line items
                    If bCompletion Then
                        ' Identity is read right after the INSERT and before any other statement
                        ' runs, so it refers to this row.
                        typLine.ID = typConnection.dbcConnector.Identity     '   just got a new ID for this container line
                    End If

                    ' UPDATE all related extra charge lines for containers new
                    For Each typExtraCharge As cls_TMS_ConsignmentExtraCharges In typConsignment.ExtraChargeLines
                        ' Only negative temporary IDs are relinked, so charges holding 0 are never
                        ' changed. Example: a line with ID -2 is inserted and gets identity 57, so
                        ' a charge with ConsignmentContainerID -2 is set to 57 and updated. Once
                        ' one update fails, bCompletion stops the rest.
                        If bCompletion AndAlso typExtraCharge.ConsignmentContainerID = lOrigConsignmentContainerID AndAlso lOrigConsignmentContainerID < 0 Then
                            typExtraCharge.ConsignmentContainerID = typLine.ID
                            strSQLcmd = clsConsignmentExtraCharge.GetSQL_Update_TMS_ConsignmentExtraCharges(typExtraCharge, typConnection)
                            bCompletion = typConnection.dbcConnector.ExecTransaction(strSQLcmd)
                        End If
                    Next
                End If
                ' Populate Container Type ID from Container ID
                If bCompletion And typLine.ContainerID > 0 And typLine._ContainerTypeID > 0 Then
                    strSQLcmd = "UPDATE TMS_Container SET ContainerTypeID = " & CStr(typLine._ContainerTypeID) & " WHERE ID = " & CStr(typLine.ContainerID)
                    bCompletion = typConnection.dbcConnector.ExecTransaction(strSQLcmd)
                End If
                ' Stops at the first failed statement, so later lines are not touched and False is
                ' returned.
                If bCompletion = False Then Exit For
            Next

        Catch ex As Exception
            ' Handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bCompletion
    End Function
#End Region

#Region " SQL Methods "
    ''' <summary>
    ''' ID is left out because the database assigns it, as SaveContainers' Identity read expects.
    ''' The column list and the VALUES list must stay in the same order, since values are matched by
    ''' position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_ConsignmentContainer

                '   Build SQL INSERT string
                strSQL = " INSERT INTO [TMS_ConsignmentContainer] "
                strSQL += " ( "
                strSQL += "  [ConsignmentID] "
                strSQL += ", [CNItemLineID] "
                strSQL += ", [ContainerID] "
                strSQL += ", [PickupOffsiteTypeID] "
                strSQL += ", [ReturnOffsiteTypeID] "
                strSQL += ", [DehireDueDate] "
                strSQL += ", [DirectDeliveryFlag] "
                strSQL += ", [PickupSenderID] "
                strSQL += ", [PickupDirectFlag] "
                strSQL += ", [DropOffReceiverID] "
                strSQL += ", [DropOffDirectFlag] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' Numbers and flag integers are written as bare literals. Date formatting,
                ' including any empty-date handling, is left to the connector's Date2SQL.
                strSQL += "  " & CStr(.ConsignmentID)
                strSQL += ", " & CStr(.CNItemLineID)
                strSQL += ", " & CStr(.ContainerID)
                strSQL += ", " & CStr(.PickupOffsiteTypeID)
                strSQL += ", " & CStr(.ReturnOffsiteTypeID)
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.DehireDueDate)
                strSQL += ", " & CStr(CInt(.DirectDeliveryFlag))
                strSQL += ", " & CStr(.PickupSenderID)
                strSQL += ", " & CStr(CInt(.PickupDirectFlag))
                strSQL += ", " & CStr(.DropOffReceiverID)
                strSQL += ", " & CStr(CInt(.DropOffDirectFlag))
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' Handle the exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Rewrites every column, ConsignmentID included, on the single row whose ID matches the
    ''' object's ID. The new text therefore carries the object's full current state, not just
    ''' changed fields.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_ConsignmentContainer

                '   Build SQL UPDATE string
                strSQL = " UPDATE [TMS_ConsignmentContainer] "
                strSQL += " SET "
                strSQL += " [ConsignmentID] = " & CStr(.ConsignmentID)
                strSQL += ", [CNItemLineID] = " & CStr(.CNItemLineID)
                strSQL += ", [ContainerID] = " & CStr(.ContainerID)
                strSQL += ", [PickupOffsiteTypeID] = " & CStr(.PickupOffsiteTypeID)
                strSQL += ", [ReturnOffsiteTypeID] = " & CStr(.ReturnOffsiteTypeID)
                strSQL += ", [DehireDueDate] = " & typConnection.dbcConnector.Date2SQL(.DehireDueDate)
                strSQL += ", [DirectDeliveryFlag] = " & CStr(CInt(.DirectDeliveryFlag))
                strSQL += ", [PickupSenderID] = " & CStr(.PickupSenderID)
                strSQL += ", [PickupDirectFlag] = " & CStr(CInt(.PickupDirectFlag))
                strSQL += ", [DropOffReceiverID] = " & CStr(.DropOffReceiverID)
                strSQL += ", [DropOffDirectFlag] = " & CStr(CInt(.DropOffDirectFlag))
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)
            End With
        Catch ex As Exception
            ' Handle the exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes by ID alone, so only the object's ID value matters here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentContainer(ByVal typTMS_ConsignmentContainer As cls_TMS_ConsignmentContainer, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String
        Try

            '   Build SQL DELETE string
            strSQL = " DELETE [TMS_ConsignmentContainer] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & CStr(typTMS_ConsignmentContainer.ID)
        Catch ex As Exception
            ' Handle the exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' The join is wrapped in a derived table aliased with the base table's name. sCondition can
    ''' then use [ID], ContainerNo or OrigContainerID without ambiguity, since TMS_Container.ID is
    ''' not selected. sCondition is appended verbatim and must include its own keyword and leading
    ''' space. Example: " WHERE [ConsignmentID] = 12" gives "... ) AS [TMS_ConsignmentContainer]
    ''' WHERE [ConsignmentID] = 12".
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentContainer(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String
        Try
            strSQL = "SELECT * FROM "
            strSQL += " (SELECT "
            strSQL += "  [TMS_ConsignmentContainer].[ID] "
            strSQL += ", [TMS_ConsignmentContainer].[ConsignmentID] "
            strSQL += ", [TMS_ConsignmentContainer].[CNItemLineID] "
            strSQL += ", [TMS_ConsignmentContainer].[ContainerID] "
            strSQL += ", [TMS_ConsignmentContainer].[PickupOffsiteTypeID] "
            strSQL += ", [TMS_ConsignmentContainer].[ReturnOffsiteTypeID] "
            strSQL += ", [TMS_ConsignmentContainer].[DehireDueDate] "
            strSQL += ", [TMS_ConsignmentContainer].[DirectDeliveryFlag] "
            strSQL += ", [TMS_ConsignmentContainer].[PickupSenderID] "
            strSQL += ", [TMS_ConsignmentContainer].[PickupDirectFlag] "
            strSQL += ", [TMS_ConsignmentContainer].[DropOffReceiverID] "
            strSQL += ", [TMS_ConsignmentContainer].[DropOffDirectFlag] "
            strSQL += ", TMS_Container.ContainerNo "
            strSQL += ", [TMS_ConsignmentContainer].[ContainerID] AS OrigContainerID "
            strSQL += " FROM [TMS_ConsignmentContainer] "
            ' LEFT JOIN keeps consignment lines whose ContainerID has no TMS_Container row. For
            ' those rows, ContainerNo comes back null.
            strSQL += " LEFT JOIN TMS_Container ON TMS_Container.ID = [TMS_ConsignmentContainer].ContainerID "
            strSQL += " ) AS [TMS_ConsignmentContainer] "
            strSQL += sCondition

        Catch ex As Exception
            ' Handle the exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
#End Region

#Region " Get Methods "
    '   Use the following function to get one object by its ID
    Public Shared Function GetTMS_ConsignmentContainer(ByVal lTMS_ConsignmentContainerID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentContainer
        Dim typTMS_ConsignmentContainer As New cls_TMS_ConsignmentContainer
        Try
            ' Delegates to the clause overload, so no match yields a blank object and an exception
            ' there yields Nothing, replacing the object created above.
            typTMS_ConsignmentContainer = GetTMS_ConsignmentContainer(" WHERE [ID] = " & CStr(lTMS_ConsignmentContainerID), typConnection)
        Catch ex As Exception
            ' Handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_ConsignmentContainer
    End Function

    '   Use the following function to get the first object from a population given the right hand side of a 
    '   SQL WHERE clause as a string.   Returns empty object if no records match.
    Public Shared Function GetTMS_ConsignmentContainer(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentContainer
        Try
            Dim lstTMS_ConsignmentContainers As List(Of cls_TMS_ConsignmentContainer)

            ' No ORDER BY is added, so when several rows match, which one comes first depends on
            ' the database unless the clause supplies an ordering.
            Dim strSQL As String = GetSQL_TMS_ConsignmentContainer(typConnection, sSearchClause)

            ' A fetch failure that the connector reports through DatasetIsEmpty comes back as an
            ' empty list, and so here as a blank object rather than Nothing.
            lstTMS_ConsignmentContainers = Populate_TMS_ConsignmentContainerList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            '   Return the first object in the list
            If lstTMS_ConsignmentContainers.Count > 0 Then
                Return lstTMS_ConsignmentContainers.Item(0)
            End If

            '   Otherwise, return a blank one
            Return New cls_TMS_ConsignmentContainer
        Catch ex As Exception
            ' Handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception. Callers can tell this Nothing apart from the blank
        ' object returned when nothing matched.
        Return Nothing
    End Function
    '   Use the following function to get a list of objects from a population given the right hand side of a 
    '   SQL WHERE clause as a string.  Returns empty list object if no records match.
    Public Shared Function GetTMS_ConsignmentContainerList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentContainer)
        Dim lstTMS_ConsignmentContainers As New List(Of cls_TMS_ConsignmentContainer)
        Try
            Dim strSQL As String = GetSQL_TMS_ConsignmentContainer(typConnection, sSearchClause)
            ' On an exception the list created above is returned empty, so callers get an empty
            ' list either when nothing matched or when something failed.
            lstTMS_ConsignmentContainers = Populate_TMS_ConsignmentContainerList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            ' Handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstTMS_ConsignmentContainers
    End Function
#End Region

End Class
