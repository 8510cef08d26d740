' Builds SQL for the User_UserGroup table, which links users to user groups: an insert, a delete
' and a lookup in either direction. The insert and delete functions only return command text for a
' caller to run. The lookup passes its query to gdbcConnector.GetDataSet and returns the result.
' Each function reports exceptions through gchlHandler.Err_Handler and then returns an empty
' string or Nothing instead of throwing.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Module Mod_User_UserGroup

#Region "Insert"
    ''' <summary>
    ''' Get insert string
    ''' </summary>
    Public Function GetSQL_Insert_User_UserGroup(ByVal tbUser_UserGroup As TB_User_UserGroup) As String
        Try
            Dim strInsert As String

            strInsert = " INSERT INTO [User_UserGroup] "
            strInsert &= " ( "
            strInsert &= " [UserID], "
            strInsert &= " [UserGroupID]"
            strInsert &= " ) "
            strInsert &= " VALUES "
            strInsert &= " ( "
            ' Each column takes its Auto value when its Use flag is set, otherwise the plain
            ' value; with UseAutoUserID set, AutoUserID 12 and UserGroupID 3, the values read (
            ' 12, 3 ).
            If tbUser_UserGroup.UseAutoUserID Then
                strInsert &= " " & tbUser_UserGroup.AutoUserID & ", "
            Else
                strInsert &= " " & tbUser_UserGroup.UserID & ", "
            End If

            If tbUser_UserGroup.UseAutoUserGroupID Then
                strInsert &= " " & tbUser_UserGroup.AutoUserGroupID & " "
            Else
                strInsert &= " " & tbUser_UserGroup.UserGroupID & " "
            End If
            strInsert &= " ) "

            Return strInsert
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Callers get an empty string after the error has been reported.
            Return ""
        End Try
    End Function
#End Region


#Region "Select"
    ''' <summary>
    ''' Get user_usergroup detail
    ''' </summary>
    ''' <param name="_SearchOption"> Search option - UserGroupID from usergroup screen </param>
    Function GetUser_UserGroupDetail(ByRef _SearchOption As SearchUser_UserGroup_OptionTypes) As DataSet
        Try
            Dim sbdSQL As String = "", sbdSQL_Filter As String = ""
            ' The search type names what is returned, not the filter. SearchByUser lists the users
            ' in group SearchKey, and SearchByUserGroup lists the groups of user SearchKey. Any
            ' other type leaves the query empty.
            Select Case _SearchOption.SearchType
                Case SearchUser_UserGroup_Types.SearchByUser
                    sbdSQL &= " SELECT "
                    sbdSQL &= " U.[ID], "
                    sbdSQL &= " U.[Username], "
                    sbdSQL &= " U.[Active] "
                    sbdSQL &= " FROM "
                    sbdSQL &= "   [User_UserGroup] AS [UUG] "
                    sbdSQL &= "   INNER JOIN "
                    sbdSQL &= "   [User] AS [U] "
                    sbdSQL &= "   ON UUG.UserID = U.ID "
                    sbdSQL &= " WHERE "
                    sbdSQL &= " UUG.[UserGroupID] = " & _SearchOption.SearchKey
                    sbdSQL &= " ORDER BY [Username] "
                Case SearchUser_UserGroup_Types.SearchByUserGroup
                    sbdSQL &= " SELECT "
                    sbdSQL &= " UG.[ID], "
                    sbdSQL &= " UG.[Code] "
                    sbdSQL &= " FROM "
                    sbdSQL &= "   [User_UserGroup] AS [UUG] "
                    sbdSQL &= "   INNER JOIN "
                    sbdSQL &= "   ( "
                    ' Group rows come from the text of GetSQL_GetUserGroupDetail_ML used as a
                    ' derived table, so that query must expose ID and Code columns.
                    sbdSQL &= "     " & GetSQL_GetUserGroupDetail_ML()
                    sbdSQL &= "   ) AS [UG] "
                    sbdSQL &= "   ON UUG.UserGroupID = UG.ID "
                    sbdSQL &= " WHERE "
                    sbdSQL &= " UUG.[UserID] = " & _SearchOption.SearchKey
                    sbdSQL &= " ORDER BY UG.[Code] "
            End Select

            Return gdbcConnector.GetDataSet(sbdSQL)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Callers must check for Nothing before reading tables.
            Return Nothing
        End Try
    End Function
#End Region


#Region "Delete"
    ''' <summary>
    ''' Get delete string
    ''' </summary>
    ''' <param name="_ID"> ID from table User_UserGroup</param>
    Public Function GetSQL_Delete_User_UserGroup(Optional _ID As Long = 0, Optional _UserID As Long = 0, Optional _UserGroupID As Long = 0) As String
        Try
            Dim sbdSQL As String = " DELETE [User_UserGroup] "
            sbdSQL += " WHERE "
            ' Only one condition is written, chosen in the order UserID, UserGroupID, ID by
            ' whichever is positive; with _ID 5 and _UserGroupID 7 the text ends WHERE
            ' [UserGroupID] = 7.
            If _UserID > 0 Then
                sbdSQL += " [UserID] "
                sbdSQL += " = "
                sbdSQL &= _UserID
            ElseIf _UserGroupID > 0 Then
                sbdSQL += " [UserGroupID] "
                sbdSQL += " = "
                sbdSQL &= _UserGroupID
            Else
                ' A call with no arguments reaches this branch and yields WHERE [ID] = 0.
                sbdSQL += " [ID] "
                sbdSQL += " = "
                sbdSQL &= _ID
            End If
            Return sbdSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
#End Region


End Module
