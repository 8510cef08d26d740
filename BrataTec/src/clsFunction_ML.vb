' Builds and runs the SQL for [Function_ML], which holds one translated Description per function
' and language. SaveFunctions calls Update_Function_ML when saving in a non-default language. That
' method asks IsExist_Function_ML whether a row is present, then builds the update or insert
' statement and runs it through ExecTransaction, so it joins the transaction SaveFunctions has
' open. The delete statement is returned as text for the caller to combine with its other deletes.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsFunction_ML

    ''' <summary>
    ''' An empty description is rejected with a message, and an empty string is returned. The
    ''' language comes from glngLanguage, while Update_Function_ML checks existence with
    ''' gchlHandler.Language, so both must refer to the same current language for the right
    ''' statement to be chosen.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_Function_ML(ByVal typFunction As cls_Function) As String
        Dim sSQL As String = ""

        Try
            With typFunction
                If .Description = "" Then
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [Function_ML] "
                sSQL &= " ( "
                sSQL &= "  [Description] "
                sSQL &= ", [FunctionID] "
                sSQL &= ", [LanguageID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & gdbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .ID
                sSQL &= ", " & glngLanguage.CurrentLanguageID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Friend Shared Function GetSQL_Update_Function_ML(ByVal typFunction As cls_Function) As String
        Dim sSQL As String = ""

        Try
            With typFunction
                If .Description = "" Then
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [Function_ML] "
                sSQL &= " SET "
                sSQL &= " [Description] = " & gdbcConnector.Str2SQL(.Description) & ", "
                ' FunctionID and LanguageID are set to the same values the WHERE clause matches,
                ' so in effect only Description changes.
                sSQL &= " [FunctionID] = " & .ID & ", "
                sSQL &= " [LanguageID] = " & glngLanguage.CurrentLanguageID & " "
                sSQL &= " WHERE "
                sSQL &= " [FunctionID] "
                sSQL &= " = "
                sSQL &= .ID
                sSQL &= " AND LanguageID = " & glngLanguage.CurrentLanguageID
            End With

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended directly and must carry its own WHERE keyword.
    ''' </summary>
    Friend Shared Function GetSQL_Function_ML(Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Description] "
            sSQL &= ", [FunctionID] "
            sSQL &= ", [LanguageID] "
            sSQL &= " FROM [Function_ML] "
            sSQL &= sCondition

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Removes the function's translations in every language, not only the current one.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_Function_ML(ByVal typFunction As cls_Function) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [Function_ML] "
            sSQL &= " WHERE "
            sSQL &= " [FunctionID] = " & typFunction.ID

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Updates the translation for the current language if one exists and inserts it otherwise.
    ''' Returns True only when the chosen statement runs without error.
    ''' </summary>
    Friend Shared Function Update_Function_ML(ByVal typFunction As cls_Function) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String

            If IsExist_Function_ML(typFunction.ID, gchlHandler.Language.CurrentLanguageID) Then
                sSQL = GetSQL_Update_Function_ML(typFunction)
            Else
                sSQL = GetSQL_Insert_Function_ML(typFunction)
            End If

            If gdbcConnector.ExecTransaction(sSQL) Then
                bSuccess = True
            Else
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps the connector's three-way result to a Boolean: rows found give True, while an empty
    ''' result and a query error both give False, so an error leads Update_Function_ML to insert.
    ''' After a caught exception the function ends without a Return and yields False.
    ''' </summary>
    Friend Shared Function IsExist_Function_ML(ByVal lFunctionID As Long, ByVal iLanguageID As Integer) As Boolean
        Try
            Dim sSQL As String = GetSQL_Function_ML(" WHERE [FunctionID] = " & lFunctionID & " AND [LanguageID] = " & iLanguageID)
            Dim dtsData As DataSet = gdbcConnector.GetDataSet(sSQL)

            Select Case gdbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.ErrorOccured
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
