' Maps the POSTerminalGroup table to cls_POSTerminalGroup entities and back, using the connector
' and error handler carried by typConnection. Reads go from GetPOSTerminalGroup or
' GetPOSTerminalGroups to GetSQL_POSTerminalGroup for the SELECT text, then to
' dbcConnector.GetDataSet, then to the Populate_ functions that turn rows into entities. Writes go
' from Insert, Update or Delete to the matching GetSQL_ builder, and the SQL it returns runs
' inside one connector transaction that is committed or rolled back. Errors are reported through
' chlHandler.Err_Handler and are not rethrown, so each method returns a default value instead: an
' unfilled entity, a partial or empty list, False or an empty string.
Imports DBConnector
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports Multilingual
Imports ManageParameters

Imports System.Reflection

Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Holds only Shared functions and keeps no state of its own; every database call and every error
''' report goes through the typConnection passed in.
''' </summary>
Public Class clsPOSTerminalGroup
    ''' <summary>
    ''' Fills one entity from row iRow of the first table. A dataset the connector reports as an
    ''' error is passed to the handler. An empty dataset matches no Case and returns the new,
    ''' unfilled entity. An iRow past the last row throws, and the catch returns that same unfilled
    ''' entity.
    ''' </summary>
    Public Shared Function Populate_POSTerminalGroup(ByVal dtsDataset As System.Data.DataSet, _
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                      Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_POSTerminalGroup
        'DESCRIPTION:   populates the fields of the object from the dataset
        'INPUT:         dtsDataset = items dataset; iRow = current selected row
        'RETURNS:       the Entities.cls_POSTerminalGroup with the results filled
        Dim typPOSTerminalGroup As New LANTAVIA.Entities.cls_POSTerminalGroup
        Try
            ' DatasetIsEmpty returns three states. Only False, meaning the dataset has rows, fills
            ' the object; True falls through without any action.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Errors
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         MsgBoxStyle.Critical)
                    '****************************************************************************************************`

                Case LANTAVIA.Enums.TrueFalseErrorType.False                ' if it is false, then create object.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' CType throws on a DBNull or non-numeric ID. Because the catch still
                        ' returns the object, a failure at any of these four lines leaves the
                        ' fields set before it and defaults for the rest.
                        typPOSTerminalGroup.ID = CType(.Item("ID"), Long)
                        typPOSTerminalGroup.Name = .Item("Name").ToString
                        typPOSTerminalGroup.Description = .Item("Description").ToString
                        ' Active is read as text and then converted, so a stored 1 becomes "1" and
                        ' then 1. A NULL gives an empty string, which CInt cannot convert; that
                        ' throws and is caught.
                        typPOSTerminalGroup.Active = CInt(.Item("Active").ToString)

                    End With
                    '****************************************************************************************************
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTerminalGroup
    End Function

    ''' <summary>
    ''' Builds one entity per row of the first table, in row order. An empty dataset gives an empty
    ''' list. If a row fails to convert, the exception ends the loop, and the caller gets the
    ''' entities already added before that row.
    ''' </summary>
    Public Shared Function Populate_POSTerminalGroups(ByVal dtsDataset As System.Data.DataSet, _
                                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_POSTerminalGroup)
        'DESCRIPTION:   populates a list of objects from the dataset
        'INPUT:         dtsDataset = items dataset
        'RETURNS:       the list of Entities.cls_POSTerminalGroup with the results filled
        Dim typPOSTerminalGroups As New List(Of LANTAVIA.Entities.cls_POSTerminalGroup)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Errors
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         MsgBoxStyle.Critical)
                    '****************************************************************************************************`

                Case LANTAVIA.Enums.TrueFalseErrorType.False                ' if it is false, then create object.
                    For Each row As DataRow In dtsDataset.Tables(0).Rows
                        Dim typPOSTerminalGroup As New LANTAVIA.Entities.cls_POSTerminalGroup

                        With row
                            typPOSTerminalGroup.ID = CType(.Item("ID"), Long)
                            typPOSTerminalGroup.Name = .Item("Name").ToString
                            typPOSTerminalGroup.Description = .Item("Description").ToString
                            typPOSTerminalGroup.Active = CInt(.Item("Active").ToString)
                        End With

                        ' Each entity is added only after all four fields are set, so the row that
                        ' fails is never in the list.
                        typPOSTerminalGroups.Add(typPOSTerminalGroup)
                        '****************************************************************************************************
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTerminalGroups
    End Function
    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_POSTerminalGroup inside its own transaction. The
    ''' result is True only when both the execute and the commit succeed. Any failure rolls back and
    ''' is reported.
    ''' </summary>
    Public Shared Function UpdatePOSTerminalGroup(ByVal typPOSTerminalGroup As LANTAVIA.Entities.cls_POSTerminalGroup, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'DESCRIPTION:   updates the Entities.cls_POSTerminalGroup table
        'INPUT:         typPOSTerminalGroup = the object that has the new values
        '               typConnection = has info about the connection
        'RETURNS:       true if update was successful, false otherwise
        Dim bolUpdated As Boolean = False
        Dim strSQL As String = ""


        Try
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_POSTerminalGroup(typPOSTerminalGroup, typConnection)

            bolUpdated = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' The commit is attempted only after a successful execute, and its own result replaces
            ' bolUpdated, so a failed commit also leads to the rollback below.
            If bolUpdated = True Then bolUpdated = typConnection.dbcConnector.CommitTransaction()
            If bolUpdated = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, _
                                                       typConnection.dbcConnector.GetErrorException(), _
                                                        MsgBoxStyle.Critical)
            End If


        Catch ex As Exception

            ' An exception anywhere after BeginTransaction ends here. The rollback releases the
            ' transaction opened above, and bolUpdated keeps whatever value it had when the
            ' exception was thrown.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, _
                                                  ex, MsgBoxStyle.Critical)

        End Try
        Return bolUpdated

    End Function
    ''' <summary>
    ''' Inserts Name, Description and Active as a new row within a transaction. The ID is neither
    ''' sent nor read back, so the entity passed in keeps its old ID after a successful insert.
    ''' </summary>
    Public Shared Function InsertPOSTerminalGroup(ByVal typPOSTerminalGroup As LANTAVIA.Entities.cls_POSTerminalGroup, _
                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' DESCRIPTION:  inserts the values into the DB from typPOSTerminalGroup
        ' INPUT         typPOSTerminalGroup: Entities.cls_POSTerminalGroup object
        '               typConnection = has info about the connection
        ' RETURNS:      true if insert was successful, false otherwise
        Dim bolInserted As Boolean = False
        Dim strSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_POSTerminalGroup(typPOSTerminalGroup, typConnection)

            bolInserted = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' As in the update, the commit runs only after a successful execute, and a failed
            ' commit turns the result to False.
            If bolInserted = True Then
                bolInserted = typConnection.dbcConnector.CommitTransaction()
            End If

            If bolInserted = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the connector's stored error after it has been reported, so a later
                ' GetErrorException call does not report this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolInserted
    End Function
    ''' <summary>
    ''' Deletes by ID alone, using the same begin, execute, commit or rollback sequence as the
    ''' insert. The entity's other fields are not used.
    ''' </summary>
    Public Shared Function DeletePOSTerminalGroup(ByVal typPOSTerminalGroup As LANTAVIA.Entities.cls_POSTerminalGroup, _
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'DESCRIPTION:   deletes the Entities.cls_POSTerminalGroup object typPOSTerminalGroup 
        'INPUT:         typPOSTerminalGroup = object with all details; typConnection = info about the connection
        'RETURNS:       true if successful, false otherwise
        Dim bolDeleted As Boolean = False
        Dim strSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Delete_POSTerminalGroup(typPOSTerminalGroup, typConnection)

            bolDeleted = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bolDeleted = True Then
                bolDeleted = typConnection.dbcConnector.CommitTransaction()
            End If

            If bolDeleted = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolDeleted

    End Function

    ''' <summary>
    ''' Builds the INSERT text with the columns in a fixed order that matches the VALUES list. Name
    ''' and Description go through Str2SQL, and its output is placed into the text as returned.
    ''' Active is written as a bare number. For example, Active 1 ends the text with ", 1 ) ".
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSTerminalGroup(ByVal typPOSTerminalGroup As LANTAVIA.Entities.cls_POSTerminalGroup, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        'DESCRIPTION:   gets the SQL string to insert the data
        'INPUT:         typPOSTerminalGroup = Entities.cls_POSTerminalGroup with the fields, typConnection = info on the db
        'RETURNS:       the SQL string to insert the info
        Dim strSQL As String = ""

        Try
            With typPOSTerminalGroup
                strSQL = " INSERT INTO [POSTerminalGroup] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [Name] "
                strSQL = strSQL & ", [Description] "
                strSQL = strSQL & ", [Active] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' CInt writes Active as an unquoted integer literal, so its position must stay
                ' third to match [Active] in the column list.
                strSQL = strSQL & ", " & CInt(.Active)
                strSQL = strSQL & " ) "

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' On failure the builder returns an empty string rather than partial SQL, and the
            ' calling method passes that to ExecTransaction.
            strSQL = ""
        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' Sets all three editable columns and targets one row by ID. For an entity with ID 5, the text
    ''' ends in " WHERE  [ID]  = 5", with the number appended unquoted.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSTerminalGroup(ByVal typPOSTerminalGroup As LANTAVIA.Entities.cls_POSTerminalGroup, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' DESCRIPTION:  gets the SQL string to update the Entities.cls_POSTerminalGroup in the db
        ' INPUT         typPOSTerminalGroup: Entities.cls_POSTerminalGroup object
        '               typConnection = has info about the connection
        ' RETURNS:      the SQL string
        Dim strSQL As String = ""

        Try

            With typPOSTerminalGroup
                strSQL = " UPDATE [POSTerminalGroup] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL = strSQL & " ,[Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL = strSQL & " ,[Active] = " & CInt(.Active)
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = " & .ID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' Targets rows by ID only. For ID 12 the text is " DELETE [POSTerminalGroup]  WHERE  [ID] =
    ''' 12".
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSTerminalGroup(ByVal typPOSTerminalGroup As LANTAVIA.Entities.cls_POSTerminalGroup, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' DESCRIPTION : return SQL command to delete the DB record
        ' INPUT       : typPOSTerminalGroup: Entities.cls_POSTerminalGroup object,typConnection: Dataconnection object
        ' RETURNS     : the SQL string
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [POSTerminalGroup] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typPOSTerminalGroup.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' Selects the four columns that the Populate_ functions read by name, so a column removed here
    ''' breaks them. sCondition is appended verbatim after the table name and must carry its own
    ''' keyword, for example " WHERE [Active] = 1". The empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_POSTerminalGroup(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                Optional ByVal sCondition As String = "") As String
        'DESCRIPTION;   gets the SQL string to select the values from the Entities.cls_POSTerminalGroup table
        'INPUT:         sCondition = condition appended to the select
        'RETURNS:       the SQL string
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [Name] "
            strSQL = strSQL & ", [Description] "
            strSQL = strSQL & ", [Active] "
            strSQL = strSQL & " FROM [POSTerminalGroup] "
            strSQL = strSQL & sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' Turns an ID into the clause " WHERE [ID] = 7" (for ID 7) and hands it to the string overload
    ''' below. When no row matches, the entity returned is the unfilled one.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroup(ByVal lPOSTerminalGroupID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_POSTerminalGroup
        'DESCRIPTION:   selects the values from the Entities.cls_POSTerminalGroup table
        'INPUT:         lPOSTerminalGroupID = id of the record
        'RETURNS:       the filled Entities.cls_POSTerminalGroup
        Dim typPOSTerminalGroup As New LANTAVIA.Entities.cls_POSTerminalGroup
        Try
            ' The string overload builds its own object and replaces the one created above, which
            ' is returned only if this call throws.
            typPOSTerminalGroup = GetPOSTerminalGroup(" WHERE [ID] = " & lPOSTerminalGroupID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTerminalGroup
    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and fills the entity from row 0 only. When several
    ''' rows match, the rest are ignored, so the clause decides which row comes first.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroup(ByVal sSearchClause As String, _
                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_POSTerminalGroup
        'DESCRIPTION:   selects the values from the Entities.cls_POSTerminalGroup table
        'INPUT:         sSearchClause = condition appended to the select
        'RETURNS:       the filled Entities.cls_POSTerminalGroup
        Dim typPOSTerminalGroup As New LANTAVIA.Entities.cls_POSTerminalGroup
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_POSTerminalGroup(typConnection, sSearchClause)
            ' GetDataSet runs the SQL directly, and its result goes straight to
            ' Populate_POSTerminalGroup, which handles empty and error datasets itself.
            typPOSTerminalGroup = Populate_POSTerminalGroup(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTerminalGroup
    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and returns one entity per returned row. An empty
    ''' clause returns all groups, and no match gives an empty list.
    ''' </summary>
    Public Shared Function GetPOSTerminalGroups(ByVal sSearchClause As String, _
                              ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_POSTerminalGroup)
        Dim typPOSTerminalGroups As New List(Of LANTAVIA.Entities.cls_POSTerminalGroup)
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_POSTerminalGroup(typConnection, sSearchClause)
            ' The list created above is replaced by the one Populate_POSTerminalGroups builds. The
            ' initial empty list is returned only if building the SQL or fetching the dataset
            ' throws.
            typPOSTerminalGroups = Populate_POSTerminalGroups(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTerminalGroups
    End Function

End Class
