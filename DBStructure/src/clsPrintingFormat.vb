' Reads PrintingFormat rows into cls_PrintingFormat entities and builds and runs the SQL that
' inserts and updates them and relinks their images. Reads go from GetPrintingFormat(ID) to
' GetPrintingFormat(clause), which builds its query with GetSQL_PrintingFormat, fetches a DataSet
' and hands it to Populate_PrintingFormat. UpdatePrintingFormat picks the master UPDATE by current
' language and runs it, the per-language Report row and the image relink in one transaction.
' InsertPrintingFormat joins the INSERT and image SQL into one batch, and the new identity passes
' through the entity's _SQL_AutoID. Errors go to chlHandler.Err_Handler and become a fallback
' value: an unfilled entity, False, "" or a LogCriticalError command.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Every member is Shared and takes the connection as a parameter, so the class holds no state of
''' its own.
''' </summary>
Public Class clsPrintingFormat
    ''' <summary>
    ''' Copies row lRow of the first table into a new entity, or returns it unfilled when the
    ''' DataSet has no rows or the read fails.
    ''' </summary>
    Public Shared Function Populate_PrintingFormat(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_PrintingFormat
        Dim typPrintingFormat As New cls_PrintingFormat()
        Try
            '----------------------------------------

            Dim typReturn As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typReturn <> TrueFalseErrorType.ErrorOccured Then
                ' The False result from DatasetIsEmpty means the DataSet has rows, so only then is
                ' a row read.
                If typReturn = TrueFalseErrorType.False Then
                    ' CInt narrows lRow, so a value beyond the Integer range throws and ends up in
                    ' the Catch below.
                    Dim drwRow As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    typPrintingFormat.ID = drwRow("ID")
                    typPrintingFormat.Name = drwRow("Name").ToString()
                    typPrintingFormat.Report = drwRow("Report").ToString()
                    typPrintingFormat.SQL_Statement = drwRow("SQL_Statement").ToString()
                    ' LastUpdated may be NULL in the database; in that case the entity keeps its
                    ' own default date.
                    If Not IsDBNull(drwRow("LastUpdated")) Then typPrintingFormat.LastUpdated = drwRow("LastUpdated")
                    ' UserID, IsModified and DoNotRelease are assigned without a DBNull check, so
                    ' a NULL in any of them throws a cast error and leaves the entity partly
                    ' filled.
                    typPrintingFormat.UserID = drwRow("UserID")
                    typPrintingFormat.IsModified = drwRow("IsModified")
                    typPrintingFormat.DoNotRelease = drwRow("DoNotRelease")
                    drwRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            '----------------------------------------
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned even after an error, so callers such as IsExist_PrintingFormat treat an ID that
        ' is not above zero as "not found".
        Return typPrintingFormat
    End Function

    ''' <summary>
    ''' Returns True only if every step succeeds and CommitTransaction succeeds; any failing step
    ''' rolls back the whole transaction.
    ''' </summary>
    Public Shared Function UpdatePrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            '-----------------------------------------------
            Dim strCommand As String = ""

            ' With the default language the master row gets all columns, including Report. With
            ' any other language Report is left out of the master UPDATE, and
            ' Update_PrintingFormat_ML writes it to the per-language table instead.
            If typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then
                strCommand = GetSQL_Update_PrintingFormat(typPrintingFormat, typConnection)
            Else
                strCommand = GetSQL_Update_PrintingFormat_NonML(typPrintingFormat, typConnection)
            End If

            ' Each following step runs only while blnReturn is still True, so the first failure
            ' skips the rest and leads to the rollback.
            blnReturn = typConnection.dbcConnector.BeginTransaction()
            If blnReturn Then blnReturn = typConnection.dbcConnector.ExecTransaction(strCommand)
            If blnReturn AndAlso typConnection.chlHandler.Language.CurrentLanguageID <> typConnection.chlHandler.Language.DefaultLanguageID Then blnReturn = clsPrintingFormat_ML.Update_PrintingFormat_ML(typPrintingFormat, typConnection)
            If blnReturn Then
                strCommand = GetSQL_SavePrintingImage(typPrintingFormat, typConnection)
                ' GetSQL_SavePrintingImage always starts with a DELETE unless it failed, so an
                ' empty string here means an error.
                If strCommand = "" Then
                    blnReturn = False
                Else
                    blnReturn = typConnection.dbcConnector.ExecTransaction(strCommand)
                End If
            End If

            If blnReturn Then
                blnReturn = typConnection.dbcConnector.CommitTransaction()
            Else
                ' Rolls back first, then reports the connector's last error; a False from
                ' CommitTransaction is returned without this handling.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                blnReturn = False
            End If

            '-----------------------------------------------
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Builds a single batch: declare a variable, insert the master row, store the new identity in
    ''' the variable, then insert the image links that use it.
    ''' </summary>
    Public Shared Function InsertPrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            '--------------------------------------------------------------
            Dim strCommand As String = ""

            With typPrintingFormat
                ' Written into the caller's entity and kept after the call, so any later
                ' GetSQL_SavePrintingImage on the same entity also emits the variable name instead
                ' of .ID.
                ._SQL_AutoID = "@PrintingFormatID"
                strCommand = " DECLARE " & ._SQL_AutoID & " AS BIGINT "
                strCommand &= GetSQL_Insert_PrintingFormat(typPrintingFormat, typConnection)
                ' Must come straight after the INSERT so that the image statement appended next
                ' can use the new ID.
                strCommand &= " SET " & ._SQL_AutoID & " = @@IDENTITY "
                strCommand &= GetSQL_SavePrintingImage(typPrintingFormat, typConnection)
            End With

            ' The batch succeeds or fails as one unit, and the Boolean comes back from
            ' clsCommonFunctions.CompleteTransaction.
            blnReturn = clsCommonFunctions.CompleteTransaction(typConnection, strCommand)

            '--------------------------------------------------------------
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Checks whether a row with this name exists other than lExceptID. For example, renaming
    ''' format 5 to an existing name held by format 8 gives WHERE [Name] = … AND [ID] &lt;&gt; 5,
    ''' which finds 8 and returns True. With the default 0, every row with the name counts.
    ''' </summary>
    Public Overloads Shared Function IsExist_PrintingFormat(ByVal sName As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnReturn As Boolean = False

        Try
            '----------------------------------------
            '-----return true if a printing format with this name exists-----
            '----------------------------------------
            If GetPrintingFormat(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sName) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then blnReturn = True

            '----------------------------------------
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the clause overload.
    ''' </summary>
    Public Shared Overloads Function GetPrintingFormat(ByVal lPrintingFormatID As Long, ByVal typConnection As IConnectionVars) As cls_PrintingFormat
        Dim typPrintingFormat As New cls_PrintingFormat

        Try
            typPrintingFormat = GetPrintingFormat(" WHERE [ID] = " & lPrintingFormatID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPrintingFormat
    End Function

    ''' <summary>
    ''' sSearchClause is appended after the outer derived table, so it must begin with WHERE and can
    ''' name unqualified columns such as [ID] or [Name]; only the first row found is returned.
    ''' </summary>
    Public Shared Overloads Function GetPrintingFormat(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_PrintingFormat
        Dim typPrintingFormat As New cls_PrintingFormat

        Try
            Dim strCommand As String = ""
            strCommand = GetSQL_PrintingFormat(typConnection, sSearchClause)
            typPrintingFormat = Populate_PrintingFormat(typConnection.dbcConnector.GetDataSet(strCommand), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPrintingFormat
    End Function
    ''' <summary>
    ''' Builds SQL that deletes every PrintingImage link of the format and re-inserts one link per
    ''' Images row whose Name is a value in _ImageNames. Names that match no Images row are dropped
    ''' by the IN filter.
    ''' </summary>
    Public Shared Function GetSQL_SavePrintingImage(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            Dim strImageList As String = ""
            With typPrintingFormat
                strSQL &= " DELETE FROM [PrintingImage] WHERE [PrintingFormatID] = " & .ID & " " & vbCrLf
                Dim oImageEnumerator As System.Collections.IDictionaryEnumerator = ._ImageNames.GetEnumerator()

                ' Uses the dictionary values, not the keys, as image names. Two names A and B give
                ' ", 'A', 'B'", assuming Str2SQL adds the quotes.
                While oImageEnumerator.MoveNext()
                    strImageList &= ", " & typConnection.dbcConnector.Str2SQL(oImageEnumerator.Value)
                End While
                ' Mid is 1-based, so starting at 2 drops the leading comma and leaves " 'A', 'B'".
                strImageList = Mid(strImageList, 2)

                ' With no image names only the DELETE is returned, so saving an empty dictionary
                ' removes all links.
                If strImageList <> "" Then
                    strSQL &= " INSERT INTO [PrintingImage] ([PrintingFormatID], [ImageID]) "
                    strSQL &= " SELECT "
                    ' An empty _SQL_AutoID means the row already exists and its literal ID is
                    ' used; otherwise the SQL variable declared by InsertPrintingFormat holds the
                    ' new ID.
                    If ._SQL_AutoID = "" Then
                        strSQL &= " " & .ID
                    Else
                        strSQL &= " " & ._SQL_AutoID
                    End If
                    strSQL &= ", [ID] "
                    strSQL &= " FROM "
                    strSQL &= " [Images] "
                    strSQL &= " WHERE "
                    strSQL &= " [Name] IN (" & strImageList & ")" & vbCrLf
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' The empty string signals failure to UpdatePrintingFormat.
            strSQL = ""
        End Try

        Return strSQL

    End Function
    '-------------------------------------------------------------------------------------------------
    'Purpose: Get the insert sql statement into PrintingFormat 
    'Return: String 
    Public Shared Overloads Function GetSQL_Insert_PrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As String
        Dim strCommand As String = ""

        Try
            With typPrintingFormat
                strCommand = " INSERT INTO [PrintingFormat] "
                strCommand &= " ( "
                strCommand &= "  [Name] "
                strCommand &= ", [Report] "
                strCommand &= ", [SQL_Statement] "
                strCommand &= ", [LastUpdated] "
                strCommand &= ", [UserID] "
                strCommand &= ", [IsModified] "
                strCommand &= ", [DoNotRelease] "
                strCommand &= " ) "
                strCommand &= " VALUES "
                strCommand &= " ( "
                strCommand &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                strCommand &= ", " & typConnection.dbcConnector.Str2SQL(.Report)
                strCommand &= ", " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                strCommand &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strCommand &= ", " & .UserID
                ' CInt of a VB Boolean gives -1 for True and 0 for False, so these columns receive
                ' -1 or 0.
                strCommand &= ", " & CInt(.IsModified)
                strCommand &= ", " & CInt(.DoNotRelease)
                strCommand &= " ) "
            End With

        Catch ex As Exception
            ' On failure it returns a command that calls LogCriticalError with this method's name
            ' instead of the INSERT, so the batch runs that in its place.
            strCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strCommand
    End Function
    '-------------------------------------------------------------------------------------------------
    'Purpose: Get the update sql statement into PrintingFormat 
    'Return: String 
    '*********************************************
    Public Shared Overloads Function GetSQL_Update_PrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As String
        Dim strCommand As String = ""

        Try
            With typPrintingFormat
                strCommand = " UPDATE [PrintingFormat] "
                strCommand &= " SET "
                strCommand &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strCommand &= ", [Report] = " & typConnection.dbcConnector.Str2SQL(.Report)
                strCommand &= ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                strCommand &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strCommand &= ", [UserID] = " & .UserID
                strCommand &= ", [IsModified] = " & CInt(.IsModified)
                strCommand &= ", [DoNotRelease] = " & CInt(.DoNotRelease)
                strCommand &= " WHERE "
                strCommand &= " [ID] "
                strCommand &= " = "
                strCommand &= .ID
            End With

        Catch ex As Exception
            strCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strCommand
    End Function

    ''' <summary>
    ''' Same as GetSQL_Update_PrintingFormat but without Report, so the master Report keeps the
    ''' default-language text while the translation goes to PrintingFormat_ML.
    ''' </summary>
    Public Shared Function GetSQL_Update_PrintingFormat_NonML(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As String
        Dim strCommand As String = ""

        Try
            With typPrintingFormat
                strCommand = " UPDATE [PrintingFormat] "
                strCommand &= " SET "
                strCommand &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strCommand &= ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                strCommand &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strCommand &= ", [UserID] = " & .UserID
                strCommand &= ", [IsModified] = " & CInt(.IsModified)
                strCommand &= ", [DoNotRelease] = " & CInt(.DoNotRelease)
                strCommand &= " WHERE "
                strCommand &= " [ID] "
                strCommand &= " = "
                strCommand &= typPrintingFormat.ID
            End With

        Catch ex As Exception
            strCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strCommand
    End Function
    '-------------------------------------------------------------------------------------------------
    ' GetSQL_Delete_PrintingFormat
    '-------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_PrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As String
        Dim strCommand As String = ""

        Try
            strCommand = " DELETE [PrintingFormat] "
            strCommand &= " WHERE "
            strCommand &= " [ID] = " & typPrintingFormat.ID
        Catch ex As Exception
            strCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strCommand
    End Function
    '-------------------------------------------------------------------------------------------------
    'Purpose: Get the sql statement for select on the [PrintingFormat] table, 
    'Return: String 
    '*********************************************
    Public Shared Function GetSQL_PrintingFormat(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strCmd As String = ""

        Try
            strCmd = " SELECT * FROM ( "
            strCmd &= " SELECT "
            strCmd &= "  [PrintingFormat].[ID] "
            strCmd &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Report", "PrintingFormat", "PrintingFormat_ML", "Report")
            strCmd &= ", [Name] "
            strCmd &= ", [SQL_Statement] "
            strCmd &= ", [LastUpdated] "
            strCmd &= ", [UserID] "
            strCmd &= ", [IsModified] "
            strCmd &= ", [DoNotRelease] "
            strCmd &= " FROM [PrintingFormat] "
            ' LEFT JOIN keeps formats that have no translation row, and the LanguageID test sits
            ' in the ON clause so that such rows are not filtered out.
            strCmd &= " LEFT JOIN PrintingFormat_ML ON PrintingFormat_ML.PrintingFormatID = PrintingFormat.ID "
            ' Aliasing the subquery as PrintingFormat leaves a single [ID] column for sCondition,
            ' even though PrintingFormat_ML also has an ID column.
            strCmd &= " AND LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") as PrintingFormat "

            strCmd &= sCondition
        Catch ex As Exception
            strCmd = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strCmd

    End Function

End Class
