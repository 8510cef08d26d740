' Generates SQL text for the per-language grid column rows in the GridInfo_ML table (header text
' and column width) and runs the one write path that executes it. The GetSQL_ functions only build
' strings and never touch the database. Update_GridInfo_ML first calls IsExist_GridInfo_ML to
' query for a row with the grid ID and the current language. It then chooses the UPDATE or INSERT
' builder and executes the result in a transaction. Every function takes the connection object,
' which supplies the language ID, string quoting through Str2SQL, query execution and error
' reporting.
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsGridInfo_ML

#Region " Public Shared Functions "

    ''' <summary>
    ''' Builds an INSERT of one translation row, with the language coming from the handler's current
    ''' language rather than from typGridInfo. For example, ID 5, current language 2, HeaderText
    ''' "Name" and ColWidth 80 give VALUES ( 5, 2, &lt;Str2SQL of "Name"&gt;, 80 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_GridInfo_ML(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try

            With typGridInfo

                sSql = " INSERT INTO [GridInfo_ML] "
                sSql += " ( "
                sSql += "  [GridInfoID] "
                sSql += ", [LanguageID] "
                sSql += ", [HeaderText] "
                sSql += ", [ColWidth] "
                sSql += " ) "
                sSql += " VALUES "
                sSql += " ( "
                sSql += "  " & .ID
                sSql += ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.HeaderText)
                sSql += ", " & .ColWidth
                sSql += " ) "

            End With
        Catch ex As Exception
            ' On any exception the partial statement is replaced by a call to LogCriticalError
            ' carrying this method's name. A caller that executes the returned text therefore
            ' never runs a half-built INSERT.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Builds an UPDATE for the row keyed by grid ID and the current language. It is the
    ''' counterpart of the INSERT builder, with the same columns.
    ''' </summary>
    Public Shared Function GetSQL_Update_GridInfo_ML(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try

            With typGridInfo

                sSql = " UPDATE [GridInfo_ML] "
                sSql += " SET "
                ' The SET list rewrites GridInfoID and LanguageID with the same values the WHERE
                ' clause matches, so only HeaderText and ColWidth actually change.
                sSql += " [GridInfoID] = " & .ID & ", "
                sSql += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ", "
                sSql += " [HeaderText] = " & typConnection.dbcConnector.Str2SQL(.HeaderText) & ", "
                sSql += " [ColWidth] = " & .ColWidth & " "
                sSql += " WHERE "
                sSql += " [GridInfoID] "
                sSql += " = "
                sSql += CStr(.ID)
                ' Without this language filter the statement would overwrite the translations of
                ' every language for this grid column.
                sSql += " AND LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            End With
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Filters on GridInfoID only, so the statement removes the rows of every language for that
    ''' grid column. Only the ID member of the parameter is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_GridInfo_ML(ByVal typGridInfo_ML As cls_GridInfo, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try

            sSql = " DELETE [GridInfo_ML] "
            sSql += " WHERE "
            sSql += " [GridInfoID] = " & typGridInfo_ML.ID

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Deletes the translations of all columns of one grid by resolving the grid name through a
    ''' subquery on GridInfo. A name with no GridInfo rows matches nothing and deletes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Delete_GridInfoAll_ML(ByVal sGridName As String, ByVal typConnection As IConnectionVars) As String

        Dim sSql As String = ""

        Try
            sSql = " DELETE [GridInfo_ML] "
            sSql += " WHERE [GridInfoID] IN ( "
            sSql += " SELECT [ID] FROM [GridInfo] "
            sSql += " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sGridName)
            sSql += " ) "

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Returns a SELECT over all GridInfo_ML columns with sCondition appended exactly as given. The
    ''' condition must therefore begin with a space and its own WHERE or ORDER BY keyword, and an
    ''' empty condition selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_GridInfo_ML(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSql As String = ""

        Try
            sSql = " SELECT "
            sSql += "  [ID] "
            sSql += ", [GridInfoID] "
            sSql += ", [LanguageID] "
            sSql += ", [HeaderText] "
            sSql += ", [ColWidth] "
            sSql += " FROM [GridInfo_ML] "
            sSql += sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Upserts the translation for the current language and returns True only when the transaction
    ''' succeeds. Failures are reported through Err_Handler and yield False.
    ''' </summary>
    Public Shared Function Update_GridInfo_ML(ByVal typGridInfo As cls_GridInfo, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSql As String = ""

            ' IsExist_GridInfo_ML also returns False when its query fails, so a lookup error sends
            ' this method down the INSERT path.
            If IsExist_GridInfo_ML(typGridInfo.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then
                sSql = GetSQL_Update_GridInfo_ML(typGridInfo, typConnection)
            Else
                sSql = GetSQL_Insert_GridInfo_ML(typGridInfo, typConnection)
            End If

            ' Execution failures are reported with the connector's stored exception, because no
            ' .NET exception is thrown here.
            If typConnection.dbcConnector.ExecTransaction(sSql) = True Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Checks whether a translation row exists for the given grid ID and language by loading the
    ''' matching rows and asking the connector whether the DataSet is empty.
    ''' </summary>
    Public Shared Function IsExist_GridInfo_ML(ByVal lGridInfoID As Long, ByVal iLanguageID As Integer, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim sSql As String = ""
            Dim oDataSet As System.Data.DataSet
            Dim tfeReturn As LANTAVIA.Enums.TrueFalseErrorType

            sSql = GetSQL_GridInfo_ML(typConnection, " WHERE [GridInfoID] = " & lGridInfoID & " AND [LanguageID] = " & iLanguageID)
            oDataSet = typConnection.dbcConnector.GetDataSet(sSql)
            tfeReturn = typConnection.dbcConnector.DatasetIsEmpty(oDataSet)

            ' DatasetIsEmpty answers "is empty", so its False means a row exists and its True
            ' means none. An Error result is reported and treated as not existing.
            Select Case tfeReturn
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
                Case Else
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception or an unmatched result value, both of which count as not
        ' existing.
        Return False

    End Function

#End Region

End Class
