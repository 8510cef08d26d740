' Maps rows of POS groups between the database and cls_POSGroup objects: it builds SQL text, runs
' it through the connection's dbcConnector and copies the rows into objects. The Get methods build
' a SELECT with GetSQL_POSGroup, fetch a DataSet and pass it to Populate_POSGroup or
' Populate_POSGroups, which also fill in the reference type ID from clsParamVar. The Insert,
' Update and Delete methods wrap their SQL in a connector transaction. The insert also writes the
' group's child attributes and data bindings in that same flow. Failures go to
' chlHandler.Err_Handler instead of being thrown, so callers get an empty object, an empty list,
' an empty string or False.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection
Imports System.Text

''' <summary>
''' Stateless helper. Every member is Shared and takes the connection object, so all database and
''' error-reporting state belongs to typConnection.
''' </summary>
Public Class clsPOSGroup

#Region " Populate "

    ''' <summary>
    ''' Builds one cls_POSGroup from row iRow of the first table, which is 0 by default. An empty
    ''' dataset yields a new, unfilled object with no error raised. Only the Error outcome of
    ''' DatasetIsEmpty is reported.
    ''' </summary>
    Public Shared Function Populate_POSGroup(ByVal dtsDataset As DataSet, _
                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                             Optional ByVal iRow As Integer = 0) As cls_POSGroup

        Dim typPOSGroup As New cls_POSGroup
        Dim typTrueFalseError As TrueFalseErrorType

        Try
            typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typTrueFalseError <> TrueFalseErrorType.[Error] Then
                ' False here means the dataset is not empty, so the row can be read.
                If typTrueFalseError = TrueFalseErrorType.[False] Then
                    ' iRow must be a valid index into Tables(0).Rows; an out-of-range value throws
                    ' and is reported by the Catch below.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typPOSGroup.ID = .Item("ID")
                        typPOSGroup.POSScreenID = .Item("POSScreenID")
                        typPOSGroup.Name = .Item("Name").ToString
                        typPOSGroup.Description = .Item("Description").ToString

                        ' Reference Type
                        Dim lReferenceType As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_GROUP, False).ID
                        ' ReferenceTypeID is not a column of the SELECT. It is looked up from the
                        ' POS_ATTRIBUTE_REFERENCE parameter whose NumField1 equals POS_GROUP, and
                        ' it tags this group's attributes and data bindings.
                        typPOSGroup.ReferenceTypeID = lReferenceType
                    End With
                End If
            Else
                ' The connector's stored exception is passed on because DatasetIsEmpty returns an
                ' enum value and has no exception of its own to report.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' After any exception the partly filled object is still returned, not Nothing.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        ' Callers cannot tell "not found" from "failed" by the return value alone, since both give
        ' a default cls_POSGroup.
        Return typPOSGroup

    End Function

    ''' <summary>
    ''' Same mapping as Populate_POSGroup, applied to every row of the first table. An empty dataset
    ''' gives an empty list; on an exception partway through, the rows added so far are kept.
    ''' </summary>
    Public Shared Function Populate_POSGroups(ByVal dtsDataset As DataSet, _
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_POSGroup)

        Dim lstPOSGroups As New List(Of cls_POSGroup)
        Dim typTrueFalseError As TrueFalseErrorType

        Try
            typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typTrueFalseError <> TrueFalseErrorType.[Error] Then
                If typTrueFalseError = TrueFalseErrorType.[False] Then
                    ' The SELECT joins POSGroupScreen, so a group linked to several screens
                    ' appears once per screen, each entry with its own POSScreenID.
                    For Each drwDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typPOSGroup As New cls_POSGroup With {.ID = drwDataRow.Item("ID")}

                        With typPOSGroup
                            .ID = drwDataRow.Item("ID")
                            .POSScreenID = drwDataRow.Item("POSScreenID")
                            .Name = drwDataRow.Item("Name").ToString
                            .Description = drwDataRow.Item("Description").ToString

                            ' Reference Type
                            Dim lReferenceType As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_GROUP, False).ID
                            ' The parameter lookup is repeated for each row even though it has the
                            ' same arguments each time.
                            .ReferenceTypeID = lReferenceType
                        End With

                        ' Add to List
                        lstPOSGroups.Add(typPOSGroup)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return lstPOSGroups

    End Function

#End Region

#Region " POS Group "

    ''' <summary>
    ''' Saves the group's Name and Description and its data bindings inside one connector
    ''' transaction. It returns True only if the update ran and the commit succeeded.
    ''' </summary>
    Public Shared Function UpdatePOSGroup(ByVal typPOSGroup As cls_POSGroup, _
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim boolSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            ' Begin Transaction
            typConnection.dbcConnector.BeginTransaction()

            ' POSGroup
            sSQL = GetSQL_Update_POSGroup(typPOSGroup, typConnection)
            ' Only the result of the POSGroup UPDATE decides the commit. SavePOSDataBindings runs
            ' next, keyed by the group's ID and ReferenceTypeID, and its outcome is not checked.
            boolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' POSDataBinding
            clsPOSDataBinding.SavePOSDataBindings(typPOSGroup.ID, typPOSGroup.ReferenceTypeID, typConnection, typPOSGroup.DataBindingList)

            ' Transaction
            If boolSuccess = True Then
                ' The commit result replaces boolSuccess, so a failed commit also leads to the
                ' rollback below.
                boolSuccess = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Reached when either the UPDATE or the commit failed. The rollback undoes the
            ' bindings saved above as well.
            If boolSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Rolls back any exception from building SQL, executing or saving bindings.
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return boolSuccess

    End Function

    ''' <summary>
    ''' Inserts the group, then its attributes and data bindings, inside one transaction. On return
    ''' typPOSGroup carries the new ID and the ReferenceTypeID, because the passed object is changed
    ''' in place.
    ''' </summary>
    Public Shared Function InsertPOSGroup(ByVal typPOSGroup As cls_POSGroup, _
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim boolSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            ' Begin Transaction
            typConnection.dbcConnector.BeginTransaction()

            ' POSGroup
            sSQL = GetSQL_Insert_POSGroup(typPOSGroup, typConnection)
            ' Identity must be read right after this INSERT and before the child inserts below,
            ' since those insert their own rows and the children need the group's new ID.
            boolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Get Identity
            typPOSGroup.ID = typConnection.dbcConnector.Identity

            ' Reference Type
            typPOSGroup.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_GROUP, False).ID

            ' Attributes
            For Each typPOSAttributeClass As cls_POSAttribute In typPOSGroup.AttributeList
                ' Each attribute is tied to the new group through ReferenceID plus ReferenceTypeID
                ' before it is inserted. The same pair is set on the data bindings below.
                typPOSAttributeClass.ReferenceID = typPOSGroup.ID
                typPOSAttributeClass.ReferenceTypeID = typPOSGroup.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(typPOSAttributeClass, typConnection)
            Next

            ' DataBindings
            For Each typPOSDataBindingClass As cls_POSDataBinding In typPOSGroup.DataBindingList
                typPOSDataBindingClass.ReferenceID = typPOSGroup.ID
                typPOSDataBindingClass.ReferenceTypeID = typPOSGroup.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typPOSDataBindingClass, typConnection)
            Next

            ' Transaction
            If boolSuccess = True Then
                ' Only the POSGroup INSERT result decides the commit; the attribute and binding
                ' inserts do not change boolSuccess.
                boolSuccess = typConnection.dbcConnector.CommitTransaction()
            End If
            If boolSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                ' The stored error is cleared after it is reported, so a later DatasetIsEmpty or
                ' commit failure does not report this stale exception again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return boolSuccess

    End Function

    ''' <summary>
    ''' Deletes only the POSGroup row matching typPOSGroup.ID. No other table is touched here, and
    ''' the delete has the same commit, rollback and report flow as the insert.
    ''' </summary>
    Public Shared Function DeletePOSGroup(ByVal typPOSGroup As cls_POSGroup, _
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim boolSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            ' Begin Transaction
            typConnection.dbcConnector.BeginTransaction()

            ' POSGroup
            sSQL = GetSQL_Delete_POSGroup(typPOSGroup, typConnection)
            boolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)


            ' Transaction
            If boolSuccess = True Then
                boolSuccess = typConnection.dbcConnector.CommitTransaction()
            End If
            If boolSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return boolSuccess

    End Function

#Region " SQL "

#Region " Insert "

    ''' <summary>
    ''' Builds the INSERT for Name and Description only. ID comes from the database identity, and
    ''' POSScreenID lives in POSGroupScreen, not in POSGroup.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSGroup(ByVal typPOSGroup As cls_POSGroup, _
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typPOSGroup
                sSQL = " INSERT INTO [POSGroup] "

                sSQL += " ( "
                sSQL += "  [Name] "
                sSQL += ", [Description] "
                sSQL += " ) "

                sSQL += " VALUES "
                sSQL += " ( "
                ' Str2SQL turns each value into a SQL literal; the leading space or comma
                ' separates the values.
                sSQL += " " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

#End Region

#Region " Update "

    ''' <summary>
    ''' Builds the UPDATE of Name and Description for the row with the group's ID. For example, ID
    ''' 12 ends the text with " WHERE  [ID]  = 12".
    ''' </summary>
    Public Shared Function GetSQL_Update_POSGroup(ByVal typPOSGroup As cls_POSGroup, _
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typPOSGroup
                sSQL = " UPDATE [POSGroup] "

                sSQL += " SET "
                sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' &= appends the numeric ID directly, with no quoting, because ID is numeric.
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Builds the DELETE for one ID. For example, ID 4 gives " DELETE [POSGroup]  WHERE  [ID] = 4".
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSGroup(ByVal typPOSGroup As cls_POSGroup, _
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typPOSGroup
                sSQL = " DELETE [POSGroup] "

                sSQL += " WHERE "
                sSQL += " [ID] = " & .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

#End Region

#Region " SELECT "


    ''' <summary>
    ''' Base SELECT shared by every read in this class. It gives the four columns the Populate
    ''' methods read, by name.
    ''' </summary>
    Public Shared Function GetSQL_POSGroup(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                           Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [PG].[ID] "
            sSQL += ", [PGS].[POSScreenID] "
            sSQL += ", [PG].[Name] "
            sSQL += ", [PG].[Description] "
            sSQL += " FROM [POSGroup] [PG] "
            ' The inner join means a group with no POSGroupScreen row is never returned. A group
            ' linked to several screens comes back as several rows.
            sSQL += " INNER JOIN [POSGroupScreen] [PGS] ON [PGS].[POSGroupID] = [PG].[ID] "
            ' The condition is appended as written. It must start with its own keyword, such as "
            ' WHERE ...", or with extra JOINs as in GetPOSGroupsForEmployee.
            sSQL += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
            ' An empty string tells the caller that building the SQL failed.
            sSQL = ""
        End Try

        Return sSQL

    End Function


#End Region

#End Region

#Region " Get "

    ''' <summary>
    ''' Convenience overload: ID 5 becomes the clause " WHERE [ID] = 5" for the string overload
    ''' below.
    ''' </summary>
    Public Shared Function GetPOSGroup(ByVal lPOSGroupID As Long, _
                                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_POSGroup

        Dim typPOSGroup As New cls_POSGroup

        Try
            typPOSGroup = GetPOSGroup(" WHERE [ID] = " & lPOSGroupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try


        Return typPOSGroup

    End Function

    ''' <summary>
    ''' Runs the base SELECT with the given clause and maps only the first row. If the clause
    ''' matches several rows or screens, the rest are ignored.
    ''' </summary>
    Public Shared Function GetPOSGroup(ByVal sSearchClause As String, _
                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_POSGroup

        Dim typPOSGroup As New cls_POSGroup

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            ' SQL
            sSQL = GetSQL_POSGroup(typConnection, sSearchClause)

            ' Dataset
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Dataset Data
            typPOSGroup = Populate_POSGroup(dtsDataset, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        ' Returns a default cls_POSGroup if nothing matched or an error was reported.
        Return typPOSGroup

    End Function

    ''' <summary>
    ''' Same as GetPOSGroup but maps every returned row into the list.
    ''' </summary>
    Public Shared Function GetPOSGroups(ByVal sSearchClause As String, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_POSGroup)

        Dim lstPOSGroup As New List(Of cls_POSGroup)

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            ' SQL
            sSQL = GetSQL_POSGroup(typConnection, sSearchClause)

            ' Dataset
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Dataset Data
            lstPOSGroup = Populate_POSGroups(dtsDataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return lstPOSGroup

    End Function


    ''' <summary>
    ''' Returns the groups on one POS screen that are available on this computer, for one employee.
    ''' The computer counts only if its terminal group machine entry is active and that terminal
    ''' group includes the screen.
    ''' </summary>
    Public Shared Function GetPOSGroupsForEmployee(ByVal lEmployeeID As Long, ByVal lPOSScreenID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_POSGroup)

        Dim lstPOSGroups As New List(Of cls_POSGroup)
        Try

            Dim sSQL As New StringBuilder
            sSQL.AppendLine(GetSQL_POSGroup(typConnection))
            sSQL.AppendLine("INNER JOIN POSScreen PS ON PS.ID = PGS.POSScreenID")
            sSQL.AppendLine("INNER JOIN POSTerminalGroupScreen PSTGS ON PS.ID = PSTGS.POSScreenID")
            sSQL.AppendLine("INNER JOIN POSTerminalGroupMachine PSTGM ON PSTGM.POSTerminalGroupID = PSTGS.POSTerminalGroupID")
            ' Links employee groups to POS groups through the same reference type that Populate
            ' resolves with clsParamVar: the Param row for POS_ATTRIBUTE_REFERENCE with NumField1
            ' equal to POS_GROUP.
            sSQL.AppendLine("INNER JOIN POSEmployeeGroupFunction PEGF ON PEGF.ReferenceID = PG.ID AND PEGF.ReferenceTypeID = (SELECT ID FROM Param WHERE Param = 'POS_ATTRIBUTE_REFERENCE' AND NumField1 = " & ePOSAttributeReference.POS_GROUP & ")")
            sSQL.AppendLine("INNER JOIN POSEmployeeGroup PEG ON PEG.ID = PEGF.POSEmployeeGroupID")
            ' LEFT JOIN keeps employee groups that have no members, which the not-logged-in case
            ' below needs.
            sSQL.AppendLine("LEFT JOIN POSEmployeeGroupEmployee PEGE ON PEGE.POSEmployeeGroupID = PEG.ID")
            ' Environment.MachineName ties the result to the computer running this code.
            sSQL.AppendLine("WHERE	PSTGM.MachineName = " & typConnection.dbcConnector.Str2SQL(Environment.MachineName.ToString))
            sSQL.AppendLine("AND PSTGM.Active = " & YesNoType.Yes)
            sSQL.AppendLine("AND PGS.POSScreenID = " & lPOSScreenID.ToString)

            ' An employee ID of 0 means nobody is logged in, so only groups from employee groups
            ' flagged NotLoggedInGroup are returned. Otherwise the employee must be a member of
            ' the employee group.
            If lEmployeeID = 0 Then
                sSQL.AppendLine("AND PEG.NotLoggedInGroup = " & YesNoType.Yes)
            Else
                sSQL.AppendLine("AND PEGE.EmployeeID = " & lEmployeeID)
            End If

            ' The joins can repeat a group row, for example when several terminal groups or
            ' employee groups match. GROUP BY over all four selected columns collapses those
            ' repeats to one row per group and screen.
            sSQL.AppendLine("GROUP BY [PG].[ID], [PGS].[POSScreenID], [PG].[Name], [PG].[Description]")
            lstPOSGroups = Populate_POSGroups(typConnection.dbcConnector.GetDataSet(sSQL.ToString), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return lstPOSGroups

    End Function


    ''' <summary>
    ''' Same query as the overload above, but for several screens at once through an IN list.
    ''' </summary>
    Public Shared Function GetPOSGroupsForEmployee(ByVal lEmployeeID As Long, ByVal lstPOSScreenIDs As List(Of Long), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_POSGroup)

        Dim lstPOSGroups As New List(Of cls_POSGroup)
        Try

            Dim sSQL As New StringBuilder
            ' Joins the IDs with ", ", so {3, 7} becomes "3, 7". On an empty list Aggregate
            ' throws, the Catch reports it, and an empty list is returned.
            Dim sPOSScreenIDs As String = lstPOSScreenIDs.Select(Function(x) x.ToString).Aggregate(Function(y, z) y & ", " & z)

            sSQL.AppendLine(GetSQL_POSGroup(typConnection))
            sSQL.AppendLine("INNER JOIN POSScreen PS ON PS.ID = PGS.POSScreenID")
            sSQL.AppendLine("INNER JOIN POSTerminalGroupScreen PSTGS ON PS.ID = PSTGS.POSScreenID")
            sSQL.AppendLine("INNER JOIN POSTerminalGroupMachine PSTGM ON PSTGM.POSTerminalGroupID = PSTGS.POSTerminalGroupID")
            sSQL.AppendLine("INNER JOIN POSEmployeeGroupFunction PEGF ON PEGF.ReferenceID = PG.ID AND PEGF.ReferenceTypeID = (SELECT ID FROM Param WHERE Param = 'POS_ATTRIBUTE_REFERENCE' AND NumField1 = " & ePOSAttributeReference.POS_GROUP & ")")
            sSQL.AppendLine("INNER JOIN POSEmployeeGroup PEG ON PEG.ID = PEGF.POSEmployeeGroupID")
            sSQL.AppendLine("LEFT JOIN POSEmployeeGroupEmployee PEGE ON PEGE.POSEmployeeGroupID = PEG.ID")
            sSQL.AppendLine("WHERE	PSTGM.MachineName = " & typConnection.dbcConnector.Str2SQL(Environment.MachineName.ToString))
            sSQL.AppendLine("AND PSTGM.Active = " & YesNoType.Yes)
            ' With the IDs above this adds "AND PGS.POSScreenID IN (3, 7)". Because the result is
            ' grouped per screen, a group on both screens comes back twice, once for each
            ' POSScreenID.
            sSQL.AppendLine("AND PGS.POSScreenID IN (" & sPOSScreenIDs & ")")

            If lEmployeeID = 0 Then
                sSQL.AppendLine("AND PEG.NotLoggedInGroup = " & YesNoType.Yes)
            Else
                sSQL.AppendLine("AND PEGE.EmployeeID = " & lEmployeeID)
            End If

            sSQL.AppendLine("GROUP BY [PG].[ID], [PGS].[POSScreenID], [PG].[Name], [PG].[Description]")
            lstPOSGroups = Populate_POSGroups(typConnection.dbcConnector.GetDataSet(sSQL.ToString), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return lstPOSGroups
    End Function


    ''' <summary>
    ''' Checks whether another group already uses the name sCode. lExceptID excludes the group being
    ''' edited. Its default of 0 compares against every group.
    ''' </summary>
    Public Shared Function IsExist_POSGroup(sCode As String, _
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                            Optional ByVal lExceptID As Long = 0) As Boolean

        IsExist_POSGroup = False

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim typTrueFalseError As TrueFalseErrorType

            ' SQL
            sSQL = GetSQL_POSGroup(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

            ' Dataset 
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Reuses DatasetIsEmpty: a non-empty result (False) means the name is taken.
            typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If Not typTrueFalseError = TrueFalseErrorType.[Error] Then
                If typTrueFalseError = TrueFalseErrorType.[False] Then
                    Return True
                Else
                    Return False
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                ' On a reported dataset error, False is returned, the same as when the name is
                ' free.
                Return False
            End If

        Catch ex As Exception
            ' After an exception the function ends with its initial value, False.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#End Region

End Class
