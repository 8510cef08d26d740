' Builds SQL for Creditor_ML, which holds a creditor's language-dependent text fields in rows
' addressed by creditor ID and language ID. Update_Creditor_ML is the save path: it asks
' IsExist_Creditor_ML whether a row exists for the creditor and the handler's current language,
' takes the UPDATE or INSERT text from the matching builder, and runs it through ExecTransaction.
' The language ID in every statement comes from
' typConnection.chlHandler.Language.CurrentLanguageID, so a save touches only the current
' language's row.
Imports System.Reflection.MethodBase
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
''' <summary>
''' Holds only Shared functions and no fields.
''' </summary>
Public Class clsCreditor_ML

#Region "Insert"
''' <summary>
''' Gets the insert query for the object
''' </summary>
Public Shared Function GetSQL_Insert_Creditor_ML(ByVal typCreditor As cls_Creditor, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""

    Try
        With typCreditor
            sSQL = " INSERT INTO [Creditor_ML] "
            sSQL += " ( "
            sSQL += "  [Code] "
            sSQL += ", [Name] "
            sSQL += ", [PostalContactPerson] "
            sSQL += ", [OperationalContactPerson] "
            sSQL += ", [Notes] "
            sSQL += ", [UserDef1] "
            sSQL += ", [UserDef2] "
            sSQL += ", [UserDef3] "
            sSQL += ", [UserDef4] "
            sSQL += ", [CompBranch] "
            sSQL += ", [CreditorID] "
            sSQL += ", [LanguageID] "
            sSQL += " ) "
            sSQL += " VALUES "
            sSQL += " ( "
            ' Text fields go through Str2SQL, while the creditor ID and language ID are appended
            ' as bare numbers.
            sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
            ' The creditor's own ID fills CreditorID and the row's ID is not written, so the
            ' creditor must already carry its database ID.
            sSQL += ", " & .ID
            sSQL += ", " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL += " ) "
        End With
    Catch ex As Exception
        sSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
End Function
#End Region

#Region "Update"
''' <summary>
''' Gets the update query
''' </summary>
Public Shared Function GetSQL_Update_Creditor_ML(ByVal typCreditor As cls_Creditor, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strSQL As String = ""
    Try
        With typCreditor
            strSQL = " UPDATE [Creditor_ML] "
            strSQL += " SET "
            strSQL += " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
            strSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
            strSQL += " [PostalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson) & ", "
            strSQL += " [OperationalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson) & ", "
            strSQL += " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
            strSQL += " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
            strSQL += " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
            strSQL += " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
            strSQL += " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & ", "
            strSQL += " [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch) & " "
            strSQL += " WHERE "
            ' The row is found by creditor and language rather than by its own ID; creditor 12 in
            ' language 2 gives "[CreditorID] = 12 AND [LanguageID] = 2".
            strSQL += " [CreditorID] = " & .ID
            strSQL += " AND "
            strSQL += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
        End With
    Catch ex As Exception
        ' On failure the text becomes a call to LogCriticalError, so Update_Creditor_ML would
        ' execute that instead of an update.
        strSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strSQL
End Function
#End Region

#Region "Get"
''' <summary>
''' Gets the SQL statement for reading data from Creditors_ML
''' </summary>
Public Shared Function GetSQL_Creditor_ML(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strSQL As String = ""
    Try
        strSQL = " SELECT "
        strSQL += "  [ID] "
        strSQL += ", [Code] "
        strSQL += ", [Name] "
        strSQL += ", [PostalContactPerson] "
        strSQL += ", [OperationalContactPerson] "
        strSQL += ", [Notes] "
        strSQL += ", [UserDef1] "
        strSQL += ", [UserDef2] "
        strSQL += ", [UserDef3] "
        strSQL += ", [UserDef4] "
        strSQL += ", [CompBranch] "
        strSQL += ", [CreditorID] "
        strSQL += ", [LanguageID] "
        strSQL += " FROM [Creditor_ML] "
        ' sCondition follows the trailing space after the table name directly, so it must begin
        ' with its own keyword, as in the WHERE clause built by IsExist_Creditor_ML.
        strSQL += sCondition
    Catch ex As Exception
        strSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strSQL
End Function
#End Region

#Region "Save"
''' <summary>
''' Updates or Inserts a Creditor_ML record
''' </summary>
Public Shared Function Update_Creditor_ML(ByVal typCreditor As cls_Creditor, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Dim bOK As Boolean = False
    Try
        Dim strSQL As String = ""
        'Update or Insert
        If IsExist_Creditor_ML(typCreditor.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
            strSQL = GetSQL_Update_Creditor_ML(typCreditor, typConnection)
        Else
            strSQL = GetSQL_Insert_Creditor_ML(typCreditor, typConnection)
        End If
        ' Builder failures arrive here as a LogCriticalError call, which is executed like any
        ' other statement.
        If typConnection.dbcConnector.ExecTransaction(strSQL) Then
            bOK = True
        Else
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If
    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bOK
End Function
#End Region

#Region "Exist"
''' <summary>
''' Returns true if the Creditor_ML exists
''' </summary>
Public Shared Function IsExist_Creditor_ML(ByVal lCreditorID As Long, ByVal iLanguageID As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    ' False means either no row or a failed query, and only the failure is reported.
    Try
        Dim strSQL As String = ""
        ' The condition pins both keys; creditor 12 in language 2 gives " WHERE [CreditorID] = 12
        ' AND [LanguageID] = 2".
        strSQL = GetSQL_Creditor_ML(" WHERE [CreditorID] = " & lCreditorID & " AND [LanguageID] = " & iLanguageID, typConnection)
        Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Case TrueFalseErrorType.Error
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            Case TrueFalseErrorType.False
                ' DatasetIsEmpty returning False means at least one row came back, so the row
                ' exists.
                Return True
            Case TrueFalseErrorType.True
                Return False
            Case Else
        End Select
    Catch ex As Exception
        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Return False
    End Try
    ' Reached only when DatasetIsEmpty returns a value none of the cases above handle.
    Return False
End Function
#End Region

End Class
