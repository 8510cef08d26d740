' Loads, checks and saves driver records in the TMS_Driver table by building SQL text and running
' it through typConnection.dbcConnector. A read goes from GetTMS_Driver to GetSQL_TMS_Driver, then
' GetDataSet and Populate_TMS_Driver, and finally clsAddress fills in the driver's address.
' InsertDriver and UpdateDriver open a transaction, save the address first, run the statement from
' a GetSQL_ builder, then save documents and GPS data, commit only if every step returned True,
' and roll back otherwise. Failures go to chlHandler.Err_Handler rather than being thrown, so
' callers get a blank object, False, 0 or a LogCriticalError statement. GetDetails answers
' AdvancedTextBox lookups by building its own connection variables from the handler it receives.
Imports LANTAVIA.Entities

''' <summary>
''' Every member except GetDetails is Shared. An instance is only needed so the class can act as an
''' AdvancedTextBox.iGetDetails lookup source.
''' </summary>
Public Class clsDriver
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Loads one driver by key by passing a WHERE condition to the string overload. For example,
    ''' lDriverID 42 gives " WHERE [ID] = 42". If no row matches or an error occurs, the result is a
    ''' newly constructed cls_TMS_Driver rather than Nothing.
    ''' </summary>
    Public Shared Function GetTMS_Driver(ByVal lDriverID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_Driver
        Dim typTMS_Driver As New cls_TMS_Driver
        Try
            ' The condition is placed after the derived table that GetSQL_TMS_Driver wraps around
            ' its SELECT, so [ID] refers to that derived table's output column.
            typTMS_Driver = GetTMS_Driver(" WHERE [ID] = " & lDriverID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Driver
    End Function

    ''' <summary>
    ''' sCondition is appended as-is after the derived-table alias, so it must start with WHERE (or
    ''' be empty). It can name any output column, including the columns resolved through
    ''' GetSQL_MLField and the computed Available column. When several rows match, only the first is
    ''' loaded.
    ''' </summary>
    Public Shared Function GetTMS_Driver(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_Driver
        Dim typTMS_Driver As New cls_TMS_Driver
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_Driver(sCondition, typConnection)

            ' DatasetIsEmpty gives three outcomes. Error means the query failed, True is treated
            ' as no rows, and False means there is data to read.
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eErrorType As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            Select Case eErrorType
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    ' On a failed query, a fresh blank object is returned after the error is
                    ' reported, so callers never get a partly filled driver from this branch.
                    typTMS_Driver = New cls_TMS_Driver
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    typTMS_Driver = New cls_TMS_Driver
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Populate_TMS_Driver reads row 0 only. Its AddressID and Address are then
                    ' handed to clsAddress.GetAddress so the returned driver carries its address
                    ' as well.
                    typTMS_Driver = Populate_TMS_Driver(dstDataset, typConnection)

                    'Get Address
                    clsAddress.GetAddress(typConnection, typTMS_Driver.AddressID, typTMS_Driver.Address)
            End Select
        Catch ex As Exception
            ' Exceptions are reported, not rethrown. The method still returns whatever
            ' typTMS_Driver held when the failure happened.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Driver
    End Function

    ''' <summary>
    ''' Returns the CategoryID of the driver with key lDriverID. When there is no row, or after an
    ''' error or exception, execution reaches End Function without a Return, so the Long result is
    ''' 0.
    ''' </summary>
    Public Shared Function GetDriverCategoryID(ByVal lDriverID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT CategoryID FROM TMS_Driver WHERE ID = " & lDriverID
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' The field value is converted to Long on return. If the conversion raises,
                    ' the Catch reports it and the result is 0.
                    Return dtsData.Tables(0).Rows(0)("CategoryID")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Saves an existing driver and its dependent data in one transaction. Each step runs only if
    ''' bReturn is still True, so the first failure skips everything after it. That failure then
    ''' leads to a rollback and an error report, and the method returns False.
    ''' </summary>
    Public Shared Function UpdateDriver(ByVal typDriver As cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bReturn As Boolean
            bReturn = typConnection.dbcConnector.BeginTransaction
            If bReturn Then
                ' The address is saved first so the new or existing AddressID is on typDriver
                ' before the UPDATE text is built. Either UPDATE below writes that AddressID.
                typDriver.AddressID = clsAddress.SaveAddress(typDriver.Address, typConnection)
                ' SaveAddress signals failure with a value of -1 or less. Any other value, for
                ' example 15, is kept as the driver's AddressID and written by the UPDATE.
                If typDriver.AddressID <= -1 Then
                    bReturn = False
                End If
            End If

            If bReturn Then
                ' Either MultiLingualDisplayOnly is set or the user is editing in the default
                ' language, and the full UPDATE writes the text columns to the base row. In every
                ' other case the NonML UPDATE leaves them out. This condition is the exact
                ' negation of the one at the ML step below, so exactly one of the two ways of
                ' writing text runs.
                If sysInfo.MultiLingualDisplayOnly = True Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                    sSQL = GetSQL_Update_TMS_Driver(typDriver, typConnection)
                Else
                    sSQL = GetSQL_Update_TMS_Driver_NonML(typDriver, typConnection)
                End If
                ' ExecTransaction runs the UPDATE inside the transaction opened above, so a later
                ' failed step can still undo it.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bReturn Then
                ' Documents and GPS data are saved after the main row, using the same typDriver,
                ' so they see the AddressID and field values just written.
                bReturn = clsDriverDocument.SaveDriverDocuments(typDriver, typConnection)
            End If

            If bReturn Then
                bReturn = clsGPSDriver.SaveGPSDriver(typDriver, typConnection)
            End If

            If bReturn Then
                ' Translated text goes through clsDriver_ML only when editing in a non-default
                ' language with full multilingual editing. This covers the columns that
                ' GetSQL_Update_TMS_Driver_NonML did not write.
                If sysInfo.MultiLingualDisplayOnly = False And typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                    bReturn = clsDriver_ML.Update_TMS_Driver_ML(typDriver, typConnection)
                End If
            End If

            If bReturn Then
                ' The commit runs only when every earlier step succeeded. A failed commit also
                ' leaves bReturn False and falls into the rollback below.
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If bReturn = False Then
                ' Rollback and reporting share one place for every failed step. The reported
                ' exception is the connector's last recorded error, not one raised here.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            Return bReturn
        Catch ex As Exception
            ' Any exception thrown during the sequence also rolls back and reports, and the caller
            ' receives False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a new driver in one transaction: address, INSERT, new identity, documents, GPS, then
    ''' commit. Unlike UpdateDriver, there is no language branch and no ML step, so the INSERT
    ''' always writes the text columns to the base row.
    ''' </summary>
    Public Shared Function InsertDriver(ByVal typDriver As cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim sSQL As String = ""
        Try
            Dim bReturn As Boolean

            bReturn = typConnection.dbcConnector.BeginTransaction
            If bReturn Then
                ' The address is saved first so its key is on typDriver before
                ' GetSQL_Insert_TMS_Driver puts AddressID into the VALUES list. A result of -1 or
                ' less stops the insert.
                typDriver.AddressID = clsAddress.SaveAddress(typDriver.Address, typConnection)
                If typDriver.AddressID <= -1 Then
                    bReturn = False
                End If
            End If

            If bReturn Then
                sSQL = GetSQL_Insert_TMS_Driver(typDriver, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bReturn Then
                ' The new key is read right after the INSERT and before any child rows are saved.
                ' SaveDriverDocuments and SaveGPSDriver therefore receive a typDriver whose ID is
                ' the newly created driver.
                typDriver.ID = typConnection.dbcConnector.Identity()
            End If

            If bReturn Then
                bReturn = clsDriverDocument.SaveDriverDocuments(typDriver, typConnection)
            End If

            If bReturn Then
                ' GPS data is saved last before the commit, so a GPS failure also undoes the
                ' driver row and its documents.
                bReturn = clsGPSDriver.SaveGPSDriver(typDriver, typConnection)
            End If

            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If bReturn = LANTAVIA.Enums.TrueFalseErrorType.False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return LANTAVIA.Enums.TrueFalseErrorType.False
            End If

            Return LANTAVIA.Enums.TrueFalseErrorType.True
        Catch ex As Exception
            ' An exception anywhere in the sequence rolls back the open work, reports the error
            ' and returns False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a driver other than lExceptID already uses the employee number sCode.
    ''' Inactive drivers count too, because GetTMS_Driver applies no Active filter. For example,
    ''' when editing driver 7 with code "D01", passing 7 ignores its own row, so the result is True
    ''' only if another row has "D01". With the default 0, every row is checked.
    ''' </summary>
    Public Shared Function IsExist_Driver(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bObjectExist As Boolean = False
        Try
            Dim typTMS_Driver As cls_TMS_Driver
            ' EmployeeNo here is the column produced by GetSQL_MLField inside the derived table.
            ' [TMS_Driver].[ID] is qualified with the derived table's alias.
            typTMS_Driver = GetTMS_Driver(" WHERE [employeeNo] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [TMS_Driver].[ID] <> " & lExceptID, typConnection)
            ' GetTMS_Driver returns a blank object when nothing matches or on error, so an ID
            ' above zero is the only sign of a real match.
            If typTMS_Driver.ID > 0 Then
                bObjectExist = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bObjectExist
    End Function

    ''' <summary>
    ''' Reports whether any active driver other than lExceptID already has the GPS driver ID
    ''' sDriverID. A failed query returns True, so an error is treated as a clash rather than as
    ''' "free".
    ''' </summary>
    Public Shared Function IsExist_DriverID(ByVal sDriverID As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bExist As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM TMS_Driver WHERE GPSDriverID = " & typConnection.dbcConnector.Str2SQL(sDriverID)
            ' Only drivers with Active = 1 are considered, so an inactive driver's GPS ID may be
            ' reused. lExceptID keeps the driver being edited from matching itself.
            sSQL &= " AND Active = 1 AND ID <> " & lExceptID
            Dim dtsDriver As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDriver)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This line is reached only after an exception, because every outcome of the Select Case
        ' returns. bExist is still False here.
        Return bExist
    End Function

    ''' <summary>
    ''' Decides whether a driver's category marks them as casual by reading FlagField1 of the Param
    ''' row that CategoryID points to. If the driver row is missing or the query fails, the result
    ''' is True. After an exception, End Function is reached and the result is False.
    ''' </summary>
    Public Shared Function IsDriverCasual(ByVal lDriverID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT P_Category.FlagField1 FROM TMS_Driver "
            ' The LEFT JOIN keeps the driver row even when its CategoryID has no Param row.
            ' FlagField1 is then NULL.
            sSQL &= " LEFT JOIN Param AS P_Category ON P_Category.ID = TMS_Driver.CategoryID "
            sSQL &= " WHERE TMS_Driver.ID = " & lDriverID
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Val of the text decides the result: "1" gives True, while "0" or the empty
                    ' text from a NULL flag gives 0 and so False.
                    Return Val(dtsData.Tables(0).Rows(0)("FlagField1").ToString) = 1
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a cls_TMS_Driver from row lRow of the first table. The dataset must have the columns
    ''' produced by GetSQL_TMS_Driver. An empty dataset or error gives a blank object. Columns
    ''' without an IsDBNull guard need a value: a NULL there raises, the Catch reports it, and the
    ''' object is returned with only the fields set before that column.
    ''' </summary>
    Public Shared Function Populate_TMS_Driver(ByVal dstDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Driver
        Dim typTMS_Driver As New cls_TMS_Driver
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' If lRow is past the last row, the access raises and the Catch returns the
                    ' still-blank object.
                    Dim drowDataRow As DataRow = dstDataset.Tables(0).Rows(lRow)
                    typTMS_Driver.ID = drowDataRow("ID")
                    typTMS_Driver.EmployeeNo = drowDataRow("EmployeeNo").ToString
                    typTMS_Driver.Name = drowDataRow("Name").ToString
                    typTMS_Driver.DepotID = drowDataRow("DepotID")
                    typTMS_Driver.CategoryID = drowDataRow("CategoryID")
                    typTMS_Driver.Position = drowDataRow("Position").ToString
                    typTMS_Driver.Comments = drowDataRow("Comments").ToString
                    typTMS_Driver.EmployeeNotes = drowDataRow("EmployeeNotes").ToString
                    typTMS_Driver.Active = drowDataRow("Active")
                    ' Nullable dates are copied only when present. A NULL leaves the property at
                    ' the value cls_TMS_Driver gives it on construction.
                    If Not IsDBNull(drowDataRow("LastUpdated")) Then typTMS_Driver.LastUpdated = drowDataRow("LastUpdated")
                    typTMS_Driver.EmployeeGroupID = drowDataRow("EmployeeGroupID")
                    If Not IsDBNull(drowDataRow("StartDate")) Then typTMS_Driver.StartDate = drowDataRow("StartDate")
                    If Not IsDBNull(drowDataRow("EndDate")) Then typTMS_Driver.EndDate = drowDataRow("EndDate")
                    typTMS_Driver.Salary = drowDataRow("Salary")
                    typTMS_Driver.Allowance = drowDataRow("Allowance")
                    typTMS_Driver.ContractID = drowDataRow("ContractID")
                    typTMS_Driver.AddressID = drowDataRow("AddressID")
                    typTMS_Driver.TelephoneNo = drowDataRow("TelephoneNo").ToString
                    typTMS_Driver.AltPhoneNo = drowDataRow("AltPhoneNo").ToString
                    typTMS_Driver.EmailAddress = drowDataRow("EmailAddress").ToString
                    typTMS_Driver.LicenseTypeID = drowDataRow("LicenseTypeID")
                    typTMS_Driver.LicenseStateID = drowDataRow("LicenseStateID")
                    If Not IsDBNull(drowDataRow("LicenseExpiryDate")) Then typTMS_Driver.LicenseExpiryDate = drowDataRow("LicenseExpiryDate")
                    If Not IsDBNull(drowDataRow("LicenseCheckDate")) Then typTMS_Driver.LicenseCheckDate = drowDataRow("LicenseCheckDate")
                    If Not IsDBNull(drowDataRow("DOB")) Then typTMS_Driver.DOB = drowDataRow("DOB")
                    typTMS_Driver.StatusID = drowDataRow("StatusID")
                    typTMS_Driver.MedicalOKFlag = drowDataRow("MedicalOKFlag")
                    If Not IsDBNull(drowDataRow("LastMedicalDate")) Then typTMS_Driver.LastMedicalDate = drowDataRow("LastMedicalDate")
                    If Not IsDBNull(drowDataRow("NextMedicalDue")) Then typTMS_Driver.NextMedicalDue = drowDataRow("NextMedicalDue")
                    typTMS_Driver.MedicalNotes = drowDataRow("MedicalNotes").ToString
                    typTMS_Driver.MedCheckIntervalID = drowDataRow("MedCheckIntervalID")
                    typTMS_Driver.IndustryBFMAccr = drowDataRow("IndustryBFMAccr")
                    typTMS_Driver.AccreditationNo = drowDataRow("AccreditationNo").ToString
                    typTMS_Driver.AccreditationCourseID = drowDataRow("AccreditationCourseID")
                    If Not IsDBNull(drowDataRow("DateIndustryAccred")) Then typTMS_Driver.DateIndustryAccred = drowDataRow("DateIndustryAccred")
                    typTMS_Driver.CompanyBFMAccr = drowDataRow("CompanyBFMAccr")
                    If Not IsDBNull(drowDataRow("DateCompanyAccred")) Then typTMS_Driver.DateCompanyAccred = drowDataRow("DateCompanyAccred")
                    typTMS_Driver.LicenceNo = drowDataRow("LicenceNo").ToString
                    typTMS_Driver.GPSDriverID = drowDataRow("GPSDriverID").ToString
                    typTMS_Driver.GPSPinCode = drowDataRow("GPSPinCode").ToString
                    If Not IsDBNull(drowDataRow("GPSLastUpdated")) Then typTMS_Driver.GPSLastUpdated = drowDataRow("GPSLastUpdated")
                    typTMS_Driver.Surname = drowDataRow("Surname").ToString
                    typTMS_Driver.FirstName = drowDataRow("FirstName").ToString
                    typTMS_Driver.SubcontractorID = drowDataRow("SubcontractorID")
                    typTMS_Driver.HourlyRate = drowDataRow("HourlyRate")
                    typTMS_Driver.LoginQuSetID = drowDataRow("LoginQuSetID")
                    typTMS_Driver.LogoffQuSetID = drowDataRow("LogoffQuSetID")
                    ' Available comes from the status Param's FlagField2 through the join in
                    ' GetSQL_TMS_Driver. It is written to the _Available field directly and is
                    ' skipped when the driver has no matching status row.
                    If Not IsDBNull(drowDataRow("Available")) Then typTMS_Driver._Available = drowDataRow("Available")

                    'ORIGINAL VALUES USED BY UPDATE
                    typTMS_Driver._OrigGPSDriverID = typTMS_Driver.GPSDriverID
                    ' These snapshots let GetSQL_Update_TMS_Driver_NonML tell whether the GPS ID
                    ' or PIN was edited since loading. They must be taken after the current values
                    ' above are set.
                    typTMS_Driver._OrigGPSPinCode = typTMS_Driver.GPSPinCode
                    typTMS_Driver._OrigName = typTMS_Driver.Name
                    typTMS_Driver._OrigSurname = typTMS_Driver.Surname
                    typTMS_Driver._OrigFirstName = typTMS_Driver.FirstName
                    drowDataRow = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Driver
    End Function

    ''' <summary>
    ''' Builds the standard driver SELECT wrapped in a derived table aliased [TMS_Driver]. Callers'
    ''' conditions can therefore filter on output columns, including the language-resolved text and
    ''' the computed Available column. Any column Populate_TMS_Driver reads must be listed here. On
    ''' an exception, the text returned is an EXEC LogCriticalError call naming this method, not a
    ''' SELECT.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Driver(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [TMS_Driver].[ID] "
            ' Text columns come from GetSQL_MLField, which draws on both TMS_Driver and the
            ' TMS_Driver_ML row joined below for the current language.
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "EmployeeNo", "TMS_Driver", "TMS_Driver_ML", "EmployeeNo")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "TMS_Driver", "TMS_Driver_ML", "Name")
            sSQL &= ", [TMS_Driver].[DepotID] "
            sSQL &= ", [TMS_Driver].[LicenseTypeID] "
            sSQL &= ", [TMS_Driver].[CategoryID] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Position", "TMS_Driver", "TMS_Driver_ML", "Position")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Comments", "TMS_Driver", "TMS_Driver_ML", "Comments")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "EmployeeNotes", "TMS_Driver", "TMS_Driver_ML", "EmployeeNotes")
            sSQL &= ", [TMS_Driver].[Active] "
            sSQL &= ", [TMS_Driver].[LastUpdated] "
            sSQL &= ", [TMS_Driver].[EmployeeGroupID] "
            sSQL &= ", [TMS_Driver].[StartDate] "
            sSQL &= ", [TMS_Driver].[EndDate] "
            sSQL &= ", [TMS_Driver].[Salary] "
            sSQL &= ", [TMS_Driver].[Allowance] "
            sSQL &= ", [TMS_Driver].[ContractID] "
            sSQL &= ", [TMS_Driver].[AddressID] "
            sSQL &= ", [TMS_Driver].[TelephoneNo] "
            sSQL &= ", [TMS_Driver].[AltPhoneNo] "
            sSQL &= ", [TMS_Driver].[EmailAddress] "
            sSQL &= ", [TMS_Driver].[LicenseStateID] "
            sSQL &= ", [TMS_Driver].[LicenseExpiryDate] "
            sSQL &= ", [TMS_Driver].[LicenseCheckDate] "
            sSQL &= ", [TMS_Driver].[DOB] "
            sSQL &= ", [TMS_Driver].[StatusID] "
            sSQL &= ", [TMS_Driver].[MedCheckIntervalID] "
            sSQL &= ", [TMS_Driver].[MedicalOKFlag] "
            sSQL &= ", [TMS_Driver].[LastMedicalDate] "
            sSQL &= ", [TMS_Driver].[NextMedicalDue] "
            sSQL &= ", [TMS_Driver].[MedicalNotes] "
            sSQL &= ", [TMS_Driver].[IndustryBFMAccr] "
            sSQL &= ", [TMS_Driver].[AccreditationNo] "
            sSQL &= ", [TMS_Driver].[AccreditationCourseID] "
            sSQL &= ", [TMS_Driver].[DateIndustryAccred] "
            sSQL &= ", [TMS_Driver].[CompanyBFMAccr] "
            sSQL &= ", [TMS_Driver].[DateCompanyAccred] "
            sSQL &= ", [TMS_Driver].[LicenceNo] "
            sSQL &= ", [TMS_Driver].[GPSDriverID] "
            sSQL &= ", [TMS_Driver].[GPSPinCode] "
            sSQL &= ", [TMS_Driver].[GPSLastUpdated] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Surname", "TMS_Driver", "TMS_Driver_ML", "Surname")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Firstname", "TMS_Driver", "TMS_Driver_ML", "Firstname")
            sSQL &= ", [TMS_Driver].[SubcontractorID] "
            sSQL &= ", [TMS_Driver].[HourlyRate] "
            sSQL &= ", [TMS_Driver].[LoginQuSetID] "
            sSQL &= ", [TMS_Driver].[LogoffQuSetID] "
            ' The LEFT JOIN to Param gives NULL here when StatusID has no Param row.
            ' Populate_TMS_Driver guards this column with IsDBNull.
            sSQL &= ", DriverStatus.FlagField2 AS Available "
            sSQL &= " FROM [TMS_Driver] "
            ' The join is a LEFT JOIN so drivers without a translation in the current language
            ' still appear. If two ML rows existed for one driver and language, that driver would
            ' appear twice.
            sSQL &= " LEFT JOIN [TMS_Driver_ML] ON [TMS_Driver_ML].[DriverID] = [TMS_Driver].[ID] AND [TMS_Driver_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL &= " LEFT JOIN Param DriverStatus ON DriverStatus.ID = [TMS_Driver].[StatusID] "
            sSQL &= " ) AS [TMS_Driver] "
            ' The caller's condition is added after the closing alias, so it filters the derived
            ' table, not the inner FROM.
            sSQL &= sCondition
        Catch ex As Exception
            ' Returning a runnable logging statement instead of an empty string means a caller
            ' that executes the result records the failure rather than sending no SQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every editable column of one driver, including the text
    ''' columns, and is used when the base row holds the current-language text. LastUpdated is
    ''' always stamped by the server's GetDate(). Numeric fields are concatenated with VB's default
    ''' string conversion.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Driver(ByVal typTMS_Driver As cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_Driver
                sSQL = " UPDATE [TMS_Driver] "
                sSQL &= " SET "
                ' Text values go through Str2SQL and dates through Date2SQL before being placed in
                ' the statement. Numbers and IDs are placed directly.
                sSQL &= " [EmployeeNo] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [DepotID] = " & .DepotID
                sSQL &= ", [CategoryID] = " & .CategoryID
                sSQL &= ", [Position] = " & typConnection.dbcConnector.Str2SQL(.Position)
                sSQL &= ", [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments)
                sSQL &= ", [EmployeeNotes] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [EmployeeGroupID] = " & .EmployeeGroupID
                sSQL &= ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", [Salary] = " & .Salary
                sSQL &= ", [Allowance] = " & .Allowance
                sSQL &= ", [ContractID] = " & .ContractID
                sSQL &= ", [AddressID] = " & .AddressID
                sSQL &= ", [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                sSQL &= ", [AltPhoneNo] = " & typConnection.dbcConnector.Str2SQL(.AltPhoneNo)
                sSQL &= ", [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                sSQL &= ", [LicenseTypeID] = " & .LicenseTypeID
                sSQL &= ", [LicenseStateID] = " & .LicenseStateID
                sSQL &= ", [LicenseExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.LicenseExpiryDate)
                sSQL &= ", [LicenseCheckDate] = " & typConnection.dbcConnector.Date2SQL(.LicenseCheckDate)
                sSQL &= ", [DOB] = " & typConnection.dbcConnector.Date2SQL(.DOB)
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [MedicalOKFlag] = " & .MedicalOKFlag
                sSQL &= ", [MedCheckIntervalID] = " & .MedCheckIntervalID
                sSQL &= ", [LastMedicalDate] = " & typConnection.dbcConnector.Date2SQL(.LastMedicalDate)
                sSQL &= ", [NextMedicalDue] = " & typConnection.dbcConnector.Date2SQL(.NextMedicalDue)
                sSQL &= ", [MedicalNotes] = " & typConnection.dbcConnector.Str2SQL(.MedicalNotes)
                sSQL &= ", [IndustryBFMAccr] = " & .IndustryBFMAccr
                sSQL &= ", [AccreditationNo] = " & typConnection.dbcConnector.Str2SQL(.AccreditationNo)
                sSQL &= ", [AccreditationCourseID] = " & .AccreditationCourseID
                sSQL &= ", [DateIndustryAccred] = " & typConnection.dbcConnector.Date2SQL(.DateIndustryAccred)
                sSQL &= ", [CompanyBFMAccr] = " & .CompanyBFMAccr
                sSQL &= ", [DateCompanyAccred] = " & typConnection.dbcConnector.Date2SQL(.DateCompanyAccred)
                sSQL &= ", [LicenceNo] = " & typConnection.dbcConnector.Str2SQL(.LicenceNo)
                sSQL &= ", [GPSDriverID] = " & typConnection.dbcConnector.Str2SQL(.GPSDriverID)
                sSQL &= ", [GPSPinCode] = " & typConnection.dbcConnector.Str2SQL(.GPSPinCode)

                ' This builder stamps GPSLastUpdated only when the object's _GPSDetailsChanged
                ' flag is set. The NonML builder instead compares against the loaded originals, so
                ' the two paths decide the stamp differently.
                If ._GPSDetailsChanged Then
                    sSQL &= ", [GPSLastUpdated] = GetDate()"
                End If

                sSQL &= ", [Surname] = " & typConnection.dbcConnector.Str2SQL(.Surname)
                sSQL &= ", [FirstName] = " & typConnection.dbcConnector.Str2SQL(.FirstName)
                sSQL &= ", [SubcontractorID] = " & .SubcontractorID
                sSQL &= ", [HourlyRate] = " & .HourlyRate
                sSQL &= ", [LoginQuSetID] = " & .LoginQuSetID
                sSQL &= ", [LogoffQuSetID] = " & .LogoffQuSetID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The row is chosen by ID alone. An ID that matches no row makes the UPDATE change
                ' nothing, and ExecTransaction's result decides what UpdateDriver does next.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' UPDATE used when editing in a non-default language. EmployeeNo, Name, Position, Comments and
    ''' EmployeeNotes are not written here; the ML step in UpdateDriver handles the
    ''' translated text.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Driver_NonML(ByVal typTMS_Driver As cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_Driver
                sSQL = " UPDATE [TMS_Driver] "
                sSQL = sSQL & " SET "
                ' The SET list starts with DepotID because the five text columns are left to the
                ' ML step. Every other base column is written as in the full builder.
                sSQL = sSQL & " [DepotID] = " & .DepotID
                sSQL = sSQL & ", [CategoryID] = " & .CategoryID
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & ", [LastUpdated] = GetDate() "
                sSQL = sSQL & ", [EmployeeGroupID] = " & .EmployeeGroupID
                sSQL = sSQL & ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL = sSQL & ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL = sSQL & ", [Salary] = " & .Salary
                sSQL = sSQL & ", [Allowance] = " & .Allowance
                sSQL = sSQL & ", [ContractID] = " & .ContractID
                sSQL = sSQL & ", [AddressID] = " & .AddressID
                sSQL = sSQL & ", [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                sSQL = sSQL & ", [AltPhoneNo] = " & typConnection.dbcConnector.Str2SQL(.AltPhoneNo)
                sSQL = sSQL & ", [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                sSQL = sSQL & ", [LicenseTypeID] = " & .LicenseTypeID
                sSQL = sSQL & ", [LicenseStateID] = " & .LicenseStateID
                sSQL = sSQL & ", [LicenseExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.LicenseExpiryDate)
                sSQL = sSQL & ", [LicenseCheckDate] = " & typConnection.dbcConnector.Date2SQL(.LicenseCheckDate)
                sSQL = sSQL & ", [DOB] = " & typConnection.dbcConnector.Date2SQL(.DOB)
                sSQL = sSQL & ", [StatusID] = " & .StatusID
                sSQL = sSQL & ", [MedCheckIntervalID] = " & .MedCheckIntervalID
                sSQL = sSQL & ", [MedicalOKFlag] = " & .MedicalOKFlag
                sSQL = sSQL & ", [LastMedicalDate] = " & typConnection.dbcConnector.Date2SQL(.LastMedicalDate)
                sSQL = sSQL & ", [NextMedicalDue] = " & typConnection.dbcConnector.Date2SQL(.NextMedicalDue)
                sSQL = sSQL & ", [MedicalNotes] = " & typConnection.dbcConnector.Str2SQL(.MedicalNotes)
                sSQL = sSQL & ", [IndustryBFMAccr] = " & .IndustryBFMAccr
                sSQL = sSQL & ", [AccreditationNo] = " & typConnection.dbcConnector.Str2SQL(.AccreditationNo)
                sSQL = sSQL & ", [AccreditationCourseID] = " & .AccreditationCourseID
                sSQL = sSQL & ", [DateIndustryAccred] = " & typConnection.dbcConnector.Date2SQL(.DateIndustryAccred)
                sSQL = sSQL & ", [CompanyBFMAccr] = " & .CompanyBFMAccr
                sSQL = sSQL & ", [DateCompanyAccred] = " & typConnection.dbcConnector.Date2SQL(.DateCompanyAccred)
                sSQL = sSQL & ", [LicenceNo] = " & typConnection.dbcConnector.Str2SQL(.LicenceNo)
                sSQL = sSQL & ", [GPSDriverID] = " & typConnection.dbcConnector.Str2SQL(.GPSDriverID)
                sSQL = sSQL & ", [GPSPinCode] = " & typConnection.dbcConnector.Str2SQL(.GPSPinCode)

                ' GPSLastUpdated is stamped when either value differs from the snapshot taken in
                ' Populate_TMS_Driver. For example, loading GPSDriverID "A1" and saving "A2" adds
                ' the stamp, while saving "A1" with the same PIN leaves the column untouched.
                If ._OrigGPSDriverID <> .GPSDriverID Or ._OrigGPSPinCode <> .GPSPinCode Then
                    sSQL &= ", [GPSLastUpdated] = GetDate()"
                End If

                ' Surname and FirstName are still written to the base row in this builder, unlike
                ' the five text columns the summary lists.
                sSQL = sSQL & ", [Surname] = " & typConnection.dbcConnector.Str2SQL(.Surname)
                sSQL = sSQL & ", [FirstName] = " & typConnection.dbcConnector.Str2SQL(.FirstName)
                sSQL = sSQL & ", [SubcontractorID] = " & .SubcontractorID
                sSQL = sSQL & ", [HourlyRate] = " & .HourlyRate
                sSQL = sSQL & ", [LoginQuSetID] = " & .LoginQuSetID
                sSQL = sSQL & ", [LogoffQuSetID] = " & .LogoffQuSetID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' As in the full builder, the WHERE uses only the driver's ID.
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for a new driver. The ID column is left out because InsertDriver reads the
    ''' new key from dbcConnector.Identity afterwards. AddressID must already be set, which
    ''' InsertDriver does before calling here. The column list and the VALUES list are matched by
    ''' position, so a column added to one must go at the same place in the other.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Driver(ByVal typTMS_Driver As cls_TMS_Driver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_Driver
                sSQL = " INSERT INTO [TMS_Driver] "
                sSQL &= " ( "
                sSQL &= "  [EmployeeNo] "
                sSQL &= ", [Name] "
                sSQL &= ", [DepotID] "
                sSQL &= ", [LicenseTypeID] "
                sSQL &= ", [CategoryID] "
                sSQL &= ", [Position] "
                sSQL &= ", [Comments] "
                sSQL &= ", [EmployeeNotes] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [EmployeeGroupID] "
                sSQL &= ", [StartDate] "
                sSQL &= ", [EndDate] "
                sSQL &= ", [Salary] "
                sSQL &= ", [Allowance] "
                sSQL &= ", [ContractID] "
                sSQL &= ", [AddressID] "
                sSQL &= ", [TelephoneNo] "
                sSQL &= ", [AltPhoneNo] "
                sSQL &= ", [EmailAddress] "
                sSQL &= ", [LicenseStateID] "
                sSQL &= ", [LicenseExpiryDate] "
                sSQL &= ", [LicenseCheckDate] "
                sSQL &= ", [DOB] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [MedCheckIntervalID] "
                sSQL &= ", [MedicalOKFlag] "
                sSQL &= ", [LastMedicalDate] "
                sSQL &= ", [NextMedicalDue] "
                sSQL &= ", [MedicalNotes] "
                sSQL &= ", [IndustryBFMAccr] "
                sSQL &= ", [AccreditationNo] "
                sSQL &= ", [AccreditationCourseID] "
                sSQL &= ", [DateIndustryAccred] "
                sSQL &= ", [CompanyBFMAccr] "
                sSQL &= ", [DateCompanyAccred] "
                sSQL &= ", [LicenceNo] "
                sSQL &= ", [GPSDriverID] "
                sSQL &= ", [GPSPinCode] "
                sSQL &= ", [GPSLastUpdated] "
                sSQL &= ", [Surname] "
                sSQL &= ", [FirstName] "
                sSQL &= ", [SubcontractorID] "
                sSQL &= ", [HourlyRate] "
                sSQL &= ", [LoginQuSetID] "
                sSQL &= ", [LogoffQuSetID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & .DepotID
                sSQL &= ", " & .LicenseTypeID
                sSQL &= ", " & .CategoryID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Position)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comments)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes)
                sSQL &= ", " & .Active
                ' This GetDate() sits in the fifth position after Active, matching [LastUpdated]
                ' in the column list.
                sSQL &= ", GetDate()"
                sSQL &= ", " & .EmployeeGroupID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", " & .Salary
                sSQL &= ", " & .Allowance
                sSQL &= ", " & .ContractID
                sSQL &= ", " & .AddressID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AltPhoneNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                sSQL &= ", " & .LicenseStateID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LicenseExpiryDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LicenseCheckDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DOB)
                sSQL &= ", " & .StatusID
                sSQL &= ", " & .MedCheckIntervalID
                sSQL &= ", " & .MedicalOKFlag
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastMedicalDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.NextMedicalDue)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MedicalNotes)
                sSQL &= ", " & .IndustryBFMAccr
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccreditationNo)
                sSQL &= ", " & .AccreditationCourseID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateIndustryAccred)
                sSQL &= ", " & .CompanyBFMAccr
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateCompanyAccred)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LicenceNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSDriverID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSPinCode)
                ' GPSLastUpdated is stamped at creation, so a new driver's GPS ID and PIN always
                ' carry a timestamp.
                sSQL &= ", GetDate() "
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Surname)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FirstName)
                sSQL &= ", " & .SubcontractorID
                sSQL &= ", " & .HourlyRate
                sSQL &= ", " & .LoginQuSetID
                sSQL &= ", " & .LogoffQuSetID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns, without running it, an UPDATE that sets one driver's StatusID to the Param ID that
    ''' clsParamVar.GetID finds for eStatus in the DRIVER_STATUS group. The statement ends with "; "
    ''' and a line break so several can be joined into one batch. For example, eStatus 2 resolving
    ''' to ID 57 for driver 10 gives "UPDATE [TMS_Driver] SET [StatusID] = 57 WHERE [ID] = 10;".
    ''' </summary>
    Public Shared Function GetSQL_SetDriverStatus(ByVal lDriverID As Long, ByVal eStatus As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lActiveStatusID As Long = clsParamVar.GetID(typConnection, "DRIVER_STATUS", eStatus, LANTAVIA.Enums.ReturnTypes.NumField1, False)
            sSQL = " UPDATE [TMS_Driver] SET [StatusID] = " & lActiveStatusID & " WHERE [ID] = " & lDriverID & "; " & vbCrLf
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Resolves a driver for an AdvancedTextBox by ID, employee number or name. On success it fills
    ''' the ByRef lID, sCode and sDescription and returns True. The result is False when no row
    ''' matches, more than one matches, or the query fails. An ID lookup ignores Active, so inactive
    ''' drivers can still be shown. Code and name searches see only active drivers.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim typConnection As LANTAVIA.Interfaces.IConnectionVars
            Dim clsManageParameters As New ManageParameters.clsManageParameters
            clsManageParameters.CentralHandler = chlHandler
            ' No connection is passed in here, so one is built from the handler's database and
            ' multilingual objects, letting the lookup share the same ML field rules as the Shared
            ' methods.
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, clsManageParameters)

            ' For code and name searches the query is wrapped so the filter applies to the
            ' language-resolved EmployeeNo and Name. TOP 2 is enough to tell a unique match from
            ' an ambiguous one without reading every match.
            If eSearch <> AdvancedTextBox.eSearchField.SearchedByID Then sSQL &= " SELECT TOP 2 * FROM ("

            sSQL &= " SELECT "
            sSQL &= "  [TMS_Driver].[ID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "EmployeeNo", "TMS_Driver", "TMS_Driver_ML", "EmployeeNo")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "TMS_Driver", "TMS_Driver_ML", "Name")
            sSQL &= " FROM [TMS_Driver] "
            sSQL &= " LEFT JOIN [TMS_Driver_ML] "
            sSQL &= " ON [TMS_Driver_ML].[DriverID] = [TMS_Driver].[ID]"
            sSQL &= " AND [TMS_Driver_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            If eSearch = AdvancedTextBox.eSearchField.SearchedByID Then
                sSQL &= " WHERE [TMS_Driver].[ID] = " & lID
            Else
                ' Active = 1 is applied inside the subquery, so only active drivers can match a
                ' code or name, which must equal sCode or sDescription exactly.
                sSQL &= " WHERE TMS_Driver.Active = " & 1
                sSQL &= " ) As [TMS_Driver] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.SearchedByCode
                        sSQL &= " EmployeeNo = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.SearchedByDescription
                        sSQL &= " Name = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select
            End If

            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Two rows mean the code or name is ambiguous, so nothing is filled in and the
                    ' caller gets False.
                    If dsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    sCode = dsData.Tables(0).Rows(0)("EmployeeNo")
                    sDescription = dsData.Tables(0).Rows(0)("Name")
                    ' ID is read last, after the code and name, so a successful lookup overwrites
                    ' all three ByRef values with the matched row.
                    lID = dsData.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, because every Select Case branch returns.
        Return False
    End Function

End Class
