' Maps the UserCategory table to cls_UserCategory entities. It builds SELECT, INSERT, UPDATE and
' DELETE statements as text, runs lookups through the shared gdbcConnector and copies the first
' result row into an entity. GetUserCategory passes its clause to GetSQL_UserCategory, runs the
' query, and hands the DataSet to Populate_UserCategory. SaveUserCategory adds or removes the row
' for a lower-cased user name according to the user's super-user flag. Errors go to the shared
' gchlHandler, and each method then returns its default result instead of throwing.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Public Class clsUserCategory
#Region "Populate User Category"

    ''' <summary>
    ''' Copies row lRow of the first table into a new entity. If the DataSet is reported empty, or
    ''' the check or a conversion fails, the entity comes back with default field values, so callers
    ''' cannot tell "not found" from a failure by the return value alone.
    ''' </summary>
    Public Shared Function Populate_UserCategory(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_UserCategory

        Dim typUserCategory As New LANTAVIA.Entities.cls_UserCategory
        Try
            ' DatasetIsEmpty reports an error state separately. That case is passed to the handler
            ' with the connector's stored exception, and an empty result matches no case.
            Select Case gdbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorException
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' CLng and CInt throw on DBNull, which lands in the Catch and keeps only
                        ' the fields assigned before the failing line.
                        typUserCategory.ID = CLng(.Item("ID"))
                        typUserCategory.UserName = .Item("UserName").ToString
                        typUserCategory.Category = CInt(.Item("Category"))
                    End With
            End Select
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typUserCategory

    End Function
#End Region
#Region "Get SQL"

#Region "Insert"

    ''' <summary>
    ''' ID is not in the column list, so its value is left to the table. The user name passes
    ''' through Str2SQL while Category is appended as a bare number, e.g. Category 1 gives a VALUES
    ''' list ending in ", 1".
    ''' </summary>
    Public Shared Function GetSQL_Insert_UserCategory(ByVal typUserCategory As LANTAVIA.Entities.cls_UserCategory) As String
        Dim sReturn As String = ""
        Try
            With typUserCategory
                sReturn = " INSERT INTO [UserCategory] "
                sReturn &= " ( "
                sReturn &= "  [UserName] "
                sReturn &= ", [Category] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & gdbcConnector.Str2SQL(.UserName)
                sReturn &= ", " & .Category
                sReturn &= " ) "
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#End Region
#Region "Update"
    ''' <summary>
    ''' Rewrites both data columns of the row whose ID matches. ID is used only in the WHERE clause,
    ''' so an entity whose ID matches no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_UserCategory(ByVal typUserCategory As LANTAVIA.Entities.cls_UserCategory) As String
        Dim sReturn As String = ""
        Try
            With typUserCategory
                sReturn = " UPDATE [UserCategory] "
                sReturn &= " SET "
                sReturn &= "  [UserName] = " & gdbcConnector.Str2SQL(.UserName)
                sReturn &= ", [Category] = " & .Category
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= .ID
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#End Region
#Region "Delete"
    ''' <summary>
    ''' Only the ID of the passed entity is read; its other fields have no effect on which row is
    ''' deleted.
    ''' </summary>
    Public Shared Function GetSQL_Delete_UserCategory(ByVal typUserCategory As LANTAVIA.Entities.cls_UserCategory) As String
        Dim sReturn As String = ""
        Try
            sReturn = " DELETE [UserCategory] "
            sReturn &= " WHERE "
            sReturn &= " [ID] = " & typUserCategory.ID
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#End Region
#Region "Get"
    ''' <summary>
    ''' sCondition is appended verbatim right after FROM, so it must carry its own WHERE or ORDER BY
    ''' keyword. With the default empty string every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_UserCategory(Optional ByVal sCondition As String = "") As String
        Dim sReturn As String = ""
        Try
            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [UserName] "
            sReturn &= ", [Category] "
            sReturn &= " FROM [UserCategory] "
            sReturn &= sCondition
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#End Region
#End Region
#Region "Get Categories"
    ''' <summary>
    ''' Wraps the ID into a WHERE clause and calls the String overload, e.g. 42 gives " WHERE [ID] =
    ''' 42" appended after FROM [UserCategory].
    ''' </summary>
    Public Shared Function GetUserCategory(lUserCategoryID As Long) As LANTAVIA.Entities.cls_UserCategory
        Dim typReturn As New LANTAVIA.Entities.cls_UserCategory
        Try
            typReturn = GetUserCategory(" WHERE [ID] = " & lUserCategoryID)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Only row 0 of the result is used, so a clause matching several rows returns just the first
    ''' row in the order the database delivers them.
    ''' </summary>
    Public Shared Function GetUserCategory(sSearchClause As String) As LANTAVIA.Entities.cls_UserCategory
        Dim typReturn As New LANTAVIA.Entities.cls_UserCategory
        Try
            Dim sSQL As String
            Dim dtsDataset As DataSet

            sSQL = GetSQL_UserCategory(sSearchClause)

            dtsDataset = gdbcConnector.GetDataSet(sSQL)
            typReturn = Populate_UserCategory(dtsDataset, 0)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

#End Region
#Region "Save User Category"
    Public Shared Function SaveUserCategory(typUser As LANTAVIA.Entities.cls_User) As Boolean
        Try
            Dim sUserName As String
            Dim cEncrypt As New CommonLibrary.Encryption("CommonLibrary.Encryption")
            Dim sSQL As String
            Dim typUserCategory As New LANTAVIA.Entities.cls_UserCategory
            ' Lower-casing first makes the stored and compared name independent of how it was
            ' typed. The same sUserName, after the Encrypt call, is used for both the existence
            ' test and the insert or delete.
            sUserName = typUser.Username.ToLower
            cEncrypt.Encrypt(sUserName)

            typUserCategory.UserName = sUserName
            ' Every row this method inserts gets Category 1.
            typUserCategory.Category = 1
            If typUser._IsSuperUser Then

                ' The IF NOT EXISTS guard wraps the INSERT, so saving a super user again does not
                ' add a second row for the same name.
                sSQL = "IF NOT EXISTS(SELECT ID FROM UserCategory WHERE UserName = " & gdbcConnector.Str2SQL(sUserName) & ")" & vbNewLine
                sSQL &= " BEGIN " & vbNewLine
                sSQL &= GetSQL_Insert_UserCategory(typUserCategory)
                sSQL &= " END" & vbNewLine
            Else
                ' For a user who is not a super user, all rows for the name are removed; if none
                ' exist, the statement changes nothing.
                sSQL = "DELETE FROM UserCategory WHERE UserName = " & gdbcConnector.Str2SQL(sUserName)
            End If

            ' Returns whatever ExecTransaction reports for the whole batch. An exception is
            ' reported and yields False.
            Return gdbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region
End Class
