' Reads, inserts and updates Employee rows by building SQL text and running it through
' typConnection.dbcConnector. On the read side, GetSQL_Employee builds a select over Employee
' left-joined to Employee_ML for the current language, GetEmployee runs it, and Populate_Employee
' maps one row into a cls_Employee before the address, telephone numbers and emails are loaded. On
' the write side, InsertEmployee and UpdateEmployee open a transaction and save the address first
' so AddressID is known. They then execute SQL from the GetSQL_* builders together with the email
' and telephone SQL from SaveEmails and SaveTelephoneNumbers, and finally commit or roll back.
' Failures are reported through chlHandler.Err_Handler rather than thrown, and each SQL builder
' returns an "EXEC LogCriticalError" statement in place of its text when it fails. GetDetails is
' the iGetDetails lookup by ID, code or name.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports AdvancedTextBox

''' <summary>
''' Every member except GetDetails is Shared, so an instance is only needed when the class is used
''' through iGetDetails.
''' </summary>
Public Class clsEmployee
    Implements iGetDetails
    ''' <summary>
    ''' Maps row lRow (default 0, the first row) of the first table into a new cls_Employee. On an
    ''' empty or failed dataset the fresh, unfilled object is returned. If a field assignment throws
    ''' midway, the Catch reports it and the object is returned with only the earlier fields set.
    ''' </summary>
    Public Shared Function Populate_Employee(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_Employee
        Dim typReturn As New cls_Employee
        Try
            ' DatasetIsEmpty is three-way; the Yes (empty) case has no branch here, so it falls
            ' through to returning the blank object.
            Dim TrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case (TrueFalse)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                Case TrueFalseErrorType.No
            'load up the details
                    Dim ThisRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    With ThisRow
                        ' Non-string columns are assigned straight from Object. A DBNull in any of
                        ' them raises an exception that the Catch reports, and the fields after it
                        ' stay unset.
                        typReturn.ID = .Item("ID")
                        ' ToString turns a DBNull into an empty string, so string columns never
                        ' throw here.
                        typReturn.EmployeeNo = .Item("EmployeeNo").ToString
                        typReturn.Name = .Item("Name").ToString
                        ' LastUpdated is the only non-string column guarded against DBNull; when
                        ' null it keeps the cls_Employee default.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typReturn.LastUpdated = .Item("LastUpdated")
                        End If
                        ' Active is cast directly, so any stored number passes through as a
                        ' YesNoType value, unlike IsCounterStaff below.
                        typReturn.Active = CType(.Item("Active"), YesNoType)
                        typReturn.LastUserID = .Item("LastUserID")
                        ' IsCounterStaff is normalised: any stored value that does not equal
                        ' YesNoType.Yes becomes No, so only two values ever reach the object.
                        If .Item("IsCounterStaff") = YesNoType.Yes Then
                            typReturn.IsCounterStaff = YesNoType.Yes
                        Else
                            typReturn.IsCounterStaff = YesNoType.No
                        End If
                        typReturn.SalesmanID = .Item("SalesmanID")
                        typReturn.EmployeeTypeID = .Item("EmployeeTypeID")
                        typReturn.AddressID = .Item("AddressID")
                        typReturn.PricingDebtorID = .Item("PricingDebtorID")
                        typReturn.CardNumber = .Item("CardNumber").ToString
                        typReturn.MaxDiscount = .Item("MaxDiscount")
                        typReturn.DefaultWarehouseID = .Item("DefaultWarehouseID")
                        typReturn.DefaultDepotID = .Item("DefaultDepotID")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Saves the address, then runs one batch of email SQL, telephone SQL and the Employee update.
    ''' It may then run the Employee_ML update and commits only if every step returned True. Any
    ''' False result or exception rolls the whole transaction back, the address save included. eMode
    ''' is forwarded to SaveEmails and SaveTelephoneNumbers.
    ''' </summary>
    Public Shared Function UpdateEmployee(ByVal typEmployee As cls_Employee, ByVal eMode As enumFormOpeningMode, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            ' The address is saved inside the same transaction before the Employee SQL is built,
            ' because that SQL writes AddressID. A result of -1 or lower counts as failure and
            ' skips straight to the rollback.
            typEmployee.AddressID = clsAddress.SaveAddress(typEmployee.EmployeeAddress, typConnection)
            If typEmployee.AddressID > -1 Then bReturn = True
            If bReturn Then
                sSQL &= SaveEmails(typEmployee, typConnection, eMode) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typEmployee, typConnection, eMode) & vbNewLine
                ' When MultiLingualDisplayOnly is set or the current language is the default one,
                ' the full update also writes EmployeeNo and Name. Otherwise the NonML variant
                ' leaves those two columns alone, and the condition at the next block, its exact
                ' complement, sends them to Update_Employee_ML instead. Exactly one of the two
                ' paths writes the name.
                If (mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = True) Or
                   (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                    sSQL &= GetSQL_Update_Employee(typEmployee, typConnection)
                Else
                    sSQL &= GetSQL_Update_Employee_NonML(typEmployee, typConnection)
                End If
                ' All three SQL pieces run as a single batch in the open transaction, so a failure
                ' in any of them fails the whole batch.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bReturn Then
                ' This is the exact negation of the earlier test, so this branch runs only for the
                ' update that skipped EmployeeNo and Name.
                If mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = False And (typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID) Then
                    bReturn = clsEmployee_ML.Update_Employee_ML(typEmployee, typConnection)
                End If
            End If
            ' Commit is attempted only after every step succeeded. A failed commit also falls into
            ' the rollback below.
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                ' On a False result (rather than an exception) the error reported is whatever the
                ' connector last recorded.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            ' Any exception, including one thrown by BeginTransaction or SaveAddress, rolls back
            ' and makes the method return False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            bReturn = False
        End Try
        Return bReturn
    End Function

    Public Shared Function InsertEmployee(ByVal typEmployee As cls_Employee, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            ' As in UpdateEmployee, the address must be saved first so the INSERT can carry its
            ' AddressID.
            typEmployee.AddressID = clsAddress.SaveAddress(typEmployee.EmployeeAddress, typConnection)
            If typEmployee.AddressID > -1 Then bReturn = True
            If bReturn Then
                sSQL = GetSQL_Insert_Employee(typEmployee, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bReturn Then
                ' The identity is read straight after the insert, inside the same transaction. It
                ' is stored on typEmployee before the second batch is built because SaveEmails and
                ' SaveTelephoneNumbers copy typEmployee.ID into each child. For example, identity
                ' 57 produces "SET @EmployeeID = 57".
                typEmployee.ID = typConnection.dbcConnector.Identity()
                sSQL = " DECLARE @EmployeeID as BigInt " & vbNewLine
                sSQL &= " SET @EmployeeID = " & typEmployee.ID & vbNewLine
                ' No eMode is passed, so the NewEntry default makes each email and telephone refer
                ' to the @EmployeeID variable declared just above.
                sSQL &= SaveEmails(typEmployee, typConnection) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typEmployee, typConnection) & vbNewLine
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the concatenated save SQL for every entry in EmailAddresses and mutates each entry
    ''' in place. It sets ReferenceType and ReferenceID and, while the employee ID is still 0,
    ''' resets the email ID to 0 as well. An empty array yields an empty string.
    ''' </summary>
    Public Shared Function SaveEmails(typEmployee As cls_Employee, typConnection As IConnectionVars, Optional eMode As enumFormOpeningMode = enumFormOpeningMode.NewEntry) As String
        Dim i As Integer
        Dim sReturn As String = ""
        Try
            For i = 0 To typEmployee.EmailAddresses.Length - 1
                With typEmployee.EmailAddresses(i)
                    If typEmployee.ID = 0 Then .ID = 0
                    .ReferenceType = ReferenceType.Employee
                    .ReferenceID = typEmployee.ID
                    ' In NewEntry mode the email SQL refers to the "@EmployeeID" variable, so the
                    ' surrounding batch must declare it, as InsertEmployee does.
                    If eMode = enumFormOpeningMode.NewEntry Then
                        ._SQL_ReferenceID = "@EmployeeID"
                    End If
                End With
                sReturn &= clsEmail.GetSQL_SaveEmail(typEmployee.EmailAddresses(i), typConnection)
            Next
        Catch ex As Exception
            ' Any exception discards the partial SQL and returns a single LogCriticalError call
            ' naming this method. The caller's batch then runs that call instead of a half-built
            ' save.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sReturn
    End Function

    Public Shared Function SaveTelephoneNumbers(typEmployee As cls_Employee, typConnection As IConnectionVars, Optional eMode As enumFormOpeningMode = enumFormOpeningMode.NewEntry) As String
        Dim i As Integer
        Dim sReturn As String = ""
        Try
            For i = 0 To typEmployee.TelephoneNumbers.Length - 1
                With typEmployee.TelephoneNumbers(i)
                    If typEmployee.ID = 0 Then .ID = 0
                    .ReferenceType = ReferenceType.Employee
                    .ReferenceID = typEmployee.ID
                    If eMode = enumFormOpeningMode.NewEntry Then
                        ._SQL_ReferenceID = "@EmployeeID"
                    End If
                End With
                sReturn &= clsTelephone.GetSQL_SaveTelephone(typEmployee.TelephoneNumbers(i), typConnection)
            Next
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns True when some employee other than lExceptID already uses sEmployeeNo. For example,
    ''' checking "E001" while editing ID 12 ignores row 12 itself. An error or exception returns
    ''' False, the same result as no match.
    ''' </summary>
    Public Shared Function IsExist_Employee(ByVal sEmployeeNo As String, ByVal lExceptID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            ' The condition is applied to the derived table from GetSQL_Employee, so EmployeeNo
            ' here is the column produced by GetSQL_MLField for the current language.
            sCondition = "WHERE EmployeeNo = " & typConnection.dbcConnector.Str2SQL(sEmployeeNo) & "  AND ID <> " & lExceptID
            sSQL = GetSQL_Employee(typConnection, sCondition)
            Dim dstDataset As DataSet
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                Case TrueFalseErrorType.No
                    Return True
                Case TrueFalseErrorType.Yes
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return False 'default
    End Function

    ''' <summary>
    ''' ID is not listed, so the database assigns it and InsertEmployee reads it back through
    ''' Identity. Strings go through Str2SQL, enum fields are written as CLng numbers, other
    ''' numerics are concatenated as they are, and LastUpdated takes the server time from getdate().
    ''' </summary>
    Public Shared Function GetSQL_Insert_Employee(ByVal typEmployee As cls_Employee, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typEmployee
                sSQL = " INSERT INTO [Employee] "
                sSQL &= " ( "
                sSQL &= "  [EmployeeNo] "
                sSQL &= ", [Name] "
                sSQL &= ", [IsCounterStaff] "
                sSQL &= ", [SalesmanID] "
                sSQL &= ", [EmployeeTypeID] "
                sSQL &= ", [AddressID] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [PricingDebtorID] "
                sSQL &= ", [CardNumber] "
                sSQL &= ", [MaxDiscount] "
                sSQL &= ", [DefaultWarehouseID] "
                sSQL &= ", [DefaultDepotID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & CLng(.IsCounterStaff)
                sSQL &= ", " & .SalesmanID
                sSQL &= ", " & .EmployeeTypeID
                sSQL &= ", " & .AddressID
                sSQL &= ", " & CLng(.Active)
                sSQL &= ", getdate() "
                sSQL &= ", " & .LastUserID
                sSQL &= ", " & .PricingDebtorID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CardNumber)
                sSQL &= ", " & .MaxDiscount
                sSQL &= ", " & .DefaultWarehouseID
                sSQL &= ", " & .DefaultDepotID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the full UPDATE of every editable column for the row whose ID is typEmployee.ID.
    ''' LastUpdated is again set from getdate() rather than from the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_Employee(ByVal typEmployee As cls_Employee, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typEmployee
                sSQL = " UPDATE [Employee] "
                sSQL &= " SET "
                sSQL &= "  [EmployeeNo] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [IsCounterStaff] = " & CLng(.IsCounterStaff)
                sSQL &= ", [SalesmanID] = " & .SalesmanID
                sSQL &= ", [EmployeeTypeID] = " & .EmployeeTypeID
                sSQL &= ", [AddressID] = " & .AddressID
                sSQL &= ", [Active] = " & CLng(.Active)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [PricingDebtorID] = " & .PricingDebtorID
                sSQL &= ", [CardNumber] = " & typConnection.dbcConnector.Str2SQL(.CardNumber)
                sSQL &= ", [MaxDiscount] = " & .MaxDiscount
                sSQL &= ", [DefaultWarehouseID] = " & .DefaultWarehouseID
                sSQL &= ", [DefaultDepotID] = " & .DefaultDepotID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Identical to GetSQL_Update_Employee except that EmployeeNo and Name are omitted;
    ''' UpdateEmployee writes those through Update_Employee_ML on this path.
    ''' </summary>
    Public Shared Function GetSQL_Update_Employee_NonML(ByVal typEmployee As cls_Employee, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typEmployee
                sSQL = " UPDATE [Employee] "
                sSQL &= " SET "
                sSQL &= "  [IsCounterStaff] = " & CLng(.IsCounterStaff)
                sSQL &= ", [SalesmanID] = " & .SalesmanID
                sSQL &= ", [EmployeeTypeID] = " & .EmployeeTypeID
                sSQL &= ", [AddressID] = " & .AddressID
                sSQL &= ", [Active] = " & CLng(.Active)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [PricingDebtorID] = " & .PricingDebtorID
                sSQL &= ", [CardNumber] = " & typConnection.dbcConnector.Str2SQL(.CardNumber)
                sSQL &= ", [MaxDiscount] = " & .MaxDiscount
                sSQL &= ", [DefaultWarehouseID] = " & .DefaultWarehouseID
                sSQL &= ", [DefaultDepotID] = " & .DefaultDepotID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only returns the DELETE text for typEmployee.ID; the caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Employee(ByVal typEmployee As cls_Employee, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [Employee] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typEmployee.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the select in a derived table aliased Employee, so sCondition can filter on the
    ''' GetSQL_MLField results by plain column name. sCondition is appended as-is and must carry its
    ''' own WHERE keyword, e.g. " WHERE [ID] = 5". The default "" returns every employee.
    ''' </summary>
    Public Shared Function GetSQL_Employee(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT * FROM ( "
            sSQL &= " SELECT "
            sSQL &= "  [Employee].[ID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "Employee", "Employee_ML", "Name")
            sSQL &= ", [Employee].[LastUpdated] "
            sSQL &= ", [Employee].[Active] "
            sSQL &= ", [Employee].[LastUserID] "
            sSQL &= ", [Employee].[IsCounterStaff] "
            sSQL &= ", [Employee].[SalesmanID] "
            sSQL &= ", [Employee].[EmployeeTypeID] "
            sSQL &= ", [Employee].[AddressID] "
            sSQL &= ", [Employee].[PricingDebtorID] "
            sSQL &= ", [Employee].[CardNumber] "
            sSQL &= ", [Employee].[MaxDiscount] "
            sSQL &= ", [Employee].[DefaultWarehouseID] "
            sSQL &= ", [Employee].[DefaultDepotID] "
            sSQL &= " FROM [Employee] "
            sSQL &= " LEFT JOIN [Employee_ML] ON ([Employee_ML].[EmployeeID] = [Employee].[ID] "
            ' The language filter sits in the ON clause rather than a WHERE, so employees with no
            ' Employee_ML row for the current language are still returned by the left join.
            sSQL &= " AND [Employee_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " ) AS Employee "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Loads the employee with the given ID, including address, telephone numbers and emails, by
    ''' building a WHERE clause for the overload below. A missing ID gives a blank cls_Employee.
    ''' </summary>
    Public Shared Function GetEmployee(ByVal lEmployeeID As Long, ByVal typConnection As IConnectionVars) As cls_Employee
        Dim typReturn As New cls_Employee
        Try
            typReturn = GetEmployee(" WHERE [ID] = " & lEmployeeID, typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Runs GetSQL_Employee with sSearchClause, which must start with WHERE or be empty. Only the
    ''' first matching row is used, so when several rows match the rest are ignored. With
    ''' bLoadEmployeeOnly set, only the Employee columns are loaded.
    ''' </summary>
    Public Shared Function GetEmployee(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional bLoadEmployeeOnly As Boolean = False) As cls_Employee
        Dim typReturn As New cls_Employee
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Employee(typConnection, sSearchClause)
            Dim dstDataset As DataSet
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim TrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            Select Case TrueFalse
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                    ' Exit Try jumps past the Select to the Return, so an error or an empty result
                    ' yields the blank cls_Employee created above.
                    Exit Try
                Case TrueFalseErrorType.No
                    typReturn = Populate_Employee(dstDataset, typConnection)
                    If bLoadEmployeeOnly = False Then
                        ' Child records are loaded with the ID and AddressID just read from the
                        ' row, so they depend on Populate_Employee having succeeded.
                        clsAddress.GetAddress(typConnection, typReturn.AddressID, typReturn.EmployeeAddress)
                        typReturn.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.Employee, typReturn.ID)
                        typReturn.EmailAddresses = clsEmail.Populate_Email(typConnection, ReferenceType.Employee, typReturn.ID)
                    End If
                Case TrueFalseErrorType.Yes
                    Exit Try

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Reads only SalesmanID for one employee. It returns 0 when no row matches, on a connector
    ''' error, or when CLng throws on a DBNull value.
    ''' </summary>
    Public Shared Function GetSalesmanID(ByVal lEmployeeID As Long, ByVal typConnection As IConnectionVars) As Long
        Dim lReturn As Long = 0
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT [SalesmanID] FROM [Employee] WHERE [ID] = " & lEmployeeID
            Dim dstDataset As DataSet
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                Case TrueFalseErrorType.No
                    lReturn = CLng(dstDataset.Tables(0).Rows(0).Item("SalesmanID"))
                Case TrueFalseErrorType.Yes
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return lReturn
    End Function

    ''' <summary>
    ''' Implements iGetDetails. It returns True only when exactly one employee matches and then
    ''' fills lID, sCode and sDescription through ByRef. It takes its connection from
    ''' chlHandler.DatabaseObject rather than an IConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' For code or name searches the select is wrapped in TOP 2, which is enough to tell a
            ' single match from several without reading them all.
            If Not eSearch = eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [Employee].[ID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Name", "Employee", "Employee_ML", "Name")
            sSQL &= " FROM [Employee] "
            sSQL &= " LEFT JOIN [Employee_ML] ON ([Employee_ML].[EmployeeID] = [Employee].[ID]"
            sSQL &= " AND [Employee_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            ' An ID search filters the joined query directly and needs no wrapper, because ID is
            ' unique.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [Employee].[ID] = " & lID
            Else
                sSQL &= " ) As [Employee] "
                sSQL &= " WHERE "

                ' Code and name are compared against the GetSQL_MLField columns of the derived
                ' table, so they match the text shown in the current language.
                Select Case (eSearch)
                    Case eSearchField.Code
                        sSQL &= " EmployeeNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Name
                        sSQL &= " Name = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            Dim dstDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException)
                    Return False
                Case TrueFalseErrorType.Yes
                    Return False
                Case TrueFalseErrorType.No
                    If dstDataset.Tables(0).Rows.Count > 1 Then
                        'More than one Row, then return False so that advanced Search Opens
                        Return False
                    End If
                    ' The single matching row overwrites all three ByRef values, normalising sCode
                    ' and sDescription to the stored text.
                    sCode = dstDataset.Tables(0).Rows(0).Item("EmployeeNo").ToString
                    sDescription = dstDataset.Tables(0).Rows(0).Item("Name").ToString
                    lID = CLng(dstDataset.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return False 'default
    End Function
End Class
