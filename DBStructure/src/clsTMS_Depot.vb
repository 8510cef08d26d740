' Converts between rows of the TMS_Depot table, with per-language text from TMS_Depot_ML, and
' cls_TMS_Depot objects, and builds the SQL text for selecting, inserting, updating and deleting
' depots. Reads go from GetTMS_Depot or GetTMS_DepotList through GetSQL_TMS_Depot and
' dbcConnector.GetDataSet into the Populate methods. GetTMS_Depot then loads branch, address,
' telephone and email details unless only the header is asked for. Saves open a transaction on the
' connector, save the address first, join the depot, email and telephone SQL into one batch run by
' ExecTransaction, and then commit or roll back. Errors go to chlHandler.Err_Handler, and the
' methods return an empty list, a new depot, a string or False instead of throwing.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports System.Web

''' <summary>
''' Every member except GetDetails is Shared and takes its connection context as a parameter, so the
''' class holds no state of its own; an instance is only needed to call GetDetails through
''' iGetDetails.
''' </summary>
Public Class clsTMS_Depot
	Implements iGetDetails

	''' <summary>
	''' Builds one cls_TMS_Depot for each row of the first table, without loading branch, address,
	''' telephone or email details. An Err or Empty result from DatasetIsEmpty returns an empty
	''' list. If a conversion throws partway through, the catch reports it and the depots added
	''' before the failing row are still returned.
	''' </summary>
	Public Shared Function Populate_TMS_DepotList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_Depot)
		Dim lstDepots As New List(Of cls_TMS_Depot)
		Dim eResult As TrueFalseErrorType
		Try
			' DatasetIsEmpty gives a three-way result: Err, Empty or Success. Only Success reads
			' rows, so Empty falls through and returns the empty list without reporting anything.
			eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If eResult = TrueFalseErrorType.Err Then
				typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Exit Try
			ElseIf eResult = TrueFalseErrorType.Success Then
				For Each row As DataRow In dtsDataset.Tables.Item(0).Rows
					Dim typDepot As New cls_TMS_Depot
					' Numeric columns are assigned straight from the Object value and rely on
					' implicit conversion, so a DBNull in any of them throws and ends the loop
					' through the catch.
					typDepot.ID = row("ID")
					' ToString turns a DBNull text column into an empty string rather than
					' throwing.
					typDepot.Code = row("Code").ToString
					typDepot.Name = row("Name").ToString
					typDepot.ContactPerson = row("ContactPerson").ToString
					typDepot.AddressID = row("AddressID")
					' The stored integer is cast to YesNoType; the SQL builders write it back with
					' CInt, so the two directions round-trip through the enum's numeric value.
					typDepot.Active = CType(row("Active"), YesNoType)
					typDepot.BranchID = row("BranchID")
					typDepot.Notes = row("Notes").ToString
					' LastUpdated is the only column checked for DBNull; when it is null the depot
					' keeps the default date that cls_TMS_Depot starts with.
					If Not IsDBNull(row("LastUpdated")) Then typDepot.LastUpdated = row("LastUpdated")
					typDepot.UserDef1 = row("UserDef1").ToString
					typDepot.UserDef2 = row("UserDef2").ToString
					typDepot.UserDef3 = row("UserDef3").ToString
					typDepot.UserDef4 = row("UserDef4").ToString
                    typDepot.RMWarehouseID = row("RMWarehouseID")
                    typDepot.TimeZoneID = row("TimeZoneID")
                    typDepot.VirtualDepot = CType(row("VirtualDepot"), YesNoType)
                    typDepot.ControllingDepotID = row("ControllingDepotID")
                    lstDepots.Add(typDepot)
                Next
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return lstDepots
    End Function

    ''' <summary>
    ''' Reads a single row, by default row 0, using the same column mapping as the list version but
    ''' with explicit CLng and CDate conversions. When the dataset is empty or in error, a freshly
    ''' constructed depot is returned, and callers such as IsExist_TMS_Depot test for that through
    ''' ID &gt; 0.
    ''' </summary>
    Public Shared Function Populate_TMS_Depot(ByVal dstDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Depot
        Dim typDepot As New cls_TMS_Depot
        Try
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

            If eResult = TrueFalseErrorType.Err Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            ElseIf eResult = TrueFalseErrorType.Success Then
                ' An lRow past the last row makes Rows() throw; the catch reports it and returns
                ' the partly filled depot.
                With dstDataset.Tables.Item(0).Rows(lRow)
                    typDepot.ID = .Item("ID")
                    typDepot.Code = .Item("Code").ToString
                    typDepot.Name = .Item("Name").ToString
                    typDepot.ContactPerson = .Item("ContactPerson").ToString
                    typDepot.AddressID = CLng(.Item("AddressID"))
                    typDepot.Active = CType(.Item("Active"), YesNoType)
                    typDepot.BranchID = CLng(.Item("BranchID"))
                    typDepot.Notes = .Item("Notes").ToString
                    If Not IsDBNull(.Item("LastUpdated")) Then typDepot.LastUpdated = CDate(.Item("LastUpdated"))
                    typDepot.UserDef1 = .Item("UserDef1").ToString
                    typDepot.UserDef2 = .Item("UserDef2").ToString
                    typDepot.UserDef3 = .Item("UserDef3").ToString
                    typDepot.UserDef4 = .Item("UserDef4").ToString
                    typDepot.RMWarehouseID = CLng(.Item("RMWarehouseID"))
                    typDepot.TimeZoneID = CLng(.Item("TimeZoneID"))
                    typDepot.VirtualDepot = CType(.Item("VirtualDepot"), YesNoType)
                    typDepot.ControllingDepotID = CLng(.Item("ControllingDepotID"))
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDepot
    End Function

    ''' <summary>
    ''' Builds a full UPDATE that writes every column, including the translatable text columns, into
    ''' the base table, keyed on ID. For example, ID 7 and Code "D1" gives " UPDATE [TMS_Depot]  SET
    ''' [Code] = " followed by Str2SQL("D1") and the other columns, ending with " WHERE  [ID]  = 7".
    ''' A blank Code is reported and returns "". UpdateTMS_Depot treats that empty string as a
    ''' failure.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_Depot
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Try
                End If

                sSQL = " UPDATE [TMS_Depot] "
                sSQL += " SET "
                ' Text values go through Str2SQL so that the connector produces the quoted
                ' literal; the numeric IDs on the following lines are appended unquoted.
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", [AddressID] = " & .AddressID
                sSQL += ", [Active] = " & CInt(.Active)
                sSQL += ", [BranchID] = " & .BranchID
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' Date2SQL formats the date for the connector's database, so the literal matches
                ' whatever engine dbcConnector targets.
                sSQL += ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL += ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", [RMWarehouseID] = " & .RMWarehouseID
                sSQL += ", [TimeZoneID] = " & .TimeZoneID
                sSQL += ", [VirtualDepot] = " & CInt(.VirtualDepot)
                sSQL += ", [ControllingDepotID] = " & .ControllingDepotID

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' On an exception the method returns a non-empty EXEC LogCriticalError statement
            ' instead of "", so a caller that batches the result runs the logging procedure in
            ' place of the update.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Variant of the update that leaves Code, Name, ContactPerson, Notes and UserDef1 to UserDef4
    ''' untouched in the base table and writes only IDs, flags and LastUpdated. UpdateTMS_Depot uses
    ''' it when editing in a non-default language, so the base-language text survives and the
    ''' translated text is written separately by clsDepot_ML. It still rejects a blank Code, even
    ''' though Code is not written.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Depot_NonML(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_Depot
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Try
                End If

                sSQL = " UPDATE [TMS_Depot] "
                sSQL += " SET "
                sSQL += " [AddressID] = " & .AddressID
                sSQL += ", [Active] = " & CInt(.Active)
                sSQL += ", [BranchID] = " & .BranchID
                sSQL += ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL += ", [RMWarehouseID] = " & .RMWarehouseID
                sSQL += ", [TimeZoneID] = " & .TimeZoneID
                sSQL += ", [VirtualDepot] = " & CInt(.VirtualDepot)
                sSQL += ", [ControllingDepotID] = " & .ControllingDepotID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for a new depot without ID, which the database assigns as an identity. The
    ''' column list and the VALUES list both hold the same 16 entries in the same order, so adding
    ''' or removing a field means editing both lists at the same position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_Depot
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Try
                End If

                sSQL = " INSERT INTO [TMS_Depot] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Name] "
                sSQL += ", [ContactPerson] "
                sSQL += ", [AddressID] "
                sSQL += ", [Active] "
                sSQL += ", [BranchID] "
                sSQL += ", [Notes] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [UserDef1] "
                sSQL += ", [UserDef2] "
                sSQL += ", [UserDef3] "
                sSQL += ", [UserDef4] "
                sSQL += ", [RMWarehouseID] "
                sSQL += ", [TimeZoneID] "
                sSQL += ", [VirtualDepot] "
                sSQL += ", [ControllingDepotID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", " & .AddressID
                sSQL += ", " & CInt(.Active)
                sSQL += ", " & .BranchID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", " & .RMWarehouseID
                sSQL += ", " & .TimeZoneID
                sSQL += ", " & CInt(.VirtualDepot)
                sSQL += ", " & .ControllingDepotID
                sSQL += " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Targets only the TMS_Depot row with the given ID; the statement itself does not touch
    ''' TMS_Depot_ML, emails, telephones or the address.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_Depot] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTMS_Depot.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the depot SELECT in a derived table aliased [TMS_Depot], so that sCondition can filter
    ''' or sort on the resolved column names such as Code and Name rather than on the joined tables.
    ''' Each translatable column is produced by clsCommonFunctions.GetSQL_MLField from the base and
    ''' ML tables for the current language.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Depot(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT * FROM ("
            sSQL += " SELECT "
            sSQL += "  [TMS_Depot].[ID] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TMS_Depot", "TMS_Depot_ML", "Code")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "TMS_Depot", "TMS_Depot_ML", "Name")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "ContactPerson", "TMS_Depot", "TMS_Depot_ML", "ContactPerson")
            sSQL += ", [AddressID] "
            sSQL += ", [Active] "
            sSQL += ", [BranchID] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "TMS_Depot", "TMS_Depot_ML", "Notes")
            sSQL += ", [LastUpdated] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "TMS_Depot", "TMS_Depot_ML", "UserDef1")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "TMS_Depot", "TMS_Depot_ML", "UserDef2")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "TMS_Depot", "TMS_Depot_ML", "UserDef3")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "TMS_Depot", "TMS_Depot_ML", "UserDef4")
            sSQL += ", [RMWarehouseID] "
            sSQL += ", [TimeZoneID] "
            sSQL += ", [VirtualDepot] "
            sSQL += ", [ControllingDepotID] "
            sSQL += " FROM [TMS_Depot] "
            sSQL += " LEFT JOIN [TMS_Depot_ML]"
            sSQL += " ON [TMS_Depot_ML].[DepotID] = [TMS_Depot].[ID]"
            ' On SQL Server the language filter sits in the LEFT JOIN condition, so every depot is
            ' kept and its ML columns are null when no translation exists. Other databases use a
            ' WHERE clause that keeps rows with no ML match or a match in the current language.
            If typConnection.dbcConnector.GetDatabaseType = "SQL Server" Then
                sSQL += " AND [TMS_Depot_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            Else
                sSQL += " WHERE [TMS_Depot_ML].[ID] IS NULL OR [TMS_Depot_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            End If

            sSQL += ") AS [TMS_Depot] "

            ' sCondition is appended verbatim after the alias, so it must carry its own leading
            ' keyword. For example, " WHERE [ID] = 5" gives "... ) AS [TMS_Depot]  WHERE [ID] =
            ' 5", and an empty string returns every depot.
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Reports whether another depot already uses sCode. When editing, pass the depot's own ID in
    ''' lExceptID so that it does not match itself; with the default of 0 the filter becomes [ID]
    ''' &lt;&gt; 0. The lookup goes through GetTMS_Depot with full details, so Code is compared
    ''' against the language-resolved value in the derived table.
    ''' </summary>
    Public Shared Function IsExist_TMS_Depot(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False
        Try
            Dim typExisting As cls_TMS_Depot = GetTMS_Depot(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection)
            ' Only a matched row gives a positive ID; no match leaves the freshly constructed
            ' depot from GetTMS_Depot.
            If typExisting.ID > 0 Then
                bIsExist = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsExist
    End Function

    ''' <summary>
    ''' Saves an existing depot in one transaction: the address first, then a batch holding the
    ''' email SQL, the telephone SQL and the depot UPDATE, then the translated text when editing in
    ''' a non-default language, and finally a commit. Any failed step skips the later ones and ends
    ''' in a rollback, and the connector's last error is reported.
    ''' </summary>
    Public Shared Function UpdateTMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The transaction is opened before the address save; the commit or rollback at the end
            ' of the method closes it.
            typConnection.dbcConnector.BeginTransaction()

            'Save the address
            typTMS_Depot.AddressID = clsAddress.SaveAddress(typTMS_Depot.Address, typConnection)
            ' An AddressID of -1 or less from SaveAddress counts as a failed address save; bResult
            ' then stays False and the method goes straight to the rollback branch.
            If typTMS_Depot.AddressID > -1 Then
                bResult = True
            End If

            If bResult Then
                ' For an existing depot, ID is non-zero, so SaveEmails and SaveTelephoneNumbers
                ' keep the child IDs and stamp each child with the depot's real ID.
                sSQL &= SaveEmails(typTMS_Depot, typConnection) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typTMS_Depot, typConnection) & vbNewLine

                'Save tmd_Depot
                Dim sDepotSQL As String = ""
                ' The full update is used when multilingual text is display-only or when the
                ' current language is the default one; otherwise the NonML update keeps the base
                ' text and the translation is saved further down.
                If sysInfo.MultiLingualDisplayOnly = True Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                    sDepotSQL = GetSQL_Update_TMS_Depot(typTMS_Depot, typConnection)
                Else
                    sDepotSQL = GetSQL_Update_TMS_Depot_NonML(typTMS_Depot, typConnection)
                End If
                ' If the depot SQL is empty because of a blank Code, the check that follows sets
                ' bResult to False without running the batch, and the method rolls back.
                sSQL &= sDepotSQL

                'Execute the SQLs
                bResult = sDepotSQL <> "" AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'update the translated record
            If bResult = True AndAlso (sysInfo.MultiLingualDisplayOnly = False And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then

                ' This condition is the exact complement of the one that chose the full update.
                ' The translated text is therefore written only when the base text columns were
                ' skipped, and it runs after the batch and before the commit.
                bResult = clsDepot_ML.Update_TMS_Depot_ML(typTMS_Depot, typConnection)
            End If

            ' Commit is attempted only after every earlier step succeeded; a failed commit also
            ' falls into the rollback branch.
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If bResult Then
                Return True
            Else
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Shared Function InsertTMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Resetting ID to 0 makes SaveEmails and SaveTelephoneNumbers zero every child ID, so
            ' the children are saved as new rows that reference @DepotID.
            typTMS_Depot.ID = Nothing
            typConnection.dbcConnector.BeginTransaction()

            'Save the address
            typTMS_Depot.AddressID = clsAddress.SaveAddress(typTMS_Depot.Address, typConnection)
            If typTMS_Depot.AddressID > -1 Then
                bResult = True
            End If

            If bResult Then
                ' The batch must declare @DepotID and set it right after the INSERT, and before
                ' the email and telephone SQL that refer to it. Moving the SET or the child SQL
                ' earlier would leave those references without the new depot's identity.
                sSQL = "DECLARE @DepotID as BigInt " & vbNewLine
                Dim sInsertSQL As String = GetSQL_Insert_TMS_Depot(typTMS_Depot, typConnection)
                sSQL &= sInsertSQL
                ' @@IDENTITY is SQL Server's last identity value generated in the session, which
                ' here is the depot row inserted by the statement just before it.
                sSQL &= "SET @DepotID = @@IDENTITY " & vbNewLine
                sSQL &= SaveEmails(typTMS_Depot, typConnection) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typTMS_Depot, typConnection) & vbNewLine

                'Execute the SQLs
                bResult = sInsertSQL <> "" AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If bResult Then
                Return True
            Else
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Shared Function SaveEmails(ByVal typDepot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            For lCount As Integer = 0 To typDepot.Email.Length - 1
                With typDepot.Email(lCount)
                    .ReferenceType = ReferenceType.DepotID
                    .ReferenceID = typDepot.ID
                    ' _SQL_ReferenceID names the batch variable declared by InsertTMS_Depot, so
                    ' the email SQL can point at a depot ID that does not exist until the batch
                    ' runs.
                    .[_SQL_ReferenceID] = "@DepotID"
                    If typDepot.ID = 0 Then
                        .ID = 0
                    End If
                End With
                sSQL += clsEmail.GetSQL_SaveEmail(typDepot.Email(lCount), typConnection)
            Next
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function SaveTelephoneNumbers(ByVal typDepot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            For lCount As Integer = 0 To typDepot.Telephone.Length - 1
                With typDepot.Telephone(lCount)
                    .ReferenceType = ReferenceType.DepotID
                    .ReferenceID = typDepot.ID
                    .[_SQL_ReferenceID] = "@DepotID"
                    If typDepot.ID = 0 Then
                        .ID = 0
                    End If
                End With
                sSQL += clsTelephone.GetSQL_SaveTelephone(typDepot.Telephone(lCount), typConnection)
            Next
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Lists the depots matching sSearchClause, which is appended after the derived-table alias in
    ''' GetSQL_TMS_Depot. Only header fields are filled; branch, address, telephones and emails are
    ''' not loaded.
    ''' </summary>
    Public Shared Function GetTMS_DepotList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_Depot)
        Dim lstResults As New List(Of cls_TMS_Depot)
        Try
            Dim sSQL As String = GetSQL_TMS_Depot(sSearchClause, typConnection)
            lstResults = Populate_TMS_DepotList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstResults
    End Function

    ''' <summary>
    ''' Loads a depot by ID by turning it into a WHERE clause for the search-clause overload below,
    ''' so it loads the same details.
    ''' </summary>
    Public Shared Function GetTMS_Depot(ByVal lDepotID As Long, ByVal typConnection As IConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_TMS_Depot
        Dim typDepot As New cls_TMS_Depot
        Try
            typDepot = GetTMS_Depot(" WHERE [ID] = " & lDepotID, typConnection, bHeaderOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDepot
    End Function

    ''' <summary>
    ''' Loads the first depot matching sSearchClause; if several rows match, only row 0 is used.
    ''' Unless bHeaderOnly is set, it then fills the branch code and name, the address, the
    ''' telephones and the emails, with one extra lookup for each. No match returns a freshly
    ''' constructed depot.
    ''' </summary>
    Public Shared Function GetTMS_Depot(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_TMS_Depot
        Dim typDepot As New cls_TMS_Depot
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            sSQL = GetSQL_TMS_Depot(sSearchClause, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eResult = TrueFalseErrorType.Err Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            ElseIf eResult = TrueFalseErrorType.Success Then
                typDepot = Populate_TMS_Depot(dtsDataset, typConnection)
                With typDepot
                    If Not bHeaderOnly Then
                        Dim typBranch As cls_Branch = clsBranch.GetBranch(typDepot.BranchID, typConnection)
                        ._BranchCode = typBranch.Code
                        ._BranchName = typBranch.Name
                        ' The depot's Address object is passed to clsAddress.GetAddress to be
                        ' filled from AddressID.
                        clsAddress.GetAddress(typConnection, .AddressID, .[Address])
                        .Telephone = clsTelephone.Populate_Telephone(typConnection, ReferenceType.DepotID, .ID)
                        .Email = clsEmail.Populate_Email(typConnection, ReferenceType.DepotID, .ID)
                    End If
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDepot
    End Function
    ''' <summary>
    ''' Returns up to two rows: the depot set directly on the pickup/delivery area, and the area's
    ''' default depot from PickupDeliveryAreaDepot, joined with UNION ALL. Each branch takes TOP 1,
    ''' and GetDepotIDFromPickupDeliveryArea reads only the first row returned. It selects D.* from
    ''' the base table, so the text columns are not language-resolved.
    ''' </summary>
    Public Shared Function GetSQL_DepotFromPickupDeliveryArea(ByVal lPickupDeliveryAreaID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT TOP 1 D.* "
            sSQL += " FROM "
            sSQL += "   [PickupDeliveryArea] AS [A] "
            sSQL += "   INNER JOIN [TMS_Depot] AS [D] ON [A].[DepotID] = [D].[ID] "
            sSQL += " WHERE "
            sSQL += "   [A].[ID] = " & lPickupDeliveryAreaID
            sSQL += " UNION ALL "
            sSQL += " SELECT TOP 1 D.* "
            sSQL += " FROM "
            sSQL += "   [PickupDeliveryAreaDepot] AS [A] "
            sSQL += "   INNER JOIN [TMS_Depot] AS [D] ON [A].[DepotID] = [D].[ID] "
            sSQL += " WHERE "
            sSQL += "   [A].[PickupDeliveryAreaID] = " & lPickupDeliveryAreaID & " AND [A].[IsDefault] = 1"
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the ID of the first depot row produced by GetSQL_DepotFromPickupDeliveryArea. It
    ''' returns 0 when the area has neither a direct nor a default depot, or when the query fails.
    ''' </summary>
    Public Shared Function GetDepotIDFromPickupDeliveryArea(ByVal lPickupDeliveryAreaID As Long, ByVal typConnection As IConnectionVars) As Long
        Dim lResult As Long = 0
        Try
            Dim typDefaultDepot As New cls_TMS_Depot
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            sSQL = GetSQL_DepotFromPickupDeliveryArea(lPickupDeliveryAreaID, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eResult = TrueFalseErrorType.Err Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            ElseIf eResult = TrueFalseErrorType.Success Then
                ' Populate_TMS_Depot maps the columns by name, and D.* supplies them straight from
                ' TMS_Depot, so the full mapping must succeed even though only ID is used.
                Dim typDepot As cls_TMS_Depot = Populate_TMS_Depot(dtsDataset, typConnection)
                lResult = typDepot.ID
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Looks up one depot by ID, Code or Name and fills the ByRef ID, code and description. It
    ''' returns True only when exactly one row matches. A connection context is built locally from
    ''' chlHandler because this entry point receives no IConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dsDataset As DataSet
            Dim clsMangeParameters As New ManageParameters.clsManageParameters
            clsMangeParameters.CentralHandler = chlHandler
            Dim typConnection As IConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, clsMangeParameters)

            ' Searches by code or name select TOP 2 from a derived table, which is enough to tell
            ' a unique match (one row) from an ambiguous one (two rows) without reading every
            ' match.
            If eSearch <> eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [TMS_Depot].[ID] "
            sSQL &= ", " & typConnection.dbcConnector.GetSQL_MLField("Code", "TMS_Depot", "TMS_Depot_ML", "Code")
            sSQL &= ", " & typConnection.dbcConnector.GetSQL_MLField("Name", "TMS_Depot", "TMS_Depot_ML", "Name")

            sSQL &= " FROM [TMS_Depot] "
            sSQL &= " LEFT JOIN [TMS_Depot_ML] "
            sSQL &= " ON [TMS_Depot_ML].[DepotID] = [TMS_Depot].[ID]"
            ' The language filter is always in the join condition here, so depots without a
            ' translation are still found, with their ML values resolved for the current language.
            sSQL &= " AND [TMS_Depot_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [TMS_Depot].[ID] = " & lID
            Else
                ' Only code and name searches are limited to active depots; a lookup by ID also
                ' returns an inactive depot.
                sSQL &= " WHERE TMS_Depot.Active = " & YesNoType.Yes
                sSQL &= " ) As [TMS_Depot] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " Code = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL &= " Name = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select
            End If

            dsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.Empty
                    Return False
                Case TrueFalseErrorType.Success
                    ' Two rows mean the code or name is ambiguous, so the method returns False and
                    ' leaves the ByRef arguments unchanged.
                    If dsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' The ByRef arguments are overwritten with the stored values, so a code
                        ' search also returns the depot's name and ID.
                        sCode = dsDataset.Tables(0).Rows(0).Item("Code")
                        sDescription = dsDataset.Tables(0).Rows(0).Item("Name")
                        lID = dsDataset.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the IDs of depots whose ControllingDepotID equals lSourceDepotID, one level deep
    ''' only. It returns Nothing for a source ID of 0, and an empty list when no depot matches or
    ''' the query fails, so callers must handle both.
    ''' </summary>
    Public Shared Function GetDepotsControlledByList(ByVal lSourceDepotID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)

        Dim lstDepots As New List(Of Long)

        Try
            If lSourceDepotID = 0 Then Return Nothing

            Dim sSQL As String = String.Format("SELECT ID FROM TMS_Depot WHERE ControllingDepotID = {0}", lSourceDepotID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eResult = TrueFalseErrorType.Err Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf eResult = TrueFalseErrorType.Success Then
                For Each row As DataRow In dtsDataset.Tables.Item(0).Rows
                    ' Each ID is converted implicitly from the row's Object value to Long as it is
                    ' added.
                    lstDepots.Add(row("ID"))
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstDepots

    End Function

End Class
