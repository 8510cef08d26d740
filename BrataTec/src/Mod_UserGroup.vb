' Builds and runs the SQL behind user groups: reading them with per-language text, checking codes
' for duplicates, saving new groups and updating existing ones. Groups live in [UserGroup], and
' translated Code, Description and Notes live in [UserGroup_ML], one row per group and language.
' Reads wrap GetSQL_GetUserGroupDetail_ML as a derived table, so filters and sorting see the text
' for the current language. Saves and updates first call IsUserGroupExist to reject a duplicate
' code. They then build one SQL batch: the group statement, a delete of its user and
' function-group links, and one insert per link. The whole batch runs in a single connector
' transaction.
#Region "Imports"

Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

#End Region

Module Mod_UserGroup

    ''' <summary>
    ''' Produces the inner query that GetUserGroupDetail wraps. It returns every group once, with
    ''' text for the current language where a translation row exists.
    ''' </summary>
    Public Function GetSQL_GetUserGroupDetail_ML() As String
        Try
            Dim sSQL As String = ""

            sSQL &= "   SELECT "
            sSQL &= "   UG.ID "
            ' The CASE tests UGML.[ID], so the decision is per row. For example, group 5 with a
            ' [UserGroup_ML] row for the current language shows that row's Code, and group 6
            ' without one falls back to its base Code.
            sSQL &= "   ,CASE WHEN UGML.[ID] IS NULL THEN UG.[Code] ELSE UGML.[Code] END AS [Code] "
            sSQL &= "   ,CASE WHEN UGML.[ID] IS NULL THEN UG.[Description] ELSE UGML.[Description] END AS [Description] "
            sSQL &= "   ,CASE WHEN UGML.[ID] IS NULL THEN UG.[Notes] ELSE UGML.[Notes] END AS [Notes] "
            sSQL &= "   ,UG.CreatedDateTime "
            sSQL &= "   ,UG.LastUpdatedDateTime "
            sSQL &= "   ,UG.IsTouchScreenGroup "
            sSQL &= "   ,UG.Active "
            sSQL &= "   ,UG.ManagerID "
            sSQL &= "   FROM "
            sSQL &= "       [UserGroup] AS [UG] "
            sSQL &= "       LEFT JOIN "
            sSQL &= "       [UserGroup_ML] AS [UGML]"
            ' The language test sits in the ON clause, not in a WHERE. Groups without a
            ' translation therefore still come back, with NULL UGML columns, instead of being
            ' dropped.
            sSQL &= "       ON UG.ID = UGML.UserGroupID AND UGML.LanguageID = " & glngLanguage.CurrentLanguageID & " "

            Return sSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Callers that embed this text get an empty subquery on failure, after the handler has
            ' already reported the exception.
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Resets the entity to the defaults of a new, active group with no ID. Both timestamps are set
    ''' to the client's Now. UserID, FunctionGroupID and ML are not touched here.
    ''' </summary>
    Public Sub ClearUserGroup(ByRef _UserGroup As TB_UserGroup)
        Try
            With _UserGroup
                .Active = YesNoType.Yes
                .ManagerID = 0
                .Code = ""
                .CreatedDateTime = Now
                .Description = ""
                .ID = 0
                .LastUpdatedDateTime = Now
                .IsTouchScreenGroup = 0
                .Notes = ""
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Inserts a new group with its user and function-group links and returns True only when the
    ''' whole batch commits. A duplicate code shows message frmUserGroup_7 and returns False.
    ''' </summary>
    Public Function SaveUserGroup(_UserGroup As TB_UserGroup) As Boolean
        Try
            Dim sSQL As String = ""
            ' bCheckAllLang = True checks the code against the base table and against translated
            ' codes in every language.
            Select Case IsUserGroupExist(New SearchUserGroup_OptionTypes With { _
                       .SearchKey = _UserGroup.Code, _
                       .SearchType = SearchUserGroup_Types.ByCode _
                       }, True)
                Case TrueFalseErrorType.False
                    sSQL = GetSQL_Insert_UserGroup(_UserGroup)
                    ' An empty string here means GetSQL_Insert_UserGroup refused the group (empty
                    ' Code) and has already shown its message.
                    If sSQL = "" Then Return False
                    Dim AutoUserGroupID As String = "@AutoGroupUserID"
                    sSQL &= " DECLARE " & AutoUserGroupID & " AS BIGINT "
                    ' @@IDENTITY is read right after the INSERT in the same batch, so it holds the
                    ' new group's ID before any later insert can change it.
                    sSQL &= " SET " & AutoUserGroupID & " = @@IDENTITY "
                    sSQL &= GetSQL_Delete_User_UserGroup(, , _UserGroup.ID)
                    ' One instance is reused on every pass. This works because each
                    ' GetSQL_Insert_User_UserGroup call turns it into text before the next pass
                    ' overwrites its fields.
                    Dim tbUser_UserGroup As New TB_User_UserGroup
                    ' The loop starts at 1, so element 0 of UserID is never written. An array
                    ' whose upper bound is 0 adds no user links.
                    For i As Int64 = 1 To UBound(_UserGroup.UserID)
                        With tbUser_UserGroup
                            .UserGroupID = _UserGroup.ID
                            .UserID = _UserGroup.UserID(i)
                            .UseAutoUserGroupID = True
                            ' Each link row gets the name of the batch variable and the
                            ' UseAutoUserGroupID flag, because the group's real ID is only known
                            ' inside the batch.
                            .AutoUserGroupID = AutoUserGroupID
                        End With
                        sSQL &= GetSQL_Insert_User_UserGroup(tbUser_UserGroup)
                    Next
                    sSQL &= GetSQL_Delete_UserGroup_FunctionGroup(_UserGroup.ID)
                    Dim clsUserGroup_FunctionGroup As New cls_UserGroup_FunctionGroup
                    For i As Int64 = 1 To UBound(_UserGroup.FunctionGroupID)
                        With clsUserGroup_FunctionGroup
                            .UserGroupID = _UserGroup.ID
                            .FunctionGroupID = _UserGroup.FunctionGroupID(i)
                        End With
                        sSQL &= GetSQL_Insert_UserGroup_FunctionGroup(clsUserGroup_FunctionGroup)
                    Next

                    If gdbcConnector.BeginTransaction Then
                        ' AndAlso means the commit is attempted only after the batch ran. Either
                        ' failure rolls back, so the group and its links are saved together or not
                        ' at all.
                        If gdbcConnector.ExecTransaction(sSQL) AndAlso gdbcConnector.CommitTransaction() Then
                            Return True
                        Else
                            gdbcConnector.RollbackTransaction()
                            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                            Return False
                        End If
                    Else
                        gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return False
                    End If
                ' Only True gets a message here. An Error result was already reported inside
                ' IsUserGroupExist and reaches the final Return False.
                Case TrueFalseErrorType.True
                    gchlHandler.MLMsg_Handler("frmUserGroup_7", MsgBoxStyle.Exclamation)
            End Select

            Return False
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates an existing group and rebuilds its links. In a non-default language the text goes
    ''' into [UserGroup_ML]. In the default language the base row is updated directly.
    ''' </summary>
    Public Function UpdateUserGroup(_UserGroup As TB_UserGroup) As Boolean
        Try
            Dim sSQL As String = ""

            ' The language ID is stored on the entity here because the ML SQL builders read it
            ' from _UserGroup.ML.LanguageID.
            If gchlHandler.Language.CurrentLanguageID <> gchlHandler.Language.DefaultLanguageID Then
                _UserGroup.ML.LanguageID = gchlHandler.Language.CurrentLanguageID
                ' SearchIdInML = True asks whether this group already has a translation row for
                ' the current language. The answer picks between inserting one and updating it.
                Select Case IsUserGroupExist(New SearchUserGroup_OptionTypes With { _
                               .SearchKey = _UserGroup.ID, _
                               .SearchType = SearchUserGroup_Types.ByID _
                               }, False, _UserGroup.ML.LanguageID, True)
                    Case TrueFalseErrorType.False

                        ' With no translation yet, the new code is checked against the base table
                        ' and against translations in this language only. ExceptID keeps the
                        ' group's own rows from counting as a clash.
                        Select Case IsUserGroupExist(New SearchUserGroup_OptionTypes With { _
                                   .SearchKey = _UserGroup.Code, _
                                   .SearchType = SearchUserGroup_Types.ByCode, _
                                   .ExceptID = _UserGroup.ID _
                                   }, False, _UserGroup.ML.LanguageID)
                            Case TrueFalseErrorType.False
                                sSQL = GetSQL_Insert_UserGroup_ML(_UserGroup)
                            Case TrueFalseErrorType.True
                                gchlHandler.MLMsg_Handler("frmUserGroup_7", MsgBoxStyle.Exclamation)
                                Return False
                            ' Case Else catches Error, which IsUserGroupExist has already
                            ' reported.
                            Case Else
                                Return False
                        End Select

                    Case TrueFalseErrorType.True
                        ' With a translation already present, the code is checked against
                        ' translations in every language, again excluding this group's ID.
                        Select Case IsUserGroupExist(New SearchUserGroup_OptionTypes With { _
                                .SearchKey = _UserGroup.Code, _
                                .SearchType = SearchUserGroup_Types.ByCode, _
                                .ExceptID = _UserGroup.ID _
                                }, True)
                            Case TrueFalseErrorType.Error
                                gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                Return False
                            Case TrueFalseErrorType.True
                                gchlHandler.MLMsg_Handler("frmUserGroup_7", MsgBoxStyle.Exclamation)
                                Return False
                        End Select
                        ' A False result from the check above falls through to here and builds the
                        ' ML update.
                        sSQL = GetSQL_Update_UserGroup_ML(_UserGroup)
                    Case TrueFalseErrorType.Error
                        Return False
                End Select
            Else
                sSQL = GetSQL_Update_UserGroup(_UserGroup)
            End If

            ' Links are replaced, not compared: every user link of the group is deleted and then
            ' re-added from UserID. Removing a user from the array removes that link on commit.
            sSQL &= GetSQL_Delete_User_UserGroup(, , _UserGroup.ID)
            Dim tbUser_UserGroup As New TB_User_UserGroup
            ' As in SaveUserGroup, indexing starts at 1 and the existing group ID is used
            ' directly, so no batch variable is needed.
            For i As Int64 = 1 To UBound(_UserGroup.UserID)
                tbUser_UserGroup.UserID = _UserGroup.UserID(i)
                tbUser_UserGroup.UserGroupID = _UserGroup.ID
                sSQL &= GetSQL_Insert_User_UserGroup(tbUser_UserGroup)
            Next

            sSQL &= GetSQL_Delete_UserGroup_FunctionGroup(_UserGroup.ID)
            Dim clsUserGroup_FunctionGroup As New cls_UserGroup_FunctionGroup
            For i As Int64 = 1 To UBound(_UserGroup.FunctionGroupID)
                With clsUserGroup_FunctionGroup
                    .UserGroupID = _UserGroup.ID
                    .FunctionGroupID = _UserGroup.FunctionGroupID(i)
                End With
                sSQL &= GetSQL_Insert_UserGroup_FunctionGroup(clsUserGroup_FunctionGroup)
            Next

            If gdbcConnector.BeginTransaction Then
                ' Only a committed batch returns True. An exec or commit failure rolls back and
                ' reports the connector's error.
                If gdbcConnector.ExecTransaction(sSQL) AndAlso gdbcConnector.CommitTransaction() Then
                    Return True
                Else
                    gdbcConnector.RollbackTransaction()
                    gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the matching groups as a DataSet, or Nothing on an exception. Conditions apply to
    ''' the outer derived table, so Code and Description are the current-language values, not the
    ''' base ones.
    ''' </summary>
    Public Function GetUserGroupDetail(ByVal _SearchOption As SearchUserGroup_OptionTypes) As DataSet
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Select Case _SearchOption.SearchType
                Case SearchUserGroup_Types.ByID
                    sCondition &= " [ID] = " & gdbcConnector.Str2SQL(_SearchOption.SearchKey) & vbNewLine
                Case SearchUserGroup_Types.ByPartOfCode
                    ' The % is added before Str2SQL. Key "AD" therefore matches every code that
                    ' starts with AD.
                    sCondition &= " [Code] LIKE " & gdbcConnector.Str2SQL(_SearchOption.SearchKey & "%") & vbNewLine
                Case SearchUserGroup_Types.ByCode
                    sCondition &= " [Code] = " & gdbcConnector.Str2SQL(_SearchOption.SearchKey) & vbNewLine
                Case SearchUserGroup_Types.ByDescription
                    sCondition &= gdbcConnector.GenerateSearchLikeSQL("[Description]", _SearchOption.SearchKey) & vbNewLine
            End Select

            If _SearchOption.ActiveOnly Then
                ' Conditions are joined with AND. ByCode with ActiveOnly gives "[Code] = <key> AND
                ' [Active] = <numeric value of YesNoType.Yes>", because & turns the enum into its
                ' number.
                If sCondition.Length > 0 Then sCondition &= " AND "
                sCondition &= " [Active] = " & YesNoType.Yes
            End If

            If sCondition.Length > 0 Then
                sCondition = " WHERE " & sCondition
            End If

            ' Any other SortBy value, including the default, sorts by [ID], so results always have
            ' a fixed order.
            Select Case _SearchOption.SortBy
                Case SearchUserGroup_SortByTypes.Code
                    sCondition &= " ORDER BY [Code] "
                Case SearchUserGroup_SortByTypes.Description
                    sCondition &= " ORDER BY [Description] "
                Case Else
                    sCondition &= " ORDER BY [ID] "
            End Select

            sSQL &= " SELECT "
            sSQL &= " * "
            sSQL &= " FROM "
            sSQL &= " ( "
            ' The ML query is wrapped as [UserGroupTable] so that the WHERE and ORDER BY built
            ' above can use its resolved column names.
            sSQL &= GetSQL_GetUserGroupDetail_ML()
            sSQL &= " ) AS [UserGroupTable] "
            sSQL &= sCondition
            Return gdbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended as given, so it must carry its own WHERE. A NoOfRecords of 0 or less
    ''' means no TOP, and 5 gives "SELECT TOP 5 * FROM [UserGroup_ML] …".
    ''' </summary>
    Public Function GetSQL_Search_UserGroup_ML(Optional sCondition As String = "", Optional NoOfRecords As Int64 = 0) As String
        Try
            Dim sSQL As String = " SELECT "
            If NoOfRecords > 0 Then
                sSQL &= " TOP " & NoOfRecords & " "
            End If
            sSQL &= " * "
            sSQL &= " FROM [UserGroup_ML] "
            sSQL &= sCondition

            Return sSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Fills the entity from the first group found by searchOption. The entity is cleared first, so
    ''' an empty key or no match leaves it holding the defaults from ClearUserGroup.
    ''' </summary>
    Public Function LoadUserGroupDetail(ByRef _UserGroup As TB_UserGroup, ByRef searchOption As SearchUserGroup_OptionTypes) As TrueFalseErrorType
        Try
            'Clear Data Entity
            ClearUserGroup(_UserGroup)

            If searchOption.SearchKey <> "" Then
                Dim rDR As DataRow
                Dim rDS As DataSet = GetUserGroupDetail(searchOption)

                Select Case gdbcConnector.DatasetIsEmpty(rDS)
                    Case TrueFalseErrorType.False
                        ' Only the first row of the ordered result is used, so a partial-code or
                        ' description search loads the first match.
                        rDR = rDS.Tables("Table").Rows(0)
                        _UserGroup.ID = rDR("ID")
                        _UserGroup.Code = rDR("Code")
                        _UserGroup.CreatedDateTime = rDR("CreatedDateTime")
                        _UserGroup.Description = rDR("Description")
                        _UserGroup.LastUpdatedDateTime = rDR("LastUpdatedDateTime")
                        _UserGroup.Notes = rDR("Notes")
                        _UserGroup.IsTouchScreenGroup = rDR("IsTouchScreenGroup")
                        ' Any Active value other than YesNoType.Yes is stored as No.
                        If rDR("Active") = YesNoType.Yes Then
                            _UserGroup.Active = YesNoType.Yes
                        Else
                            _UserGroup.Active = YesNoType.No
                        End If
                        _UserGroup.ManagerID = rDR("ManagerID")
                    Case TrueFalseErrorType.Error
                        gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End Select
            End If

            ' Returns True whether or not a row was found, and also after a reported dataset
            ' error. Only an exception gives Error.
            Return TrueFalseErrorType.True
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return TrueFalseErrorType.Error
        End Try
    End Function


    ''' <summary>
    ''' Answers True, False or Error for whether a group matching SearchOpt exists. ByCode looks in
    ''' both tables, and ByID looks in one table chosen by SearchIdInML. ExceptID above 0 ignores
    ''' matches on that group's own ID.
    ''' </summary>
    Public Function IsUserGroupExist(SearchOpt As SearchUserGroup_OptionTypes, ByVal bCheckAllLang As Boolean, Optional iML_LangID As Int64 = 0, Optional SearchIdInML As Boolean = False) As TrueFalseErrorType
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Dim sCondition_ML As String = ""

            Select Case SearchOpt.SearchType
                Case SearchUserGroup_Types.ByCode
                    sCondition &= " WHERE "
                    ' The key is trimmed, so "ADM " and "ADM" count as the same code.
                    sCondition &= " [Code] = " & gdbcConnector.Str2SQL(SearchOpt.SearchKey.Trim()) & " "

                    sCondition_ML &= " WHERE "
                    ' With bCheckAllLang False, the ML side is limited to iML_LangID. The
                    ' base-table side is always checked.
                    If bCheckAllLang Then
                        sCondition_ML &= " [Code] = " & gdbcConnector.Str2SQL(SearchOpt.SearchKey.Trim()) & " "
                    Else
                        sCondition_ML &= " [Code] = " & gdbcConnector.Str2SQL(SearchOpt.SearchKey.Trim()) & " "
                        sCondition_ML &= " AND "
                        sCondition_ML &= " [LanguageID] = " & iML_LangID & " "
                    End If

                    sSQL &= " ( " & vbNewLine
                    sSQL &= "   SELECT TOP 1 [ID] FROM [UserGroup] " & sCondition
                    sSQL &= " ) " & vbNewLine
                    ' UNION merges the two single-row results and drops duplicates. A group
                    ' matching in both tables therefore yields one row, and at most two rows come
                    ' back.
                    sSQL &= " UNION " & vbNewLine
                    sSQL &= " ( " & vbNewLine
                    sSQL &= "   SELECT TOP 1 [UserGroupID] FROM [UserGroup_ML] " & sCondition_ML
                    sSQL &= " ) " & vbNewLine
                Case SearchUserGroup_Types.ByID
                    ' With SearchIdInML the key is compared with [UserGroupID] for one language.
                    ' Otherwise it is compared with [ID] in the base table.
                    If SearchIdInML Then
                        sCondition &= " WHERE "
                        sCondition &= " [UserGroupID] = " & gdbcConnector.Str2SQL(SearchOpt.SearchKey)
                        sCondition &= " AND "
                        sCondition &= " [LanguageID] = " & iML_LangID
                        sSQL &= GetSQL_Search_UserGroup_ML(sCondition)
                    Else
                        sCondition &= " WHERE "
                        sCondition &= " [ID] = " & gdbcConnector.Str2SQL(SearchOpt.SearchKey) & " "
                        sSQL &= GetSQL_Search_UserGroup(sCondition)
                    End If
            End Select

            Dim dsTemp As DataSet = gdbcConnector.GetDataSet(sSQL)
            ' An empty result means no match (False), and rows mean a match (True). A dataset
            ' error becomes Error and is reported here.
            Select Case gdbcConnector.DatasetIsEmpty(dsTemp)
                Case TrueFalseErrorType.True
                    IsUserGroupExist = TrueFalseErrorType.False
                Case TrueFalseErrorType.False
                    ' An ExceptID of 0 or less turns off the exclusion, so any returned row
                    ' counts.
                    If SearchOpt.ExceptID > 0 Then
                        ' A UNION result takes its column names from its first SELECT, so [ID] is
                        ' read here even when the row came from [UserGroup_ML].[UserGroupID]. Every
                        ' row is compared with ExceptID. For example, if group 5 keeps
                        ' its own code, the row returns 5, ExceptID is 5, and the result is False.
                        IsUserGroupExist = TrueFalseErrorType.False
                        For Each drRow As DataRow In dsTemp.Tables(0).Rows
                            If drRow("ID") <> SearchOpt.ExceptID Then
                                IsUserGroupExist = TrueFalseErrorType.True
                            End If
                        Next
                    Else
                        IsUserGroupExist = TrueFalseErrorType.True
                    End If
                Case Else
                    IsUserGroupExist = TrueFalseErrorType.Error
                    gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
            dsTemp = Nothing
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return TrueFalseErrorType.Error
        End Try
    End Function

    ''' <summary>
    ''' Returns a select over every [UserGroup_FunctionGroup] row, narrowed by whatever sCondition
    ''' text is appended.
    ''' </summary>
    Public Function GetSQL_Search_UserGroup_FunctionGroup(Optional sCondition As String = "") As String
        Try
            Dim sSQL As String = " SELECT * FROM [UserGroup_FunctionGroup] "
            sSQL &= sCondition
            Return sSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the INSERT text for a base group row, or "" with message frmUserGroup_1 when Code is
    ''' empty.
    ''' </summary>
    Public Function GetSQL_Insert_UserGroup(ByVal tbUserGroup As TB_UserGroup) As String
        Try
            If tbUserGroup.Code = "" Then
                gchlHandler.MLMsg_Handler("frmUserGroup_1", MsgBoxStyle.Critical)
                Return ""
            End If

            Dim sSQL As String = " INSERT INTO [UserGroup] "
            sSQL &= " ( "
            sSQL &= " [Code], "
            sSQL &= " [Description], "
            sSQL &= " [Notes], "
            sSQL &= " [Active], "
            sSQL &= " [ManagerID], "
            sSQL &= " [IsTouchScreenGroup], "
            sSQL &= " [CreatedDateTime], "
            sSQL &= " [LastUpdatedDateTime]"
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            sSQL &= " " & gdbcConnector.Str2SQL(tbUserGroup.Code) & ", "
            sSQL &= " " & gdbcConnector.Str2SQL(tbUserGroup.Description) & ", "
            sSQL &= " " & gdbcConnector.Str2SQL(tbUserGroup.Notes) & ", "
            ' Active, ManagerID and IsTouchScreenGroup are written as bare numbers. Only the text
            ' fields go through Str2SQL.
            sSQL &= " " & tbUserGroup.Active & ", "
            sSQL &= " " & tbUserGroup.ManagerID & ", "
            sSQL &= " " & tbUserGroup.IsTouchScreenGroup & ", "
            ' Both timestamps come from the server's getdate(), so the entity's CreatedDateTime
            ' and LastUpdatedDateTime are not used.
            sSQL &= " getdate(), "
            sSQL &= " getdate() "
            sSQL &= " ) "

            Return sSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Rewrites every editable column of the base row with that ID. [CreatedDateTime] is left as it
    ''' is, and an empty Code returns "" with message frmUserGroup_1.
    ''' </summary>
    Public Function GetSQL_Update_UserGroup(ByVal tbUserGroup As TB_UserGroup) As String
        Try
            If tbUserGroup.Code = "" Then
                gchlHandler.MLMsg_Handler("frmUserGroup_1", MsgBoxStyle.Critical)
                Return ""
            End If

            Dim sSQL As String = " UPDATE [UserGroup] "
            sSQL &= " SET "
            sSQL &= " [Code] = " & gdbcConnector.Str2SQL(tbUserGroup.Code) & ", "
            sSQL &= " [Description] = " & gdbcConnector.Str2SQL(tbUserGroup.Description) & ", "
            sSQL &= " [Notes] = " & gdbcConnector.Str2SQL(tbUserGroup.Notes) & ", "
            sSQL &= " [Active] = " & tbUserGroup.Active & ", "
            sSQL &= " [ManagerID] = " & tbUserGroup.ManagerID & ", "
            sSQL &= " [IsTouchScreenGroup] = " & tbUserGroup.IsTouchScreenGroup & ", "
            sSQL &= " [LastUpdatedDateTime] = getdate() "
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= tbUserGroup.ID
            Return sSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Adds a translation row for the language in ML.LanguageID, then updates the base row in the
    ''' same batch.
    ''' </summary>
    Public Function GetSQL_Insert_UserGroup_ML(ByVal tbUserGroup As TB_UserGroup) As String
        Try
            If tbUserGroup.Code = "" Then
                gchlHandler.MLMsg_Handler("frmUserGroup_1", MsgBoxStyle.Critical)
                Return ""
            End If

            Dim sSQL As String = " INSERT INTO [UserGroup_ML] "
            sSQL &= " ( "
            sSQL &= " [Code], "
            sSQL &= " [Description], "
            sSQL &= " [Notes], "
            sSQL &= " [UserGroupID], "
            sSQL &= " [LanguageID]"
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            sSQL &= " " & gdbcConnector.Str2SQL(tbUserGroup.Code) & ", "
            sSQL &= " " & gdbcConnector.Str2SQL(tbUserGroup.Description) & ", "
            sSQL &= " " & gdbcConnector.Str2SQL(tbUserGroup.Notes) & ", "
            sSQL &= " " & tbUserGroup.ID & ", "
            sSQL &= " " & tbUserGroup.ML.LanguageID & " "
            sSQL &= " ) "

            sSQL &= vbNewLine & vbNewLine

            ' Active exists only in [UserGroup], so saving in another language still writes it and
            ' the timestamp to the base row.
            sSQL &= " UPDATE [UserGroup] "
            sSQL &= " SET "
            sSQL &= " [Active] = " & tbUserGroup.Active & ", "
            sSQL &= " [LastUpdatedDateTime] = getdate() "
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= tbUserGroup.ID
            Return sSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Updates the translation row keyed by group ID and language, then writes Active and the
    ''' timestamp to the base row, the same as the insert variant.
    ''' </summary>
    Public Function GetSQL_Update_UserGroup_ML(ByVal tbUserGroup As TB_UserGroup) As String
        Try
            If tbUserGroup.Code = "" Then
                gchlHandler.MLMsg_Handler("frmUserGroup_1", MsgBoxStyle.Critical)
                Return ""
            End If

            Dim sSQL As String = " UPDATE [UserGroup_ML] "
            sSQL &= " SET "
            sSQL &= " [Code] = " & gdbcConnector.Str2SQL(tbUserGroup.Code) & ", "
            sSQL &= " [Description] = " & gdbcConnector.Str2SQL(tbUserGroup.Description) & ", "
            sSQL &= " [Notes] = " & gdbcConnector.Str2SQL(tbUserGroup.Notes) & ", "
            ' UserGroupID and LanguageID are set to the same values the WHERE matches on, so the
            ' key of the row does not change.
            sSQL &= " [UserGroupID] = " & tbUserGroup.ID & ", "
            sSQL &= " [LanguageID] = " & tbUserGroup.ML.LanguageID & " "
            sSQL &= " WHERE "
            sSQL &= " [UserGroupID] = " & tbUserGroup.ID
            sSQL &= " AND "
            sSQL &= " [LanguageID] = " & tbUserGroup.ML.LanguageID

            sSQL &= vbNewLine & vbNewLine

            sSQL &= " UPDATE [UserGroup] "
            sSQL &= " SET "
            sSQL &= " [Active] = " & tbUserGroup.Active & ", "
            sSQL &= " [LastUpdatedDateTime] = getdate() "
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= tbUserGroup.ID
            Return sSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Base-table twin of GetSQL_Search_UserGroup_ML, with the same TOP and sCondition rules.
    ''' </summary>
    Public Function GetSQL_Search_UserGroup(Optional sCondition As String = "", Optional NoOfRecords As Int64 = 0) As String
        Try
            Dim sSQL As String = " SELECT "
            If NoOfRecords > 0 Then
                sSQL &= " TOP " & NoOfRecords & " "
            End If
            sSQL &= " * "
            sSQL &= " FROM [UserGroup] "
            sSQL &= sCondition
            Return sSQL
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function


End Module
