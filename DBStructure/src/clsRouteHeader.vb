' Maps route header records between the RouteHeader table and cls_RouteHeader objects by building
' SQL text and running it through the connector carried by an IConnectionVars. Reads go from
' GetRouteHeader to GetSQL_RouteHeader, then to the connector's GetDataSet, and then to
' Populate_RouteHeader, which copies one row into a fresh object. Saves go through
' InsertRouteHeader or UpdateRouteHeader. Each builds its statement with the matching GetSQL_
' builder, saves the route lines through clsRouteLine inside the same transaction, and commits
' only if every step returned True. Depot lookups and the non-ID iGetDetails search fetch at most
' two rows so that an ambiguous match can be detected and rejected. Every method catches its own
' exceptions and passes them to Err_Handler, so callers learn of failure from return values or a
' blank object.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The shared members need no instance; an instance serves only iGetDetails, whose GetDetails
''' reaches the database through the handler's DatabaseObject rather than an IConnectionVars.
''' </summary>
Public Class clsRouteHeader
    Implements iGetDetails

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_RouteHeader. When the dataset is empty or
    ''' the connector reports an error, the object comes back with its default values, so a caller
    ''' can tell "not found" from a real record only by inspecting fields such as ID. When rows
    ''' exist, lRow must be a valid index; an out-of-range index raises and is caught below.
    ''' </summary>
    Public Shared Function Populate_RouteHeader(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_RouteHeader
        ' ************************************************************************************************
        ' Called By:    Function Popualte(dtsDataset, iConnectionVars, lRow) As cls_RouteHeader
        '               
        ' Actions:      Picks everything up from the database and returns it ready to be used
        '               
        ' Effects:      Creates a new cls_RouteHeader class in memory
        '               
        ' Returns:      cls_RouteHeader
        ' ************************************************************************************************
        Dim typRouteHeader As cls_RouteHeader = New cls_RouteHeader
        Dim dtrRow As System.Data.DataRow
        Try
            ' DatasetIsEmpty gives a three-way answer: Error, True for no rows, or False for at
            ' least one row. The True case has no branch here and falls through to return the
            ' blank object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    ' Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    ' Has rows
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)
                    ' Vital Statistics
                    typRouteHeader.ID = dtrRow.Item("ID")
                    ' ToString turns a database NULL into an empty string, so these text columns
                    ' cannot fail on NULL.
                    typRouteHeader.Code = dtrRow.Item("Code").ToString
                    typRouteHeader.Description = dtrRow.Item("Description").ToString
                    ' Class Specific items
                    typRouteHeader.TotalKm = dtrRow.Item("TotalKm")
                    typRouteHeader.IsLocal = dtrRow.Item("IsLocal")
                    typRouteHeader.DepotID = dtrRow.Item("DepotID")
                    typRouteHeader.Active = dtrRow.Item("Active")
                    typRouteHeader.Notes = dtrRow.Item("Notes").ToString
                    ' Only the two date columns are guarded; a NULL date leaves the property at
                    ' its default.
                    If Not (IsDBNull(dtrRow.Item("LastUpdated"))) Then
                        typRouteHeader.LastUpdated = CDate(dtrRow.Item("LastUpdated"))
                    End If
                    typRouteHeader.LastUpdatedByID = dtrRow.Item("LastUpdatedByID")
                    If Not (IsDBNull(dtrRow.Item("CreatedDate"))) Then
                        typRouteHeader.CreatedDate = CDate(dtrRow.Item("CreatedDate"))
                    End If
                    typRouteHeader.CreatedByID = dtrRow.Item("CreatedByID")
                    typRouteHeader.IsShipping = dtrRow.Item("IsShipping")
                    typRouteHeader.TripTime = dtrRow.Item("TripTime")
                    typRouteHeader.NonStandardFlag = dtrRow.Item("NonStandardFlag")
                    dtrRow = Nothing

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRouteHeader

    End Function

    ''' <summary>
    ''' Rewrites an existing header, addressed by its ID, and saves its lines within one
    ''' transaction. Each step runs only if the previous one returned True, so a False from ExecSQL,
    ''' SaveRouteLines or the commit itself skips the rest and leads to the rollback below.
    ''' CreatedDate and CreatedByID are not part of the UPDATE, so they keep their stored values.
    ''' </summary>
    Public Shared Function UpdateRouteHeader(ByVal typRouteHeader As cls_RouteHeader, ByVal typConnection As IConnectionVars) As Boolean
        ' ************************************************************************************************
        ' Called By:    Function Save(Connection) As Boolean
        '               
        ' Actions:      Saves the defined RouteHeader into the database
        '               
        ' Effects:       
        '               
        ' Returns:      Boolean - update successful?
        ' ************************************************************************************************
        Dim sSQL As String
        Dim bResult As Boolean
        Try
            sSQL = ""

            ' Start the transaction
            typConnection.dbcConnector.BeginTransaction()

            ' Update the record
            sSQL = GetSQL_Update_RouteHeader(typRouteHeader, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Save the lines
            If bResult Then
                ' The lines are saved inside the still-open transaction, so a failed line save
                ' also undoes the header update.
                bResult = clsRouteLine.SaveRouteLines(typRouteHeader, typConnection)
            End If

            ' Commit if successful
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Reached when any step, the commit included, returned False. The error reported is
            ' the connector's last recorded exception, not a thrown one.
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' The method returns bResult as it stood when the exception was thrown, which is False
            ' unless an earlier step had already succeeded.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Adds a new header and its lines in one transaction. The INSERT text is built before the
    ''' transaction starts. After a successful insert, the connector's Identity is written into
    ''' typRouteHeader.ID, so on return the caller's object carries its new key. The ID stays set
    ''' even if the later line save or commit fails, so after a False result the object can hold an
    ''' ID whose row was rolled back.
    ''' </summary>
    Public Shared Function InsertRouteHeader(ByVal typRouteHeader As cls_RouteHeader, ByVal typConnection As IConnectionVars) As Boolean
        ' ************************************************************************************************
        ' Called By:    Function Save(Connection) As Boolean
        '               
        ' Actions:      Saves the defined RouteHeader into the database
        '               
        ' Effects:       
        '               
        ' Returns:      Boolean - update successful?
        ' ************************************************************************************************
        Dim sSQL As String
        Dim bResult As Boolean
        Try
            sSQL = ""

            sSQL = GetSQL_Insert_RouteHeader(typRouteHeader, typConnection)

            ' Start the transaction
            typConnection.dbcConnector.BeginTransaction()

            ' Update the record
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            ' Get the ID
            If bResult Then
                ' Identity is read right after the INSERT, before the line save issues any further
                ' statements, so the header passed to SaveRouteLines already carries its new ID.
                typRouteHeader.ID = typConnection.dbcConnector.Identity
            End If

            ' Save the lines
            If bResult Then
                bResult = clsRouteLine.SaveRouteLines(typRouteHeader, typConnection)
            End If

            ' Commit if successful
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            ' A False from the insert, the line save or the commit rolls back the header insert
            ' together with any lines written so far.
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Builds an INSERT that names fourteen columns in the same order as its VALUES list, so a new
    ''' column must be added to both lists at the same position. ID is omitted and left for the
    ''' database to assign.
    ''' </summary>
    Public Shared Function GetSQL_Insert_RouteHeader(ByVal typRouteHeader As cls_RouteHeader, ByVal typConnection As IConnectionVars) As String
        ' ************************************************************************************************
        ' Called By:    Save
        '               
        ' Actions:      Produces the correct INSERT script for saving a RouteHeader to the database
        '               
        ' Effects:       
        '               
        ' Returns:      String containing the SQL insert script
        ' ************************************************************************************************
        Dim sSQL As String = ""
        Try
            With typRouteHeader
                sSQL = " INSERT INTO [RouteHeader] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Code] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [TotalKm] "
                sSQL = sSQL & ", [IsLocal] "
                sSQL = sSQL & ", [DepotID] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [LastUpdatedByID] "
                sSQL = sSQL & ", [CreatedDate] "
                sSQL = sSQL & ", [CreatedByID] "
                sSQL = sSQL & ", [IsShipping] "
                sSQL = sSQL & ", [TripTime] "
                sSQL = sSQL & ", [NonStandardFlag] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Text values go through the connector's Str2SQL, while numeric values are
                ' concatenated using their .NET string form.
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & .TotalKm
                sSQL = sSQL & ", " & .IsLocal
                sSQL = sSQL & ", " & .DepotID
                ' CInt turns these flags into numeric literals in the SQL text rather than words.
                sSQL = sSQL & ", " & CInt(.Active)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' Both timestamps come from the server's getdate(), so any LastUpdated or
                ' CreatedDate already set on the object is not written.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .LastUpdatedByID
                sSQL = sSQL & ", getdate() "
                ' The creator column is also filled from LastUpdatedByID, so the object's
                ' CreatedByID is not written, and LastUpdatedByID must be set before insert
                ' because it feeds both columns.
                sSQL = sSQL & ", " & .LastUpdatedByID
                sSQL = sSQL & ", " & CInt(.IsShipping)
                sSQL = sSQL & ", " & .TripTime
                sSQL = sSQL & ", " & CInt(.NonStandardFlag)
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' On an exception, the caller receives a call to the LogCriticalError procedure,
            ' carrying this method's name, in place of the INSERT, so executing the returned text
            ' runs that procedure instead of writing a header.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets the same columns as the INSERT except CreatedDate and
    ''' CreatedByID, so creation details survive later edits, and keys the row by ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_RouteHeader(ByVal typRouteHeader As cls_RouteHeader, ByVal typConnection As IConnectionVars) As String
        ' ************************************************************************************************
        ' Called By:     Save
        '               
        ' Actions:      Produces the correct UPDATE script for saving a RouteHeader to the database
        '               
        ' Effects:       
        '               
        ' Returns:      String containing the SQL update script
        ' ************************************************************************************************
        Dim sSQL As String = ""
        Try
            With typRouteHeader
                sSQL = " UPDATE [RouteHeader] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [TotalKm] = " & .TotalKm
                sSQL = sSQL & ", [IsLocal] = " & .IsLocal
                sSQL = sSQL & ", [DepotID] = " & .DepotID
                sSQL = sSQL & ", [Active] = " & CInt(.Active)
                sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' LastUpdated is stamped by the server clock on every save, whatever the object
                ' holds.
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [LastUpdatedByID] = " & .LastUpdatedByID
                sSQL = sSQL & ", [IsShipping] = " & CInt(.IsShipping)
                sSQL = sSQL & ", [TripTime] = " & .TripTime
                sSQL = sSQL & ", [NonStandardFlag] = " & CInt(.NonStandardFlag)
                ' The row is matched on ID alone; an ID that matches no row leaves the table
                ' unchanged.
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for a single header, selected by ID, that touches only the RouteHeader
    ''' table.
    ''' </summary>
    Public Shared Function GetSQL_Delete_RouteHeader(ByVal typRouteHeader As cls_RouteHeader, ByVal typConnection As IConnectionVars) As String
        ' ************************************************************************************************
        ' Called By:    Delete
        '               
        ' Actions:      Produces the correct DELETE script for deleting the ID from the database
        '               
        ' Effects:       
        '               
        ' Returns:      String containing the SQL delete script
        ' ************************************************************************************************
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [RouteHeader] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typRouteHeader.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT of the fifteen columns that Populate_RouteHeader reads, so the two must be
    ''' kept in step. sCondition is appended verbatim: the caller supplies the whole clause,
    ''' including its leading WHERE keyword, and an empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_RouteHeader(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        ' ************************************************************************************************
        ' Called By:     Populate
        '               
        ' Actions:      Produces the correct select SQL for picking up a RouteHeader from the database
        '               
        ' Effects:       
        '               
        ' Returns:      String containing the SQL select script
        ' ************************************************************************************************
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Code] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [TotalKm] "
            sSQL = sSQL & ", [IsLocal] "
            sSQL = sSQL & ", [DepotID] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [Notes] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [LastUpdatedByID] "
            sSQL = sSQL & ", [CreatedDate] "
            sSQL = sSQL & ", [CreatedByID] "
            sSQL = sSQL & ", [IsShipping] "
            sSQL = sSQL & ", [TripTime] "
            sSQL = sSQL & ", [NonStandardFlag] "
            sSQL = sSQL & " FROM [RouteHeader] "
            ' Example: the condition " WHERE [ID] = 12" produces "... FROM [RouteHeader]  WHERE
            ' [ID] = 12".
            sSQL = sSQL & sCondition
        Catch ex As Exception
            ' As in the other builders, a failure returns the LogCriticalError call, which the
            ' caller would then run as its query.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Turns an ID into a WHERE clause and delegates to the string overload. Example: ID 12 gives
    ''' the condition " WHERE [ID] = 12"; an ID that matches no row yields a blank cls_RouteHeader
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetRouteHeader(ByVal lRouteHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_RouteHeader
        ' ************************************************************************************************
        ' Called By:    Address.Populate_Address
        '               
        ' Actions:      Get the RouteHeader - only used when adding a new address
        '               
        ' Effects:       
        '               
        ' Returns:      cls_RouteHeader
        ' ************************************************************************************************
        Dim typRouteHeader As New cls_RouteHeader
        Try
            typRouteHeader = GetRouteHeader(" WHERE [ID] = " & lRouteHeaderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRouteHeader
    End Function

    ''' <summary>
    ''' Runs the select for sSearchClause and populates from row 0 only. If the clause matches
    ''' several rows, the first row the database returns is used and the rest are ignored; with no
    ''' match, a blank object comes back.
    ''' </summary>
    Public Shared Function GetRouteHeader(sSearchClause As String, typConnection As IConnectionVars) As cls_RouteHeader
        ' ************************************************************************************************
        ' Called By:    Address.Populate_Address
        '               
        ' Actions:      Get the RouteHeader - Based on GetRouteHeaderWithProductID but without the ProductID
        '               
        ' Effects:       
        '               
        ' Returns:      cls_RouteHeader
        ' ************************************************************************************************
        Dim RouteHeader As New cls_RouteHeader
        Try

            Dim sSQL As String = ""

            ' Get the SQL
            sSQL = clsRouteHeader.GetSQL_RouteHeader(sSearchClause, typConnection)

            ' Get the RouteHeader header
            RouteHeader = clsRouteHeader.Populate_RouteHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return RouteHeader
    End Function

    ''' <summary>
    ''' Reports whether another header already uses sCode, ignoring the row whose ID is lExceptID so
    ''' that a record being edited does not count against itself. Example: if code "R1" belongs to
    ''' ID 5, checking "R1" while excepting 5 gives False, and excepting any other ID gives True.
    ''' Every path except an empty result, including a connector error or an exception, ends at the
    ''' final Return True, so a failure reads as "code taken".
    ''' </summary>
    Public Shared Function IsExist_RouteHeader(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As IConnectionVars) As Boolean
        ' ************************************************************************************************
        ' Called By:     Form
        '               
        ' Actions:      This can be used to check duplicate RouteHeaders.
        '               
        ' Effects:       
        '               
        ' Returns:      Boolean
        ' ************************************************************************************************
        Try
            Dim dtsMy As System.Data.DataSet
            Dim sSQL As String = ""

            ' TOP 1 is enough because only existence matters, not how many rows match.
            sSQL = "SELECT TOP 1 ID FROM "
            sSQL = sSQL & " RouteHeader "
            sSQL = sSQL & "WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSQL = sSQL & " AND [ID] <> " & lExceptID

            ' Create the dataset
            dtsMy = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsMy)
                Case TrueFalseErrorType.Error
                    ' Error - Shouldn't get this but we'll put it in anyway
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    ' Does not exist
                    Return False
                Case TrueFalseErrorType.False
                    ' Exists
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Finds the single active route between two depots, or, when bLocalOnly is set, the single
    ''' active local route at one depot. The inner query derives FromDepotID and ToDepotID for each
    ''' route, and the outer WHERE filters on those derived columns. TOP 2 fetches at most two rows
    ''' so that an ambiguous match can be detected. The method returns 0 for no match, for more than
    ''' one match, or on an error.
    ''' </summary>
    Public Shared Function GetRouteHeaderID(ByVal lFromDepotID As Long, ByVal lToDepotID As Long, ByVal bLocalOnly As Boolean, ByVal typConnection As IConnectionVars) As Long
        ' ************************************************************************************************
        ' Called By:    Various
        '               
        ' Actions:      Gets the ID of the selected route
        '               
        ' Effects:       
        '               
        ' Returns:      Long (0 if nothing or dups found)
        ' ************************************************************************************************
        Dim lReturn As Long = 0
        Try
            Dim sSQL As String = ""

            sSQL = sSQL & " SELECT TOP 2 * FROM "
            sSQL = sSQL & " ("
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "   [RouteHeader].[ID]"

            ' Depot-to-depot endpoints come from the database function dbo.GetRouteCodeDepotID,
            ' whose result for argument 0 is aliased FromDepotID and for argument 1 ToDepotID. A
            ' local route uses its own DepotID as the from depot and has no to depot.
            If bLocalOnly = False Then
                sSQL = sSQL & ", dbo.GetRouteCodeDepotID(RouteHeader.ID, 0) AS FromDepotID "
                sSQL = sSQL & ", dbo.GetRouteCodeDepotID(RouteHeader.ID, 1) AS ToDepotID "
            Else
                sSQL = sSQL & ", RouteHeader.DepotID AS FromDepotID "
            End If
            sSQL = sSQL & " FROM [RouteHeader] "
            sSQL = sSQL & " WHERE [Active] = 1 "
            ' IsLocal separates the two kinds, 0 for depot-to-depot and 1 for local, and only rows
            ' with Active = 1 are considered.
            If bLocalOnly = False Then
                sSQL = sSQL & " AND RouteHeader.IsLocal = " & 0
            Else
                sSQL = sSQL & " AND RouteHeader.IsLocal = " & 1
            End If
            sSQL = sSQL & " ) AS RouteCodes "
            sSQL = sSQL & " WHERE "
            ' Example: from 3 to 7 with bLocalOnly False keeps rows where FromDepotID = 3 and
            ' ToDepotID = 7. With bLocalOnly True, lToDepotID is ignored and only local routes
            ' with DepotID = 3 match.
            sSQL = sSQL & " FromDepotID = " & lFromDepotID
            If bLocalOnly = False Then
                sSQL = sSQL & " AND ToDepotID = " & lToDepotID
            End If

            ' Get the row
            Dim dtsResults As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case TrueFalseErrorType.Error
                    ' Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    ' no rows at all
                Case TrueFalseErrorType.False
                    ' one or more rows

                    ' can only handle one
                    If dtsResults.Tables(0).Rows.Count > 1 Then
                        ' Two rows mean the depots do not pick out one route, so 0 is returned,
                        ' the same value as for no match.
                        Return 0
                    End If

                    ' Use the first row
                    lReturn = dtsResults.Tables(0).Rows(0).Item("ID")

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lReturn

    End Function



    ''' <summary>
    ''' Fills lID, sCode and sDescription for the iGetDetails lookup and returns True only when
    ''' exactly one row matches; on any False return the ByRef arguments keep their incoming values.
    ''' eSearch chooses the key. ID searches read the row directly, with no Active or depot filter.
    ''' Other searches query a subquery limited to active routes, optionally narrowed by depots
    ''' given as text in sSearch1 and sSearch2.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        ' ************************************************************************************************
        ' Called by:    User or SearchRecieve
        '               
        ' Actions:      
        '               
        ' Effects:       
        '               
        ' Returns:      Boolean
        ' ************************************************************************************************
        Try
            Dim sSQL As String = ""

            ' Only non-ID searches are wrapped, because the depot columns are derived inside the
            ' subquery and can be filtered only from outside it; TOP 2 lets the one-row check
            ' below see ambiguity.
            If eSearch <> eSearchField.ID Then
                sSQL = " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT  [RouteHeader].[ID]"
            sSQL = sSQL & ", [RouteHeader].[Code]"
            sSQL = sSQL & ", [RouteHeader].[Description] "

            If eSearch <> eSearchField.ID Then

                ' The depot text chooses the route kind. Example: "4" and "9" give depot-to-depot
                ' routes from 4 to 9; "4" and "" give depot-to-depot routes from 4 to any depot;
                ' "4" and "4" give local routes at depot 4. A first value that Val reads as 0 adds
                ' no depot column and no IsLocal filter. The same test is repeated below for
                ' IsLocal, so the two must change together.
                If Val(sSearch1) > 0 And (sSearch1 <> sSearch2 Or Val(sSearch2) = 0) Then
                    ' The equality test compares text, so "04" and "4" count as different depots
                    ' even though Val reads both as 4.
                    sSQL = sSQL & ", dbo.GetRouteCodeDepotID(RouteHeader.ID, 0) AS FromDepotID "
                    sSQL = sSQL & ", dbo.GetRouteCodeDepotID(RouteHeader.ID, 1) AS ToDepotID "
                ElseIf Val(sSearch1) > 0 Then
                    sSQL = sSQL & ", RouteHeader.DepotID AS FromDepotID "
                End If

            End If

            sSQL = sSQL & " FROM [RouteHeader] "

            If eSearch <> eSearchField.ID Then
                sSQL = sSQL & " WHERE [Active] = 1 "

                If Val(sSearch1) > 0 And (sSearch1 <> sSearch2 Or Val(sSearch2) = 0) Then
                    sSQL = sSQL & " AND RouteHeader.IsLocal = " & 0
                ElseIf Val(sSearch1) > 0 Then
                    sSQL = sSQL & " AND RouteHeader.IsLocal = " & 1
                End If

                sSQL = sSQL & " ) AS RouteCodes "
            End If

            ' An ID search uses lID as its key and ignores sCode, sSearch1 and sSearch2.
            If eSearch = eSearchField.ID Then
                sSQL = sSQL & " WHERE [ID] = " & lID
            Else
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    ' A Code search matches sCode exactly, passing it through the handler's
                    ' Str2SQL; any depot filters follow with AND.
                    Case eSearchField.Code
                        sSQL = sSQL & " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select

                ' Val reads the leading number from the text and CLng makes it a whole number, so
                ' "4" becomes 4 in the filter.
                If Val(sSearch1) > 0 Then
                    sSQL = sSQL & " AND FromDepotID = " & CLng(Val(sSearch1))
                End If

                ' ToDepotID exists only in the depot-to-depot form of the subquery; these
                ' conditions guarantee that form was chosen above.
                If Val(sSearch1) > 0 And Val(sSearch2) > 0 And sSearch2 <> sSearch1 Then
                    sSQL = sSQL & " AND ToDepotID = " & CLng(Val(sSearch2))
                End If
            End If

            Dim dtsMy As System.Data.DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsMy)
                Case TrueFalseErrorType.Error
                    ' Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    ' no rows
                    Return False
                Case TrueFalseErrorType.False
                    ' one or more rows

                    ' Can only handle one
                    If dtsMy.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' For a Code search, this replaces sCode with the stored value and sets lID,
                    ' so the caller gets the full key of the single match.
                    sCode = dtsMy.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsMy.Tables(0).Rows(0).Item("Description").ToString
                    lID = dtsMy.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select

        Catch ex As Exception
            ' Exceptions here are reported with the exclamation style rather than critical, and
            ' the method falls through to return False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        Return False

    End Function


End Class
