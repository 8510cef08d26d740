''' <summary>
''' Shared helpers that build SQL text for VALLATRO_FormulaContainer and load its rows into
''' cls_VALLATRO_FormulaContainer entities.
''' </summary>
Public Class clsFormulaContainer

#Region "Methods"


    ''' <summary>
    ''' Reads one row of the first table in dtsDataset into a new entity and always returns that
    ''' entity, even after a failure. If DatasetIsEmpty reports the dataset empty or in error, or if
    ''' a step throws, the entity keeps whatever its constructor set. Errors are sent to chlHandler
    ''' and never stop the return. lRow is narrowed to Integer by CInt, so it must fit in Integer
    ''' and be below the table's row count.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_FormulaContainer(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_VALLATRO_FormulaContainer

        ' Created before the Try so that the Catch path still has an entity to return.
        Dim typVALLATRO_FormulaContainer As New LANTAVIA.Entities.cls_VALLATRO_FormulaContainer

        Try
            Dim enmEmptyCheck As LANTAVIA.Enums.TrueFalseErrorType

            ' The check gives one of three results. Only False leads to reading the row. True
            ' leaves the entity unfilled. Error is reported with the connector's stored exception.
            enmEmptyCheck = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enmEmptyCheck <> TrueFalseErrorType.Error Then
                If enmEmptyCheck = TrueFalseErrorType.False Then

                    ' An lRow past the last row makes the Rows indexer throw before any field is
                    ' set, so the Catch reports it and an unfilled entity is returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        ' The row must carry the ID, FormulaID and ContainerID columns, which the
                        ' SELECT from GetSQL_VALLATRO_FormulaContainer supplies.
                        typVALLATRO_FormulaContainer.ID = .Item("ID")
                        typVALLATRO_FormulaContainer.FormulaID = .Item("FormulaID")
                        typVALLATRO_FormulaContainer.ContainerID = .Item("ContainerID")

                    End With

                End If
            Else
                ' DatasetIsEmpty signals trouble through its return value rather than by throwing,
                ' so the detail is fetched from the connector.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Sitting after End Try, this runs on every path, so callers never have to test for
        ' Nothing.
        Return typVALLATRO_FormulaContainer

    End Function

    ''' <summary>
    ''' Runs the UPDATE text from GetSQL_Update_VALLATRO_FormulaContainer, which matches the row by
    ''' the entity's ID. Returns ExecSQL's result, or False if an exception is caught.
    ''' </summary>
    Public Shared Function UpdateVALLATRO_FormulaContainer(ByVal typVALLATRO_FormulaContainer As LANTAVIA.Entities.cls_VALLATRO_FormulaContainer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' This default is what comes back when an exception is caught before ExecSQL assigns a
        ' result.
        UpdateVALLATRO_FormulaContainer = False

        Try
            Dim strSQL As String

            strSQL = ""

            strSQL = GetSQL_Update_VALLATRO_FormulaContainer(typVALLATRO_FormulaContainer, typConnection)

            ' If the SQL builder failed, strSQL holds its "EXEC LogCriticalError" command, and
            ' that command is what gets executed here.
            UpdateVALLATRO_FormulaContainer = typConnection.dbcConnector.ExecSQL(strSQL)

            ' A False from ExecSQL is reported with the connector's exception, and the caller
            ' still receives False.
            If Not UpdateVALLATRO_FormulaContainer Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Works like UpdateVALLATRO_FormulaContainer but inserts. The built INSERT names no ID column,
    ''' so any ID already set on the entity is not written.
    ''' </summary>
    Public Shared Function InsertVALLATRO_FormulaContainer(ByVal typVALLATRO_FormulaContainer As LANTAVIA.Entities.cls_VALLATRO_FormulaContainer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        InsertVALLATRO_FormulaContainer = False

        Try

            Dim strSQL As String

            strSQL = ""

            strSQL = GetSQL_Insert_VALLATRO_FormulaContainer(typVALLATRO_FormulaContainer, typConnection)

            ' As in the update, a failed build sends the LogCriticalError command to ExecSQL
            ' instead of an INSERT.
            InsertVALLATRO_FormulaContainer = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not InsertVALLATRO_FormulaContainer Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Values are joined in as bare text without quotes, so FormulaID and ContainerID must render
    ''' as numbers. For example, FormulaID 12 and ContainerID 5 give "INSERT INTO
    ''' [VALLATRO_FormulaContainer] ( [FormulaID] , [ContainerID] ) VALUES ( 12, 5 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_VALLATRO_FormulaContainer(ByVal typVALLATRO_FormulaContainer As LANTAVIA.Entities.cls_VALLATRO_FormulaContainer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' The text stays "" until the build starts, and the Catch swaps in a LogCriticalError
        ' call, so callers never receive a half-built statement.
        GetSQL_Insert_VALLATRO_FormulaContainer = ""

        Try

            With typVALLATRO_FormulaContainer
                ' Every fragment begins or ends with spaces, so the concatenation never runs two
                ' tokens together.
                GetSQL_Insert_VALLATRO_FormulaContainer = " INSERT INTO [VALLATRO_FormulaContainer] "
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & " ( "
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & "  [FormulaID] " '+ 1 - 1
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & ", [ContainerID] " '+ 1 - 2
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & " ) "
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & " VALUES "
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & " ( "
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & "  " & .FormulaID & "" '+ 1 - 1
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & ", " & .ContainerID & "" '+ 1 - 2
                GetSQL_Insert_VALLATRO_FormulaContainer = GetSQL_Insert_VALLATRO_FormulaContainer & " ) "

            End With
        Catch ex As Exception
            ' The method name is wrapped in single quotes, giving for example "EXEC
            ' LogCriticalError 'GetSQL_Insert_VALLATRO_FormulaContainer'".
            GetSQL_Insert_VALLATRO_FormulaContainer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites both link columns on the row whose ID matches. For example,
    ''' ID 7, FormulaID 12 and ContainerID 5 give, apart from extra spaces, "UPDATE
    ''' [VALLATRO_FormulaContainer] SET [FormulaID] = 12, [ContainerID] = 5 WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_VALLATRO_FormulaContainer(ByVal typVALLATRO_FormulaContainer As LANTAVIA.Entities.cls_VALLATRO_FormulaContainer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Update_VALLATRO_FormulaContainer = ""

        Try

            With typVALLATRO_FormulaContainer
                GetSQL_Update_VALLATRO_FormulaContainer = " UPDATE [VALLATRO_FormulaContainer] "
                GetSQL_Update_VALLATRO_FormulaContainer = GetSQL_Update_VALLATRO_FormulaContainer & " SET "
                GetSQL_Update_VALLATRO_FormulaContainer = GetSQL_Update_VALLATRO_FormulaContainer & "  [FormulaID] = " & .FormulaID & "" '+2
                GetSQL_Update_VALLATRO_FormulaContainer = GetSQL_Update_VALLATRO_FormulaContainer & ", [ContainerID] = " & .ContainerID & "" '+2
                GetSQL_Update_VALLATRO_FormulaContainer = GetSQL_Update_VALLATRO_FormulaContainer & " WHERE "
                GetSQL_Update_VALLATRO_FormulaContainer = GetSQL_Update_VALLATRO_FormulaContainer & " [ID] "
                GetSQL_Update_VALLATRO_FormulaContainer = GetSQL_Update_VALLATRO_FormulaContainer & " = "
                ' The ID is the final token and is written bare, so it must render as a number for
                ' the WHERE to compare.
                GetSQL_Update_VALLATRO_FormulaContainer = GetSQL_Update_VALLATRO_FormulaContainer & .ID

            End With
        Catch ex As Exception
            ' The same fallback as the insert builder, so UpdateVALLATRO_FormulaContainer executes
            ' a logging call instead of a broken UPDATE.
            GetSQL_Update_VALLATRO_FormulaContainer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only on the entity's ID, and no other field is read. For example, ID 7
    ''' gives " DELETE [VALLATRO_FormulaContainer]  WHERE  [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_VALLATRO_FormulaContainer(ByVal typVALLATRO_FormulaContainer As LANTAVIA.Entities.cls_VALLATRO_FormulaContainer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Delete_VALLATRO_FormulaContainer = ""

        Try

            GetSQL_Delete_VALLATRO_FormulaContainer = " DELETE [VALLATRO_FormulaContainer] "
            GetSQL_Delete_VALLATRO_FormulaContainer = GetSQL_Delete_VALLATRO_FormulaContainer & " WHERE "
            GetSQL_Delete_VALLATRO_FormulaContainer = GetSQL_Delete_VALLATRO_FormulaContainer & " [ID] = " & typVALLATRO_FormulaContainer.ID

        Catch ex As Exception
            GetSQL_Delete_VALLATRO_FormulaContainer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the read query: the link table's three columns plus the container's Code,
    ''' Description, Capacity and Type, with Code, Description and Type aliased as ContainerCode,
    ''' ContainerDesc and ContainerType. sCondition is appended as raw text, so it must bring its
    ''' own leading space and keyword, as GetFormulaContainers does with " WHERE ...".
    ''' </summary>
    Public Shared Function GetSQL_VALLATRO_FormulaContainer(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_VALLATRO_FormulaContainer = ""

        Try

            GetSQL_VALLATRO_FormulaContainer = " SELECT "
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & "  [VALLATRO_FormulaContainer].[ID] " '+ 0
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & ", [VALLATRO_FormulaContainer].[FormulaID] " '+ 0
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & ", [VALLATRO_FormulaContainer].[ContainerID] " '+ 0
            ' These aliases are the column names callers see in the returned rows.
            ' Populate_VALLATRO_FormulaContainer reads only ID, FormulaID and ContainerID.
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & ", [VALLATRO_Container].[Code] AS [ContainerCode]"
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & ", [VALLATRO_Container].[Description] AS [ContainerDesc]"
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & ", [VALLATRO_Container].[Capacity] " '+ 1
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & ", [VALLATRO_Container].[Type] AS ContainerType " '+ 1
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & " FROM [VALLATRO_FormulaContainer] "
            ' LEFT JOIN keeps lines whose ContainerID matches no VALLATRO_Container row. For those, the
            ' container columns come back NULL.
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & " LEFT JOIN VALLATRO_Container ON VALLATRO_Container.ID = VALLATRO_FormulaContainer.ContainerID "
            ' With the default empty sCondition, the query returns every link row.
            GetSQL_VALLATRO_FormulaContainer = GetSQL_VALLATRO_FormulaContainer & sCondition

        Catch ex As Exception
            GetSQL_VALLATRO_FormulaContainer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Runs the read query with sSearchClause as its tail and maps the first resulting row.
    ''' sSearchClause needs its own WHERE keyword. If an exception is caught, the entity created on
    ''' entry is returned.
    ''' </summary>
    Public Shared Function GetVALLATRO_FormulaContainer(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_VALLATRO_FormulaContainer

        GetVALLATRO_FormulaContainer = New LANTAVIA.Entities.cls_VALLATRO_FormulaContainer

        Try

            Dim sSQL As String

            sSQL = ""

            sSQL = GetSQL_VALLATRO_FormulaContainer(typConnection, sSearchClause)

            ' No row index is passed, so row 0 is read even when the clause matches several rows.
            Return Populate_VALLATRO_FormulaContainer(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Returns every container line of one formula, with container details, as a DataSet. On Error
    ''' the dataset is returned as GetDataSet gave it, after reporting. Otherwise it goes through
    ''' SetDefault, whether it has rows or not.
    ''' </summary>
    Public Shared Function GetFormulaContainers(ByVal lFormulaID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet

        ' This empty DataSet is returned if GetDataSet throws before assigning a result.
        GetFormulaContainers = New DataSet

        Try
            Dim strSQL As String

            Dim enmEmptyCheck As LANTAVIA.Enums.TrueFalseErrorType

            strSQL = ""

            ' lFormulaID is a Long, so it is written as a plain integer. For example, 42 gives "
            ' WHERE VALLATRO_FormulaContainer.FormulaID = 42".
            strSQL = GetSQL_VALLATRO_FormulaContainer(typConnection, " WHERE VALLATRO_FormulaContainer.FormulaID = " & lFormulaID)

            GetFormulaContainers = typConnection.dbcConnector.GetDataSet(strSQL)

            ' The same three-way check as in Populate_VALLATRO_FormulaContainer.
            enmEmptyCheck = typConnection.dbcConnector.DatasetIsEmpty(GetFormulaContainers)

            If enmEmptyCheck = TrueFalseErrorType.Error Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Else

                ' Applied to the whole DataSet and also reached when the result is empty. Only the
                ' Error case skips it.
                gcmlFunction.SetDefault(GetFormulaContainers, "")

            End If

        Catch ex As Exception
            ' The DataSet last assigned is returned: the initial empty one, or whatever GetDataSet
            ' produced.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

End Class
