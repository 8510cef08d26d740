' Maps rows of the SelectionHeader table to and from cls_SelectionHeader objects by building SQL
' text and running it through typConnection.dbcConnector. Reads go from the ID overload of
' GetSelectionHeader to the clause overload, then GetSQL_SelectionHeader, GetDataSet and
' Populate_SelectionHeader; detail lines are loaded separately through clsSelectionDetail. Writes
' build their statement with the GetSQL_ functions, execute it with ExecSQL, and can then cascade
' to AddUpdateSelectionDetails, which links each detail to the header's ID. Errors are not thrown
' to callers: each method reports to typConnection.chlHandler.Err_Handler and returns a default
' object, False or a fallback SQL string.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.BusinessObjects
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports System.Reflection

Public Class clsSelectionHeader
    ''' <summary>
    ''' Fills a new header from row lRow of the first table, which defaults to row 0. Only a False
    ''' result from DatasetIsEmpty maps a row, so an empty dataset yields a blank object with no
    ''' error reported.
    ''' </summary>
    Public Shared Function Populate_SelectionHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SelectionHeader
        Dim typSelectionHeader As New cls_SelectionHeader
        Dim dtrDatarow As DataRow
        Try
            ' DatasetIsEmpty gives a three-way answer. The True case has no branch and falls
            ' through, and Error reports the connector's own stored exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' An lRow past the last row throws here, and the Catch below reports it,
                    ' returning the still-blank header.
                    dtrDatarow = dtsDataset.Tables(0).Rows(lRow)
                    With typSelectionHeader
                        .ID = dtrDatarow.Item("ID")
                        ' ToString turns a DBNull text column into an empty string, so these three
                        ' properties come back empty rather than null.
                        .ProgramsReference = dtrDatarow.Item("ProgramsReference").ToString
                        .Code = dtrDatarow.Item("Code").ToString
                        .Description = dtrDatarow.Item("Description").ToString
                        .UserID = dtrDatarow.Item("UserID")
                        ' LastUpdated is the one column checked for DBNull; when it is null the
                        ' property keeps its default value.
                        If Not IsDBNull(dtrDatarow.Item("LastUpdated")) Then
                            .LastUpdated = dtrDatarow.Item("LastUpdated")
                        End If

                    End With
                    dtrDatarow = Nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' If an exception occurs partway through the With block, the fields assigned before it
        ' stay set in the returned object.
        Return typSelectionHeader
    End Function

    ''' <summary>
    ''' Saves the header by its ID and, when bAndDetailLines is True, then saves its detail lines.
    ''' The result is False if the UPDATE fails or any detail fails.
    ''' </summary>
    Public Shared Function UpdateSelectionHeader(ByVal typSelectionHeader As cls_SelectionHeader, ByVal typConnection As IConnectionVars, Optional ByVal bAndDetailLines As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            ' When validation fails, this returns an empty string, and that empty text is what
            ' gets passed to ExecSQL.
            sSQL = GetSQL_Update_SelectionHeader(typSelectionHeader, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            ' Details are written only after the header statement succeeded, so a failed header
            ' never leaves newly linked details behind it.
            If bSuccess And bAndDetailLines Then
                bSuccess = AddUpdateSelectionDetails(typSelectionHeader, typConnection, True)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Inserts the header and, on success, stores the database-generated key in
    ''' typSelectionHeader.ID before any detail lines are saved.
    ''' </summary>
    Public Shared Function InsertSelectionHeader(ByVal typSelectionHeader As cls_SelectionHeader, ByVal typConnection As IConnectionVars, Optional ByVal bAndDetailLines As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_SelectionHeader(typSelectionHeader, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If bSuccess Then
                ' This must run before AddUpdateSelectionDetails, which copies
                ' typSelectionHeader.ID into every detail's SelectionHeaderID.
                typSelectionHeader.ID = typConnection.dbcConnector.Identity
            End If
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            If bSuccess And bAndDetailLines Then
                bSuccess = AddUpdateSelectionDetails(typSelectionHeader, typConnection, True)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Starts from True and walks every detail, clearing the flag on any failure without stopping
    ''' the loop, so later details are still attempted. An empty list returns True, and an exception
    ''' sets it to False.
    ''' </summary>
    Public Shared Function AddUpdateSelectionDetails(ByVal typSelectionHeader As cls_SelectionHeader, ByVal typConnection As IConnectionVars, Optional ByVal bAndDetailLines As Boolean = True) As Boolean
        Dim bSuccess As Boolean = True
        Dim typSelectionDetail As New cls_SelectionDetail
        Try
            For iLoop As Integer = 0 To typSelectionHeader.SelectionDetails.Count - 1
                With typSelectionHeader.SelectionDetails(iLoop)
                    ' The foreign key is stamped from the header right before each save, so
                    ' details always point at the current, possibly just-inserted, header.
                    .SelectionHeaderID = typSelectionHeader.ID
                    If Not clsSelectionDetail.UpdateOrAddSelectionDetail(typSelectionHeader.SelectionDetails(iLoop), typConnection) Then
                        bSuccess = False
                    End If
                    ' This trace line is written for each detail whether or not its save
                    ' succeeded.
                    clsCommonFunctions.DebugWriteline("clsSelectionHeader(86) ok")
                End With
            Next
        Catch ex As Exception
            bSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Checks ProgramsReference, Code and Description in that order and returns an empty string
    ''' after reporting the first empty one. ID is not in the column list because the database
    ''' assigns it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SelectionHeader(ByVal typSelectionHeader As cls_SelectionHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSelectionHeader
                If .ProgramsReference = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    "[ProgramsReference] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [SelectionHeader] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ProgramsReference] "
                sSQL = sSQL & ", [Code] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [UserID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Text values go through Str2SQL, while UserID is concatenated as a bare number.
                ' For example, UserID 5 gives "..., 5, getdate() )".
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.ProgramsReference)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & .UserID
                ' The timestamp comes from the server's getdate(), so LastUpdated reflects
                ' database time and not the client's clock.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' On an exception the caller receives an executable call to LogCriticalError with this
            ' method's name in place of the INSERT, so ExecSQL still has a statement to run.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Applies the same three non-empty checks as the insert builder, then rewrites every column of
    ''' the row matching .ID and restamps LastUpdated with getdate().
    ''' </summary>
    Public Shared Function GetSQL_Update_SelectionHeader(ByVal typSelectionHeader As cls_SelectionHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSelectionHeader
                If .ProgramsReference = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    "[ProgramsReference] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                    "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [SelectionHeader] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ProgramsReference] = " & typConnection.dbcConnector.Str2SQL(.ProgramsReference)
                sSQL = sSQL & ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [UserID] = " & .UserID
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' The ID is appended as a bare number, so ID 42 ends the statement with "WHERE
                ' [ID] = 42".
                sSQL = sSQL & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This builder performs no field validation and only needs the header's ID. For ID 42 it
    ''' yields " DELETE [SelectionHeader] WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_SelectionHeader(ByVal typSelectionHeader As cls_SelectionHeader, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [SelectionHeader] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typSelectionHeader.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column names listed here are the ones Populate_SelectionHeader reads by name, so the two
    ''' must change together.
    ''' </summary>
    Public Shared Function GetSQL_SelectionHeader(ByVal typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ProgramsReference] "
            sSQL = sSQL & ", [Code] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [UserID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & " FROM [SelectionHeader] "
            ' sCondition is appended verbatim, so it must begin with a space and its own WHERE or
            ' ORDER BY keyword. The default empty string selects all rows.
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Loads one header by ID and, only when bDetailLines is True, appends every detail row whose
    ''' SelectionHeaderID equals that ID.
    ''' </summary>
    Public Shared Function GetSelectionHeader(ByVal lSelectionHeaderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bDetailLines As Boolean = False) As cls_SelectionHeader
        Dim typSelectionHeader As New cls_SelectionHeader
        typSelectionHeader.SelectionDetails = New List(Of cls_SelectionDetail)
        Try
            ' Only row 0 of the result is mapped, and a missing ID gives a blank header.
            typSelectionHeader = GetSelectionHeader(" WHERE [ID] = " & lSelectionHeaderID, typConnection, False)
            ' Add Detailed Lines
            If bDetailLines Then
                Dim sSQL As String = ""
                ' The details query uses lSelectionHeaderID directly rather than the ID of the
                ' header that was loaded.
                sSQL = clsSelectionDetail.GetSQL_SelectionDetail(typConnection, " WHERE SelectionHeaderID = " & lSelectionHeaderID)
                Dim dsData = typConnection.dbcConnector.GetDataSet(sSQL)
                ' Each detail row is mapped by its index through Populate_SelectionDetail and
                ' added in the order the query returned it.
                For iLoop As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                    Dim typDetailBody As New cls_SelectionDetail
                    typDetailBody = clsSelectionDetail.Populate_SelectionDetail(dsData, typConnection, iLoop)
                    typSelectionHeader.SelectionDetails.Add(typDetailBody)
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSelectionHeader
    End Function

    ''' <summary>
    ''' Runs the caller's clause against SelectionHeader and maps only the first returned row. When
    ''' nothing matches, the result is a blank header.
    ''' </summary>
    Public Shared Function GetSelectionHeader(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bDetailLines As Boolean = False) As cls_SelectionHeader
        Dim typSelectionHeader As New cls_SelectionHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_SelectionHeader(typConnection, sSearchClause)
            typSelectionHeader = Populate_SelectionHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSelectionHeader
    End Function

End Class
