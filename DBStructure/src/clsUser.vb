' Reads rows of the [User] table into cls_User entities for lookups by ID, user name, name or
' address, and for a lookup text box through iGetDetails. GetSQL_User builds the shared column
' list and appends a caller's clause, and Populate_User copies one row of the resulting dataset
' onto a fresh entity, using NzLong so null numbers become 0. The GetUser overloads and the
' single-field helpers all end in that pair and give an empty entity when nothing matches.
' LoadUserDetail and GetDetails build parameterised WHERE clauses and report found, not found and
' error separately.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Read access to the users ([User]) for the business layer: who entered, approved or is
''' assigned to a document, with their name, e-mail and driver. Users are maintained by the
''' security screens.
''' </summary>
Public Class clsUser
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' sCondition is appended as it is after FROM, so it must carry its own WHERE keyword, and any
    ''' parameters it names must be passed to GetDataSet by the caller. An empty condition selects
    ''' every user.
    ''' </summary>
    Public Shared Function GetSQL_User(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        sSQL = " SELECT [ID], [Username], [Name], [Password], [Address], [City], [State], [PostCode], [CountryID], [Phone1], [Phone2], [MobilePhone], [Fax], [Email], [Website], [Notes], [Active] "
        sSQL &= ", [CreatedDateTime], [LastUpdatedDateTime], [DefaultWarehouseID], [DefaultBranchID], [DefaultDepotID], [AuthorisationCode], [AuthorisationLevelID], [PDAUserFlag], [SecurityLevelID] "
        sSQL &= ", [DefaultLanguageID], [DefaultWorkCentreID], [DriverID], [PasswordHash], [RestrictWarehouses] "
        sSQL &= " FROM [User] "
        If sCondition <> "" Then sSQL &= " " & sCondition
        Return sSQL
    End Function

    ''' <summary>
    ''' Nothing or DBNull gives 0. Otherwise Val reads the leading number of the text, so "12abc"
    ''' gives 12 and text with no number gives 0 instead of throwing.
    ''' </summary>
    Private Shared Function NzLong(ByVal oValue As Object) As Long
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CLng(Val(oValue.ToString))
    End Function

    ''' <summary>A new cls_User in every case; past the last row (or on no rows) it keeps its initial values.</summary>
    Public Shared Function Populate_User(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_User
        Dim typUser As New cls_User
        Try
            ' No case handles _True (no rows), so the entity keeps its initial values. _Error is
            ' reported but still returns that empty entity.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' An lRow past the end leaves the entity empty instead of throwing. For
                    ' example, lRow 2 with two rows exits here.
                    If lRow >= dtsDataset.Tables(0).Rows.Count Then Exit Select
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typUser.ID = NzLong(.Item("ID"))
                        typUser.Username = .Item("Username").ToString
                        typUser.Name = .Item("Name").ToString
                        typUser.Password = .Item("Password").ToString
                        typUser.Address = .Item("Address").ToString
                        typUser.City = .Item("City").ToString
                        typUser.State = .Item("State").ToString
                        typUser.PostCode = .Item("PostCode").ToString
                        typUser.CountryID = CInt(NzLong(.Item("CountryID")))
                        typUser.Phone1 = .Item("Phone1").ToString
                        typUser.Phone2 = .Item("Phone2").ToString
                        typUser.MobilePhone = .Item("MobilePhone").ToString
                        typUser.Fax = .Item("Fax").ToString
                        typUser.Email = .Item("Email").ToString
                        typUser.Website = .Item("Website").ToString
                        typUser.Notes = .Item("Notes").ToString
                        ' The stored number is cast to YesNoType without checking that it is a
                        ' defined member, and a null becomes 0.
                        typUser.Active = CType(CInt(NzLong(.Item("Active"))), YesNoType)
                        ' A null date leaves the entity's initial date in place rather than
                        ' failing in CDate.
                        If Not IsDBNull(.Item("CreatedDateTime")) Then typUser.CreatedDateTime = CDate(.Item("CreatedDateTime"))
                        If Not IsDBNull(.Item("LastUpdatedDateTime")) Then typUser.LastUpdatedDateTime = CDate(.Item("LastUpdatedDateTime"))
                        typUser.DefaultWarehouseID = NzLong(.Item("DefaultWarehouseID"))
                        typUser.DefaultBranchID = NzLong(.Item("DefaultBranchID"))
                        typUser.DefaultDepotID = NzLong(.Item("DefaultDepotID"))
                        typUser.AuthorisationCode = .Item("AuthorisationCode").ToString
                        typUser.AuthorisationLevelID = NzLong(.Item("AuthorisationLevelID"))
                        typUser.PDAUserFlag = CType(CInt(NzLong(.Item("PDAUserFlag"))), YesNoType)
                        typUser.SecurityLevelID = NzLong(.Item("SecurityLevelID"))
                        typUser.DefaultLanguageID = NzLong(.Item("DefaultLanguageID"))
                        typUser.DefaultWorkCentreID = NzLong(.Item("DefaultWorkCentreID"))
                        typUser.DriverID = NzLong(.Item("DriverID"))
                        typUser.PasswordHash = .Item("PasswordHash").ToString
                        typUser.RestrictWarehouses = CType(CInt(NzLong(.Item("RestrictWarehouses"))), YesNoType)
                        ' Holds the user name as read, apart from Username, so the loaded value is
                        ' still at hand after Username is edited.
                        typUser._OrigUsername = typUser.Username
                    End With
            End Select
        Catch ex As Exception
            ' An exception partway through the mapping still returns the entity, filled only up to
            ' the failing column.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typUser
    End Function

    ''' <summary>The first user sSearchClause (a WHERE clause) finds; an empty cls_User when none.</summary>
    Public Shared Function GetUser(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_User
        ' Only row 0 is read, even when the clause matches several users. The order of the rows
        ' then decides which user is returned.
        Return Populate_User(typConnection.dbcConnector.GetDataSet(GetSQL_User(typConnection, sSearchClause), "Table", htParameters), typConnection, 0)
    End Function

    Public Shared Function GetUser(ByVal lUserID As Long, ByVal typConnection As IConnectionVars) As cls_User
        Return GetUser(" WHERE [ID] = @ID", typConnection, New Hashtable From {{"@ID", lUserID}})
    End Function

    ''' <summary>
    ''' Each of these helpers runs a full user query. For an unknown ID the result is the empty
    ''' entity's value for that field.
    ''' </summary>
    Public Shared Function GetUserUName(ByVal lUserID As Long, ByVal typConnection As IConnectionVars) As String
        Return GetUser(lUserID, typConnection).Username
    End Function

    Public Shared Function GetUserEmail(ByVal lUserID As Long, ByVal typConnection As IConnectionVars) As String
        Return GetUser(lUserID, typConnection).Email
    End Function

    Public Shared Function GetUserDriverID(ByVal lUserID As Long, ByVal typConnection As IConnectionVars) As Long
        Return GetUser(lUserID, typConnection).DriverID
    End Function

    ''' <summary>
    ''' Loads the user that searchOption names (by ID, user name, name or address) into typUser:
    ''' TrueValue when found, FalseValue when not, Error on a failed query.
    ''' </summary>
    Public Shared Function LoadUserDetail(ByRef typUser As cls_User, ByVal searchOption As cls_SearchUser_OptionTypes, ByVal typConnection As IConnectionVars) As TrueFalseErrorType
        Try
            ' The ByRef entity is replaced first, so the caller never keeps its earlier contents,
            ' even on an early return or an error.
            typUser = New cls_User
            ' An empty key returns not-found without querying.
            If searchOption Is Nothing OrElse searchOption.SearchKey = "" Then Return TrueFalseErrorType._False
            Dim sCondition As String = ""
            Dim htParameters As New Hashtable
            Select Case searchOption.SearchType
                Case SearchUser_Types.ID
                    sCondition = " WHERE [ID] = @SearchKey"
                    ' The key is converted with Val, so a key such as "abc" searches for ID 0.
                    htParameters("@SearchKey") = CLng(Val(searchOption.SearchKey))
                Case SearchUser_Types.Name
                    sCondition = " WHERE [Name] = @SearchKey"
                Case SearchUser_Types.Address
                    sCondition = " WHERE [Address] = @SearchKey"
                ' Any other search type, including ones with no case here, searches by Username.
                Case Else
                    sCondition = " WHERE [Username] = @SearchKey"
            End Select
            ' Name, address and user name searches get the key as text. The ID case has already
            ' stored a Long, and this line leaves it alone.
            If Not htParameters.ContainsKey("@SearchKey") Then htParameters("@SearchKey") = searchOption.SearchKey
            ' Adding with AND works only because every branch above starts a WHERE clause.
            If searchOption.ActiveOnly Then
                sCondition &= " AND [Active] = @Active"
                htParameters("@Active") = CInt(YesNoType.Yes)
            End If
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_User(typConnection, sCondition), "Table", htParameters)
            ' _True means the query returned no rows, which counts as not found. _False falls
            ' through to the mapping.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return TrueFalseErrorType._Error
                Case TrueFalseErrorType._True
                    Return TrueFalseErrorType._False
            End Select
            ' When several users match, only the first row is used.
            typUser = Populate_User(dtsData, typConnection, 0)
            Return TrueFalseErrorType._True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception has been reported.
        Return TrueFalseErrorType._Error
    End Function

    ''' <summary>Code = user name, description = name.</summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' The interface passes only a handler, so connection variables are built from it for this
        ' call.
        Try
            Dim typConnection As IConnectionVars
            Dim clsManageParameters As New ManageParameters.clsManageParameters
            clsManageParameters.CentralHandler = chlHandler
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, clsManageParameters)

            Dim sCondition As String = ""
            Dim htParameters As New Hashtable
            Select Case eSearch
                Case AdvancedTextBox.eSearchField.SearchedByCode
                    sCondition = " WHERE [Username] = @SearchKey"
                    ' A Nothing code is sent as an empty string, so the query finds no user rather
                    ' than failing on a null parameter.
                    htParameters("@SearchKey") = If(sCode, "")
                Case AdvancedTextBox.eSearchField.SearchedByDescription
                    sCondition = " WHERE [Name] = @SearchKey"
                    htParameters("@SearchKey") = If(sDescription, "")
                ' Any other search field looks the user up by lID.
                Case Else
                    sCondition = " WHERE [ID] = @SearchKey"
                    htParameters("@SearchKey") = lID
            End Select
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_User(typConnection, sCondition), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType._True
                    Return False
            End Select
            ' More than one match is ambiguous, so False is returned and the ByRef values are left
            ' unchanged.
            If dsData.Tables(0).Rows.Count > 1 Then Return False
            ' On success all three ByRef values are overwritten from the one row, so ID, user name
            ' and name always describe the same user.
            lID = CLng(dsData.Tables(0).Rows(0)("ID"))
            sCode = dsData.Tables(0).Rows(0)("Username").ToString
            sDescription = dsData.Tables(0).Rows(0)("Name").ToString
            Return True
        Catch ex As Exception
            ' The handler is called directly because typConnection may not exist when
            ' initialisation itself threw.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
