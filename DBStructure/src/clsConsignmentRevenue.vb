''' <summary>
''' Maps rows of the TMS_ConsignmentRevenue table to revenue entities and back. Reads build a SELECT
''' with GetSQL_TMS_ConsignmentRevenue, fetch a DataSet through the connection's connector and turn
''' its first table into entities with Populate_TMS_ConsignmentRevenueList; the Get overloads and
''' list readers all go through that path. Writes go through SaveTMS_ConsignmentRevenue, which picks
''' delete, insert or update from the entity's deleted flag and ID, then hands SQL text from the
''' GetSQL builders to the connector. Most methods route errors to the connection's handler instead
''' of throwing, so callers get a default entity, a list or False back.
''' </summary>
Public Class clsConsignmentRevenue

#Region "Populate"
    ''' <summary>
    ''' Builds one entity per row of the dataset's first table. DatasetIsEmpty gives a three-way
    ''' result: TRUE_VALUE leaves the list empty, FALSE_VALUE fills it, and ERROR_VALUE reports the
    ''' connector's stored exception. The list is returned in every case, so an exception partway
    ''' through the rows still yields the entities built before the bad row.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentRevenueList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentRevenue)

        Dim sMETHOD_NAME As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim lstTMS_ConsignmentRevenueList As New List(Of LANTAVIA.Entities.cls_TMS_ConsignmentRevenue)
        Dim typTMS_ConsignmentRevenue As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.TRUE_VALUE
                    'do nothing -- the dataset has no entries
                Case LANTAVIA.Enums.TrueFalseErrorType.FALSE_VALUE
                    Dim drwTable As DataRow
                    For Each drwTable In dtsDataset.Tables(0).Rows
                        typTMS_ConsignmentRevenue = New LANTAVIA.Entities.cls_TMS_ConsignmentRevenue
                        ' ID and the key columns go through CLng with no null check, so these
                        ' columns must be non-null; a DBNull here raises an exception that ends
                        ' the loop.
                        typTMS_ConsignmentRevenue.ID = CLng(drwTable("ID"))
                        typTMS_ConsignmentRevenue.ConsignmentID = CLng(drwTable("ConsignmentID"))
                        typTMS_ConsignmentRevenue.LineTypeID = CLng(drwTable("LineTypeID"))
                        typTMS_ConsignmentRevenue.DepotID = CLng(drwTable("DepotID"))
                        typTMS_ConsignmentRevenue.RevenueClassificationID = CLng(drwTable("RevenueClassificationID"))
                        typTMS_ConsignmentRevenue.Amount = CDbl(drwTable("Amount"))
                        ' RevenueDate is the only column read with a null check; when it is null
                        ' the entity keeps whatever RevenueDate its constructor gave it.
                        If Not IsDBNull(drwTable("RevenueDate")) Then
                            typTMS_ConsignmentRevenue.RevenueDate = CDate(drwTable("RevenueDate"))
                        End If
                        lstTMS_ConsignmentRevenueList.Add(typTMS_ConsignmentRevenue)
                        drwTable = Nothing
                    Next

                Case LANTAVIA.Enums.TrueFalseErrorType.ERROR_VALUE
                    typConnection.chlHandler.Err_Handler(sMETHOD_NAME, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(sMETHOD_NAME, exError, MsgBoxStyle.Critical)

        End Try

        Return lstTMS_ConsignmentRevenueList

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Returns True only when the connector runs the UPDATE built from the entity; a False result
    ''' is reported with the connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentRevenue(ByVal typTMS_ConsignmentRevenue As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sMETHOD_NAME As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        Dim sSQL As String

        Try
            'get sql
            sSQL = GetSQL_Update_TMS_ConsignmentRevenue(typTMS_ConsignmentRevenue, typConnection)
            'execute
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(sMETHOD_NAME, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch e As Exception

            typConnection.chlHandler.Err_Handler(sMETHOD_NAME, e, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Same flow as the update, with an INSERT whose column list leaves out ID; the entity's ID is
    ''' not set from the database after the insert.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentRevenue(ByVal typTMS_ConsignmentRevenue As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sMETHOD_NAME As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        Dim sSQL As String

        Try
            'get sql
            sSQL = GetSQL_Insert_TMS_ConsignmentRevenue(typTMS_ConsignmentRevenue, typConnection)
            'execute
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(sMETHOD_NAME, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' After reporting, the stored exception is cleared so a later reader of it does
                ' not pick up this failure; the update path does not clear it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch e As Exception

            typConnection.chlHandler.Err_Handler(sMETHOD_NAME, e, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' A true deleted flag wins over everything, then an ID of zero or less means a new row,
    ''' otherwise an existing one. For example ID 0 with _IsDeleted False inserts, ID 42 updates,
    ''' and ID 42 with _IsDeleted True deletes. The delete runs through ExecTransaction rather than
    ''' ExecSQL.
    ''' </summary>
    Public Shared Function SaveTMS_ConsignmentRevenue(ByVal typTMS_ConsignmentRevenue As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturn As Boolean
        If typTMS_ConsignmentRevenue._IsDeleted Then
            'delete
            Dim sSQL As String = GetSQL_Delete_TMS_ConsignmentRevenue(typTMS_ConsignmentRevenue, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
        ElseIf typTMS_ConsignmentRevenue.ID <= 0 Then
            bReturn = InsertTMS_ConsignmentRevenue(typTMS_ConsignmentRevenue, typConnection)
        Else
            bReturn = UpdateTMS_ConsignmentRevenue(typTMS_ConsignmentRevenue, typConnection)
        End If
        Return bReturn

    End Function

    ''' <summary>
    ''' Saves entities in list order and stops at the first failure, returning False; entities
    ''' before it stay written and those after it are not attempted. An empty list returns True.
    ''' </summary>
    Public Shared Function SaveTMS_ConsignmentRevenueList(ByVal lstTMS_ConsignmentRevenue As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentRevenue), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturn As Boolean = True
        For Each typTMS_ConsignmentRevenue In lstTMS_ConsignmentRevenue
            bReturn = SaveTMS_ConsignmentRevenue(typTMS_ConsignmentRevenue, typConnection)
            If Not bReturn Then
                Exit For
            End If
        Next typTMS_ConsignmentRevenue
        Return bReturn

    End Function

#End Region

#Region "Get SQL"

    ''' <summary>
    ''' Values are concatenated straight into the SQL text. Amount uses the invariant culture so the
    ''' decimal separator is always a dot, e.g. 12.5 stays 12.5 even under a culture that writes
    ''' 12,5; the date is formatted by the connector's Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentRevenue(ByVal typTMS_ConsignmentRevenue As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Dim sMETHOD_NAME As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        Try
            With typTMS_ConsignmentRevenue

                sSQL = " INSERT INTO [TMS_ConsignmentRevenue] "
                sSQL += " ( "
                sSQL += "  [ConsignmentID] "
                sSQL += ", [LineTypeID] "
                sSQL += ", [DepotID] "
                sSQL += ", [RevenueClassificationID] "
                sSQL += ", [Amount] "
                sSQL += ", [RevenueDate] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ConsignmentID
                sSQL += ", " & .LineTypeID
                sSQL += ", " & .DepotID
                sSQL += ", " & .RevenueClassificationID
                sSQL += ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.RevenueDate)
                sSQL += " ) "

            End With

        Catch exError As Exception

            ' On failure the returned text is a call to LogCriticalError naming this method, so
            ' the caller's execute step runs that instead of a partial statement.
            sSQL = "EXEC LogCriticalError '" & sMETHOD_NAME & "'"
            typConnection.chlHandler.Err_Handler(sMETHOD_NAME, exError, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Writes every column except ID, which only selects the row in the WHERE clause; an ID that
    ''' matches no row changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentRevenue(ByVal typTMS_ConsignmentRevenue As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Dim sMETHOD_NAME As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        Try
            With typTMS_ConsignmentRevenue

                sSQL = " UPDATE [TMS_ConsignmentRevenue] "
                sSQL += " SET "
                sSQL += " [ConsignmentID] = " & .ConsignmentID
                sSQL += ", [LineTypeID] = " & .LineTypeID
                sSQL += ", [DepotID] = " & .DepotID
                sSQL += ", [RevenueClassificationID] = " & .RevenueClassificationID
                sSQL += ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [RevenueDate] = " & typConnection.dbcConnector.Date2SQL(.RevenueDate)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With

        Catch exError As Exception

            sSQL = "EXEC LogCriticalError '" & sMETHOD_NAME & "'"
            typConnection.chlHandler.Err_Handler(sMETHOD_NAME, exError, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' The DELETE keys only on ID, so the other entity fields play no part.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentRevenue(ByVal typTMS_ConsignmentRevenue As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String
        Dim sMETHOD_NAME As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        Try
            sSQL = " DELETE [TMS_ConsignmentRevenue] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTMS_ConsignmentRevenue.ID

        Catch exError As Exception

            sSQL = "EXEC LogCriticalError '" & sMETHOD_NAME & "'"
            typConnection.chlHandler.Err_Handler(sMETHOD_NAME, exError, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause as given, so it must carry its own
    ''' leading space and keyword, such as " WHERE [ID] = 5"; the empty default selects every row.
    ''' The selected columns are exactly the ones Populate_TMS_ConsignmentRevenueList reads by name.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentRevenue(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sMETHOD_NAME As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim sSQL As String

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ConsignmentID] "
            sSQL += ", [LineTypeID] "
            sSQL += ", [DepotID] "
            sSQL += ", [RevenueClassificationID] "
            sSQL += ", [Amount] "
            sSQL += ", [RevenueDate] "
            sSQL += " FROM [TMS_ConsignmentRevenue] "
            sSQL += sCondition

        Catch exError As Exception

            sSQL = "EXEC LogCriticalError '" & sMETHOD_NAME & "'"
            typConnection.chlHandler.Err_Handler(sMETHOD_NAME, exError, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

#End Region

#Region "Get"
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the search overload, e.g. ID 7 gives " WHERE
    ''' [ID] = 7". A missing row comes back as a new, empty entity rather than Nothing.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentRevenue(ByVal lTMS_ConsignmentRevenueID As Long,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) _
                                      As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue
        Dim typStructure As New LANTAVIA.Entities.cls_TMS_ConsignmentRevenue
        Try
            typStructure = GetTMS_ConsignmentRevenue(" WHERE [ID] = " & lTMS_ConsignmentRevenueID, typConnection)
        Catch e As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)

        End Try
        Return typStructure
    End Function

    ''' <summary>
    ''' Returns the first row the clause matches, in whatever order the database gives unless the
    ''' clause adds an ORDER BY, or a new empty entity when nothing matches.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentRevenue(ByVal sSearchClause As String,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) _
                                      As LANTAVIA.Entities.cls_TMS_ConsignmentRevenue
        Try
            Dim sSQL As String
            Dim lstList As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentRevenue)

            sSQL = GetSQL_TMS_ConsignmentRevenue(typConnection, sSearchClause)
            lstList = Populate_TMS_ConsignmentRevenueList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstList.Count > 0 Then
                Return lstList(0)
            End If
            Return New LANTAVIA.Entities.cls_TMS_ConsignmentRevenue
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same query path as the single-row search but keeps every matching entity; if the fetch
    ''' throws, the empty list created here is returned.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentRevenueList(ByVal sSearchClause As String,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) _
                                      As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentRevenue)

        Dim lstReturn As New List(Of LANTAVIA.Entities.cls_TMS_ConsignmentRevenue)
        Try

            Dim sSQL As String
            sSQL = GetSQL_TMS_ConsignmentRevenue(typConnection, sSearchClause)
            lstReturn = Populate_TMS_ConsignmentRevenueList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return lstReturn

    End Function

    ''' <summary>
    ''' Loads the list, then fills the display-only fields of each entity with four separate
    ''' lookups: the depot name, the line type's description and its NumField1 value from the
    ''' REVENUE_TYPE parameters, and the classification description from REVENUE_CLASSIFICATION. An
    ''' exception on any entity stops the loop, and the list is returned with that entity and the
    ''' later ones left without descriptions.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentRevenueList_AllInfo(ByVal sSearchClause As String,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) _
                                      As List(Of LANTAVIA.Entities.cls_TMS_ConsignmentRevenue)
        Dim lstReturn As New List(Of LANTAVIA.Entities.cls_TMS_ConsignmentRevenue)
        Try
            lstReturn = GetTMS_ConsignmentRevenueList(sSearchClause, typConnection)

            For Each typStructure In lstReturn
                typStructure._DepotDesc = clsTMS_Depot.GetTMS_Depot(typStructure.DepotID, typConnection, True).Name
                typStructure._LineTypeDesc = clsParamVar.GetValue(typConnection, "REVENUE_TYPE", LANTAVIA.Enums.ReturnTypes.ID, typStructure.LineTypeID, LANTAVIA.Enums.ReturnTypes.DESCRIPTION, False, False)
                ' NumField1 goes through CLng, so it must hold a whole number; any other value
                ' throws and ends the enrichment loop.
                typStructure._LineTypeEnum = CLng(clsParamVar.GetValue(typConnection, "REVENUE_TYPE", LANTAVIA.Enums.ReturnTypes.ID, typStructure.LineTypeID, LANTAVIA.Enums.ReturnTypes.NumField1, False, False))
                typStructure._RevenueClassificationDesc = clsParamVar.GetValue(typConnection, "REVENUE_CLASSIFICATION", LANTAVIA.Enums.ReturnTypes.ID, typStructure.RevenueClassificationID, LANTAVIA.Enums.ReturnTypes.DESCRIPTION, False, False)
            Next

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return lstReturn

    End Function
#End Region


End Class
