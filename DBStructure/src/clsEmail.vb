' Builds the SQL text that saves, deletes and reads rows of the [Email] table, and turns the rows
' it reads into cls_Email objects. Writes go through GetSQL_SaveEmail, which chooses insert,
' update or delete from the object's ID and _IsDeleted flag and returns a statement for the caller
' to run. Every read goes through GetEmail_Dataset, which adds a parameterised owner filter to
' GetSQL_Email, and then through GetEmailList, which maps each row with the row-level
' Populate_Email. The public getters differ only in the type filter, the default-only flag and
' whether they keep just the first row. GetSQL_Email sorts default addresses first, so that first
' row is the owner's default whenever a default matches.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' E-mail addresses of any record ([Email]: ReferenceType + ReferenceID name the owner, EmailTypeID
''' the EMAIL_TYPE parameter, IsDefault the owner's default address), as clsTelephone does for
''' telephone numbers.
''' </summary>
Public Class clsEmail

	''' <summary>
	''' Builds an UPDATE that rewrites every column of the row named by ID. Text values pass through
	''' Str2SQL. The other values are concatenated as they stand, with ReferenceType written as its
	''' integer.
	''' </summary>
	Public Shared Function GetSQL_Update_Email(typEmail As cls_Email, typConnection As IConnectionVars) As String
		Dim strSQLQuery As String = ""
		Try
			With typEmail
				strSQLQuery = " UPDATE [Email] "
				strSQLQuery += " SET "
				strSQLQuery += " [EmailTypeID] = " & .EmailTypeID & ", "
				strSQLQuery += " [ReferenceID] = " & .ReferenceID & ", "
				strSQLQuery += " [ReferenceType] = " & CInt(.ReferenceType) & ", "
				strSQLQuery += " [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress) & ", "
				strSQLQuery += " [IsDefault] = " & .IsDefault & ", "
				strSQLQuery += " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & " "
				strSQLQuery += " WHERE [ID] = " & CStr(.ID)
			End With
		Catch exError As Exception
			' On any exception the caller gets an EXEC of LogCriticalError naming this method in
			' place of the statement, and the error goes to Err_Handler. A batch built from this
			' text therefore still holds one statement for the failed item.
			strSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return strSQLQuery
	End Function

	''' <summary>
	''' Builds a single-row INSERT. The object's ID is not written, so the new row's key comes from
	''' the table.
	''' </summary>
	Public Shared Function GetSQL_Insert_Email(typEmail As cls_Email, typConnection As IConnectionVars) As String
		Dim strSQLQuery As String = ""
		Try
			With typEmail
				strSQLQuery = " INSERT INTO [Email] "
				strSQLQuery += " ( [EmailTypeID], [ReferenceID], [ReferenceType], [EmailAddress], [IsDefault], [Description] ) "
				strSQLQuery += " VALUES "
				strSQLQuery += " ( "
				strSQLQuery += "  " & .EmailTypeID
				' Without a ReferenceID yet, _SQL_ReferenceID holds the SQL that yields the new
				' owner's key (as in clsTelephone).
				If .ReferenceID > 0 Then
					strSQLQuery += ", " & .ReferenceID
				Else
					strSQLQuery += ", " & ._SQL_ReferenceID
				End If
				strSQLQuery += ", " & CInt(.ReferenceType)
				strSQLQuery += ", " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
				strSQLQuery += ", " & .IsDefault
				strSQLQuery += ", " & typConnection.dbcConnector.Str2SQL(.Description)
				strSQLQuery += " ) "
			End With
		Catch exError As Exception
			' This uses the same fallback as the update: an EXEC of LogCriticalError naming this
			' method replaces the half-built INSERT.
			strSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return strSQLQuery
	End Function

	''' <summary>
	''' Deletes by ID alone. GetSQL_SaveEmail calls this only when ID &gt; 0.
	''' </summary>
	Public Shared Function GetSQL_Delete_Email(typEmail As cls_Email, typConnection As IConnectionVars) As String
		Return " DELETE [Email] WHERE [ID] = " & typEmail.ID
	End Function

	''' <summary>Insert, update or delete (_IsDeleted) of one address; "" for a new one deleted.</summary>
	Public Shared Function GetSQL_SaveEmail(typEmail As cls_Email, typConnection As IConnectionVars) As String
		Dim strSQLQuery As String = ""
		With typEmail
			' Deleted with ID > 0 gives DELETE, and deleted with ID 0 or less gives no statement.
			' Not deleted with ID > 0 gives UPDATE, and otherwise INSERT.
			If ._IsDeleted Then
				If .ID > 0 Then strSQLQuery = GetSQL_Delete_Email(typEmail, typConnection)
			ElseIf .ID > 0 Then
				strSQLQuery = GetSQL_Update_Email(typEmail, typConnection)
			Else
				strSQLQuery = GetSQL_Insert_Email(typEmail, typConnection)
			End If
		End With
		' Every result ends in a newline so that several results can be concatenated into one
		' batch. A new address that is marked deleted therefore yields only the newline.
		Return strSQLQuery & vbNewLine
	End Function

	''' <summary>The addresses with their type's code; sCondition must be empty or begin with WHERE.</summary>
	Public Shared Function GetSQL_Email(typConnection As IConnectionVars, Optional sCondition As String = "") As String
		Dim strSQLQuery As String = ""
		' The select is wrapped in a derived table aliased Email. This lets sCondition and the
		' ORDER BY use bare names such as [ID] and [Description], which would otherwise clash with
		' the same columns of [Param].
		strSQLQuery += "SELECT * FROM ("
		strSQLQuery += " SELECT [Email].[ID], [EmailTypeID], [Param].[Code] AS [EmailTypeCode], [ReferenceID], [ReferenceType], [EmailAddress], [IsDefault], [Email].[Description] "
		strSQLQuery += " FROM [Email] "
		' The LEFT JOIN keeps addresses whose EmailTypeID has no [Param] row; their EmailTypeCode
		' is then null.
		strSQLQuery += " LEFT JOIN [Param] ON [Param].[ID] = [Email].[EmailTypeID] "
		strSQLQuery += " ) AS Email "
		strSQLQuery += sCondition
		' Defaults come first, then lowest ID. Rows (ID 5, IsDefault 0), (ID 7, IsDefault 1) and
		' (ID 3, IsDefault 0) come back as 7, 3, 5, so GetEmail with type 0 takes ID 7.
		strSQLQuery += " ORDER BY [IsDefault] DESC, [ID] "
		Return strSQLQuery
	End Function

	''' <summary>
	''' Maps row lRow of the view to a cls_Email. EmailTypeID and IsDefault keep the object's own
	''' values when the column is null. EmailTypeCode is read only when the view has that column, as
	''' views built from GetSQL_Email do. On an exception the error is reported and the partly
	''' filled object is still returned.
	''' </summary>
	Public Shared Function Populate_Email(typConnection As IConnectionVars, dtvLines As DataView, Optional lRow As Long = 0) As cls_Email
		Dim typEmail As New cls_Email
		Try
			With dtvLines(CInt(lRow))
				typEmail.ID = CLng(.Item("ID"))
				If Not IsDBNull(.Item("EmailTypeID")) Then typEmail.EmailTypeID = CLng(.Item("EmailTypeID"))
				typEmail.ReferenceID = CLng(.Item("ReferenceID"))
				typEmail.ReferenceType = CType(CInt(.Item("ReferenceType")), ReferenceType)
				typEmail.EmailAddress = .Item("EmailAddress").ToString
				If Not IsDBNull(.Item("IsDefault")) Then typEmail.IsDefault = CInt(.Item("IsDefault"))
				typEmail.Description = .Item("Description").ToString
				If dtvLines.Table.Columns.Contains("EmailTypeCode") Then typEmail._EmailTypeCode = .Item("EmailTypeCode").ToString
			End With
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return typEmail
	End Function

	''' <summary>Every address of the record.</summary>
	Public Shared Function Populate_Email(typConnection As IConnectionVars, eReferenceType As ReferenceType, lReferenceID As Long) As cls_Email()
		Return GetEmailList(typConnection, eReferenceType, lReferenceID, 0, False).ToArray
	End Function

	''' <summary>The addresses of the record, of one type (lEmailTypeID > 0) and/or the default ones only.</summary>
	Private Shared Function GetEmailList(typConnection As IConnectionVars, eReferenceType As ReferenceType, lReferenceID As Long, lEmailTypeID As Long, bDefaultOnly As Boolean) As List(Of cls_Email)
		Dim lstEmail As New List(Of cls_Email)
		Try
			Dim dtsData As DataSet = GetEmail_Dataset(eReferenceType, lReferenceID, typConnection, lEmailTypeID, bDefaultOnly)
			' Only a non-empty result is mapped. An empty result and an error both give an empty
			' list; GetEmail_Dataset has already reported the error.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType._False Then
				Dim dtvLines As New DataView(dtsData.Tables(0))
				For iRow As Integer = 0 To dtvLines.Count - 1
					lstEmail.Add(Populate_Email(typConnection, dtvLines, iRow))
				Next
			End If
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return lstEmail
	End Function

	''' <summary>The record's addresses (of the type, when lEmailTypeID > 0) as a dataset.</summary>
	Public Shared Function GetEmail_Dataset(eReferenceType As ReferenceType, lReferenceID As Long, typConnection As IConnectionVars, Optional lEmailTypeID As Long = 0, Optional bDefaultOnly As Boolean = False) As DataSet
		Dim dtsData As DataSet = Nothing
		Try
			' The owner and type filters are bound as parameters. @EmailTypeID is always passed,
			' even when it is 0 and the condition does not use it.
			Dim sCondition As String = " WHERE [ReferenceID] = @ReferenceID AND [ReferenceType] = @ReferenceType"
			If lEmailTypeID > 0 Then sCondition &= " AND [EmailTypeID] = @EmailTypeID"
			If bDefaultOnly Then sCondition &= " AND [IsDefault] = 1 "
			dtsData = typConnection.dbcConnector.GetDataSet(GetSQL_Email(typConnection, sCondition), "Table", New Hashtable From {{"@ReferenceID", lReferenceID}, {"@ReferenceType", CInt(eReferenceType)}, {"@EmailTypeID", lEmailTypeID}})
			' A query error is reported here and the dataset is still returned, so callers see the
			' error again through DatasetIsEmpty.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType._Error Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
			End If
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError)
		End Try
		Return dtsData
	End Function

	Public Shared Function GetEmail_Default_Dataset(eReferenceType As ReferenceType, lReferenceID As Long, typConnection As IConnectionVars) As DataSet
		Return GetEmail_Dataset(eReferenceType, lReferenceID, typConnection, 0, True)
	End Function

	''' <summary>The record's addresses of the type; every address when lEmailTypeID is 0.</summary>
	Public Shared Function GetEmails(eReferenceType As ReferenceType, lReferenceID As Long, typConnection As IConnectionVars, Optional lEmailTypeID As Long = 0) As List(Of cls_Email)
		Return GetEmailList(typConnection, eReferenceType, lReferenceID, lEmailTypeID, False)
	End Function

	''' <summary>The first address of the type, or an empty cls_Email.</summary>
	Public Shared Function GetEmail(eReferenceType As ReferenceType, lReferenceID As Long, lEmailTypeID As Long, typConnection As IConnectionVars) As cls_Email
		Dim lstEmail As List(Of cls_Email) = GetEmailList(typConnection, eReferenceType, lReferenceID, lEmailTypeID, False)
		' With lEmailTypeID 0 no type filter applies, so this returns the first address of any
		' type, which is the default when one exists. A new cls_Email rather than Nothing comes
		' back when no address is found.
		If lstEmail.Count > 0 Then Return lstEmail(0)
		Return New cls_Email
	End Function

	Public Shared Function GetDefaultEmails(eReferenceType As ReferenceType, lReferenceID As Long, typConnection As IConnectionVars) As List(Of cls_Email)
		Return GetEmailList(typConnection, eReferenceType, lReferenceID, 0, True)
	End Function

	''' <summary>The record's default address, or an empty cls_Email.</summary>
	Public Shared Function GetDefaultEmail(eReferenceType As ReferenceType, lReferenceID As Long, typConnection As IConnectionVars) As cls_Email
		Dim lstEmail As List(Of cls_Email) = GetDefaultEmails(eReferenceType, lReferenceID, typConnection)
		If lstEmail.Count > 0 Then Return lstEmail(0)
		Return New cls_Email
	End Function

	''' <summary>The record's addresses of the receiver type.</summary>
	Public Shared Function GetReceiverEmail(eReferenceType As ReferenceType, lReferenceID As Long, lEmailTypeID As Long, typConnection As IConnectionVars) As List(Of cls_Email)
		' Unlike GetEmails, a type of 0 or less gives no addresses instead of all of them.
		If lEmailTypeID <= 0 Then Return New List(Of cls_Email)
		Return GetEmailList(typConnection, eReferenceType, lReferenceID, lEmailTypeID, False)
	End Function

	''' <summary>The record's addresses of the receiver type; its default ones when it has none of that type.</summary>
	Public Shared Function GetReceiverEmailByTypeOrDefault(eReferenceType As ReferenceType, lReferenceID As Long, lEmailTypeID As Long, typConnection As IConnectionVars) As List(Of cls_Email)
		Dim lstEmail As List(Of cls_Email) = GetReceiverEmail(eReferenceType, lReferenceID, lEmailTypeID, typConnection)
		' The fallback also applies when lEmailTypeID is 0 or less, because GetReceiverEmail then
		' returns an empty list.
		If lstEmail.Count = 0 Then lstEmail = GetDefaultEmails(eReferenceType, lReferenceID, typConnection)
		Return lstEmail
	End Function

End Class
