Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Runtime
Imports System.Reflection
Imports DevExpress.XtraEditors
Imports LANTAVIA.Interfaces.Enums
Imports LANTAVIA.Interfaces
Imports System.Net
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters.DateTimeOffset
Imports DevExpress.XtraGrid
Imports cryptUtility
Imports System.Text.RegularExpressions
Imports System.ComponentModel.DataAnnotations

Partial Public Class clsCommonFunctions

#Region "Common Support Functions"

    '**************************************************************************
    '*  ROUTINE     : SetDepotDefaultByUser                                   *
    '*  PARAMETERS  : txtDepot – text box object od the actual depot          *
    '*  DESCRIPTION : Checks the user ID, if a default depot is set.          *
    '*                If yes, the Default Depot will be set within the        *
    '*                textbox (It will override the Param's depot)            *
    '*  ADDITIONAL INFO  : This function was created as the user                *
    '*                table has to be loaded elsewhere and we want to         *
    '*                keep all the user fields next to each other             *
    '**************************************************************************
    Public Shared Sub SetDepotDefaultByUser(ByRef txtDepot As AdvancedTextBox.AdvancedTextBox,
                                                 ByVal typUser As LANTAVIA.Entities.cls_User, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' The depot is filled only when the box is still empty (ID 0) and the user has a positive
        ' default, so a depot already chosen, for example from the parameters, is never replaced.
        Try
            '18/06/2012 change to INT coz when no default object is saved, VB replaces = 0
            Dim lDefaultDepotID As Integer = CInt(typUser.DefaultDepotID)
            '10/10/2012 add only if depot is not empty
            If txtDepot.ID = 0 And lDefaultDepotID > 0 Then
                ' The ID has to be set before PopulateDetails so the details are loaded for the
                ' user's default depot.
                txtDepot.ID = lDefaultDepotID
                txtDepot.PopulateDetails(0)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' 22-07-2021 overloaded to handle the new textbox control
    Public Shared Sub SetDepotDefaultByUser(ByRef txtDepot As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced,
                                                 ByVal typUser As LANTAVIA.Entities.cls_User, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' Same rule as the AdvancedTextBox overload: only an empty box is filled, and only from a
        ' positive default. Keep the two overloads in step.
        Try
            '18/06/2012 change to INT coz when no default object is saved, VB replaces = 0
            Dim lDefaultDepotID As Integer = CInt(typUser.DefaultDepotID)
            '10/10/2012 add only if depot is not empty
            If txtDepot.ID = 0 And lDefaultDepotID > 0 Then
                txtDepot.ID = lDefaultDepotID
                txtDepot.PopulateDetails(0)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ' 14/05/2018 
    ' 27/06/2018 Added Criteria that get passed
    '**************************************************************************
    '*  ROUTINE        : GenericPrintLANTAVIAForm                                  *
    '*  PARAMETERS     : sCriteriaProperty - name of the criteria property    *
    '*                 : lCriteriaValue - ID value of the criteria            *
    '*                 : pstSettings - optional printer settings              *
    '*                 : eDestination - default print option                  *
    '*  DESCRIPTION    : opens an instance of clsLANTAVIAForms, populates that     *
    '*                  selects the criteria and prints                       * 
    '*  ADDITIONAL INFO/WARNINGS  :                                           *
    '* MODIFIED -  16/07/2019 - Added print failure logging to assist         *
    ''*                                 in identifying missing/corrupt forms   *
    '**************************************************************************
    Public Shared Function GenericPrintLANTAVIAForm(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                     ByVal eReportItem As LANTAVIA.Enums.enumLANTAVIAFormsReportItem,
                                                     ByVal sCriteriaProperty As String,
                                                     ByVal lCriteriaValue As Long,
                                               Optional ByVal pstSettings As System.Drawing.Printing.PrinterSettings = Nothing,
                                               Optional ByVal eDestination As LANTAVIA.Enums.enumLANTAVIAFormsOutputDestination = 0,
                                               Optional ByVal NumberOfCopies As Integer = 1,
                                                  Optional ByVal lPrintFormID As Long = 0,
                                               Optional ByVal lstReplacements As List(Of cls_MELNEREX_Replacement) = Nothing) As Boolean
        ' Stays False when an exception is caught, so callers see a failed print.
        Dim bReturn As Boolean = False

        Try
            'If Printersettings has been specified then set the output destination as Printer.
            If Not pstSettings Is Nothing Then
                ' Passing printer settings forces printer output whatever eDestination the caller
                ' gave.
                eDestination = LANTAVIA.Enums.enumLANTAVIAFormsOutputDestination.Printer
            End If
            Dim rptForm As clsLANTAVIAForms
            ' A non-zero lPrintFormID is passed on only for SetByLANTAVIAFormSystem and Printer. For
            ' any other destination the form ID is ignored and the last branch is used.
            If eDestination = Enums.enumLANTAVIAFormsOutputDestination.SetByLANTAVIAFormSystem And lPrintFormID = 0 Then
                rptForm = New clsLANTAVIAForms(typConnection:=typConnection, eReportItem:=eReportItem)
            ElseIf eDestination = Enums.enumLANTAVIAFormsOutputDestination.SetByLANTAVIAFormSystem And Not lPrintFormID = 0 Then
                ' Standard LANTAVIA Forms Print method only accepts the ReportItem and the Output Destination. To prevent
                ' any other print methods from handling the reporting in a different way a PrintFormID is used to skip
                ' the standard methods and go straight to the print method
                rptForm = New clsLANTAVIAForms(typConnection:=typConnection, eReportItem:=eReportItem, eDestination:=eDestination, lPrintFormID:=lPrintFormID)
            ElseIf eDestination = Enums.enumLANTAVIAFormsOutputDestination.Printer And Not lPrintFormID = 0 Then
                rptForm = New clsLANTAVIAForms(typConnection:=typConnection, eReportItem:=eReportItem, eDestination:=eDestination, lPrintFormID:=lPrintFormID)
            Else
                rptForm = New clsLANTAVIAForms(typConnection:=typConnection, eReportItem:=eReportItem, eDestination:=eDestination)
            End If

            ' The key must be the exact criteria property name the selected form expects, and the
            ' ID is written under that name.
            rptForm.Criteria(sCriteriaProperty) = lCriteriaValue

            If lstReplacements Is Nothing Then
                ' Replacements is never left Nothing, so the form can read it without a null
                ' check.
                rptForm.Replacements = New List(Of cls_MELNEREX_Replacement)
            Else
                rptForm.Replacements = lstReplacements
            End If

            ' NOTE -  the use of sCriteriaProperty - this most be same name as the property being send in this function. 
            'This procedure is also inconsistent with other LoadFormData functions for other reports which set the Criteria property directly
            'This makes it difficult to navigate to or use the Dev Console to find a function that is used with particular reports
            If Not pstSettings Is Nothing Then
                ' The legacy argument order is the criteria value first, then the printer
                ' settings.
                rptForm.SetLegacyArguments(New Object() {lCriteriaValue, pstSettings})
                rptForm.PrinterSettings = pstSettings
            Else
                rptForm.SetLegacyArguments(New Object() {lCriteriaValue})
            End If

            ' NumberOfCopies defaults to 1 and is passed through without checks.
            rptForm.QuickCopyControl = NumberOfCopies

            bReturn = rptForm.Print()
            rptForm.Dispose()
            ' A failure is logged only when no print form was found (PrintFormID 0), which points
            ' to a missing or unusable form.
            If bReturn = False AndAlso rptForm.PrintFormID = 0 Then
                typConnection.chlHandler.LogError(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.GetMLMessage("clsCommonFunctions_1", eReportItem.ToString))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ' 18/11/2019
    '**************************************************************************
    '*  ROUTINE     : IsUniqueTextBox                                         *
    '*  PARAMETERS  : txtTextBoxToCheck – text box to check the contents of   *
    '*              : eFieldToCheck - enum to indicate which field to check   *
    '*                                (Stems from ParamVar)                   *
    '*              : lCustomerID   - ID of the customer that can be used to *
    '*                                check uniqueness                        *
    '*              : lblLabel      - optional label that can be populated   * 
    '*                                with a default value                    *
    '*  DESCRIPTION : Checks that the value entered in the text box contains *
    '*                is unique within the table. If not option to          *
    '*                continue is provided to the user.                     *
    '*  NOTE        : Overloaded in case Text Box is STDTextBox              *
    '**************************************************************************
    Public Shared Function IsUniqueTextBox(ByRef txtTextBoxToCheck As AdvancedTextBox.StdTextBox,
                                           ByVal eFieldToCheck As Enums.eUniqueFieldWarningFieldToCheck, ByVal lCustomerID As Long, ByVal lblLabel As Label, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lDatabaseRecordID As Long = 0) As Boolean

        ' Defaults to False. Every branch below sets it explicitly.
        Dim bFieldIsValid As Boolean

        Try
            ' Check the validity of the Unique field
            Dim eReturnType As Enums.eUniqueFieldWarningReturnType = clsUniqueFieldWarnings.CheckUniqueField(eFieldToCheck, txtTextBoxToCheck.Text, lCustomerID, typConnection, lDatabaseRecordID)
            Select Case eReturnType

                Case Enums.eUniqueFieldWarningReturnType.FieldIsValid
                    ' The field is valid to be used as is
                    bFieldIsValid = True

                ' Blank and non-overridable duplicates always block the save. Only an overridable
                ' duplicate asks the user.
                Case Enums.eUniqueFieldWarningReturnType.FieldDuplicateCanBeOverridden, Enums.eUniqueFieldWarningReturnType.FieldBlank, Enums.eUniqueFieldWarningReturnType.FieldDuplicateNotOverridable

                    ' Determine correct response based on the type of error
                    Dim strText As String
                    If eReturnType = Enums.eUniqueFieldWarningReturnType.FieldBlank Then
                        strText = "UniqueFieldMandatory"
                    Else
                        strText = "UniqueField"
                    End If

                    ' Show error message optionally allowing the User to overwrite the check
                    If eReturnType = Enums.eUniqueFieldWarningReturnType.FieldDuplicateCanBeOverridden Then
                        ' DefaultButton2 makes No the default, so pressing Enter keeps the check
                        ' in force. lblLabel is read only in this branch and the next one, so a
                        ' Nothing label fails only when a warning is shown, and that exception
                        ' returns False.
                        If typConnection.chlHandler.MLMsg_Handler(strText, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, lblLabel.Text, txtTextBoxToCheck.Text.Trim, "Continue Saving?") = vbNo Then
                            ' Focus goes back to the box so the user can correct the value right
                            ' away.
                            txtTextBoxToCheck.Focus()
                            bFieldIsValid = False
                        Else
                            bFieldIsValid = True
                        End If
                    Else
                        ' The error cannot be overridden
                        Dim sErrMessage As String
                        sErrMessage = If(eReturnType = Enums.eUniqueFieldWarningReturnType.FieldBlank, "Blanks not allowed.", "Duplicates not allowed.")
                        typConnection.chlHandler.MLMsg_Handler(strText, MsgBoxStyle.Exclamation, lblLabel.Text, txtTextBoxToCheck.Text.Trim, sErrMessage)
                        txtTextBoxToCheck.Focus()
                        bFieldIsValid = False
                    End If
                ' Any other result from CheckUniqueField lets the save continue.
                Case Else
                    ' unexpected error code returned
                    bFieldIsValid = True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception counts as invalid, so the save is blocked.
            bFieldIsValid = False
        End Try

        Return bFieldIsValid
    End Function

    '**************************************************************************
    '*  ROUTINE     : IsUniqueTextBox                                         *
    '*  PARAMETERS  : txtTextBoxToCheck – text box to check the contents of   *
    '*              : eFieldToCheck - enum to indicate which field to check   *
    '*                                (Stems from ParamVar)                   *
    '*              : lCustomerID   - ID of the customer that can be used to *
    '*                                check uniqueness                        *
    '*              : lblLabel      - optional label that can be populated   * 
    '*                                with a default value                    *
    '*              : lDatabaseRecordID - optional value that can be used in *
    '*                                the clause to exclude the value in the* 
    '*                                textbox if the clause was sent something*
    '*                                like the PK of the record making the   *
    '*                                textbox.                               *
    '*  DESCRIPTION : Checks that the value entered in the text box contains *
    '*                is unique within the table. If not option to          *
    '*                continue is provided to the user.                     *
    '**************************************************************************
    ' 21-07-2021 Overloaded to handle the new textbox types
    Public Shared Function IsUniqueTextBox(ByRef txtTextBoxToCheck As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox,
                                           ByVal eFieldToCheck As Enums.eUniqueFieldWarningFieldToCheck, ByVal lCustomerID As Long, ByVal lblLabel As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lDatabaseRecordID As Long = 0) As Boolean

        Dim bFieldIsValid As Boolean

        Try
            ' Check the validity of the Unique field
            Dim eReturnType As Enums.eUniqueFieldWarningReturnType = clsUniqueFieldWarnings.CheckUniqueField(eFieldToCheck, txtTextBoxToCheck.Text, lCustomerID, typConnection, lDatabaseRecordID)
            ' Same decision table as the StdTextBox overload. Change both together.
            Select Case eReturnType
                Case Enums.eUniqueFieldWarningReturnType.FieldIsValid
                    ' The field is valid to be used as is
                    bFieldIsValid = True
                Case Enums.eUniqueFieldWarningReturnType.FieldDuplicateCanBeOverridden, Enums.eUniqueFieldWarningReturnType.FieldBlank, Enums.eUniqueFieldWarningReturnType.FieldDuplicateNotOverridable
                    ' Determine correct response based on the type of error
                    Dim strText As String
                    If eReturnType = Enums.eUniqueFieldWarningReturnType.FieldBlank Then
                        strText = "UniqueFieldMandatory"
                    Else
                        strText = "UniqueField"
                    End If
                    ' Show error message optionally allowing the User to overwrite the check
                    If eReturnType = Enums.eUniqueFieldWarningReturnType.FieldDuplicateCanBeOverridden Then
                        ' No is the default answer, so Enter does not override the duplicate
                        ' warning.
                        If typConnection.chlHandler.MLMsg_Handler(strText, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, lblLabel.Text, txtTextBoxToCheck.Text.Trim, "Continue Saving?") = vbNo Then
                            txtTextBoxToCheck.Focus()
                            bFieldIsValid = False
                        Else
                            bFieldIsValid = True
                        End If
                    Else
                        ' The error cannot be overridden
                        Dim sErrMessage As String
                        sErrMessage = If(eReturnType = Enums.eUniqueFieldWarningReturnType.FieldBlank, "Blanks not allowed.", "Duplicates not allowed.")
                        typConnection.chlHandler.MLMsg_Handler(strText, MsgBoxStyle.Exclamation, lblLabel.Text, txtTextBoxToCheck.Text.Trim, sErrMessage)
                        txtTextBoxToCheck.Focus()
                        bFieldIsValid = False
                    End If
                ' Any unrecognised result counts as valid.
                Case Else
                    ' unexpected error code returned
                    bFieldIsValid = True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bFieldIsValid = False
        End Try
        Return bFieldIsValid
    End Function

    ' 09/07/2018
    '**************************************************************************
    '*  ROUTINE        : TruncateString                                       *
    '*  PARAMETERS     : sStringToTrim - text to be trimmed (if necessary)    *
    '*                 : iMaxLength - the required length of the text         * 
    '*  DESCRIPTION    : Similar to Systeminfo.Cutter when used to size text. * 
    '*                     For browse, property names etc.                     *
    '*  ADDITIONAL INFO/WARNINGS  :                                            *
    '**************************************************************************
    Public Shared Function TruncateString(sStringToTrim As String, iMaxLength As Integer, typConnection As IConnectionVars) As String
        Try
            ' Both Nothing and an empty string return an empty string, so callers never get
            ' Nothing back.
            If String.IsNullOrEmpty(sStringToTrim) Then
                Return String.Empty
            End If
            ' Example: "ABCDEFG" with iMaxLength 4 gives "ABCD". A negative iMaxLength makes
            ' Substring throw, and the catch returns an empty string.
            sStringToTrim = If(sStringToTrim.Length <= iMaxLength, sStringToTrim, sStringToTrim.Substring(0, iMaxLength))
            Return sStringToTrim
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return String.Empty
        End Try
    End Function

    '**************************************************************************
    '*  ROUTINE        : BitCountSparse                                       *
    '*  PARAMETERS     : iNumber - integer to check                           *
    '*  DESCRIPTION    : Faster alternative to BitCountRepeat                 *
    '* https://graphics.stanford.edu/~seander/bithacks.html                  *
    '*  ADDITIONAL NOTES : If an integer has n bits set, this will loop       *
    '*                     exactly n times                                    *
    '*  ADDITIONAL INFO/WARNINGS  :                                            *
    '**************************************************************************
    Public Shared Function BitCountSparse(iNumber As Integer)
        ' Each pass clears the lowest set bit. For example, 12 (1100) becomes 8 (1000) and then 0,
        ' which is two passes and a count of 2.
        Dim Counter As Integer = 0
        ' Zero and negative input skip the loop and return 0, so a sign bit is never counted.
        While iNumber > 0
            iNumber = iNumber And (iNumber - 1)
            Counter += 1
        End While
        Return Counter
    End Function

    ' 24/04/2014
    ' BR:2129
    ' This function returns the local IP address.
    Public Shared Function GetLocalIPAddress(typConnection As IConnectionVars, Optional eType As enumIPAddressType = enumIPAddressType.SysPrefDefault) As String
        Dim sIPAddress As String = ""
        Try
            'Retrieve from System Preferences  (eType=0)
            If eType = enumIPAddressType.SysPrefDefault Then
                ' Val returns 0 for an empty or non-numeric parameter, which lands on
                ' SysPrefDefault.
                Dim eTypeDefault As enumIPAddressType = Val(clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "LOG_IP_ADDRESS_TYPE", ReturnTypes.NumField1, False, False).ToString())
                'LANTAVIA_3_37989 - If Default IP address is empty in parameter or 0 then set both IP4(1) and IP6(2)    'LANTAVIA_3_37989
                If eTypeDefault = enumIPAddressType.SysPrefDefault Then eTypeDefault = enumIPAddressType.IPv4 Or enumIPAddressType.IPv6
                eType = eTypeDefault
            End If

            ' This is a bit test against zero, so it is true for both 1 and 3.
            If ((eType And enumIPAddressType.IPv4) <> enumIPAddressType.SysPrefDefault) Then
                ' Takes the first InterNetwork (IPv4) address from the host's DNS entry.
                sIPAddress = Dns.GetHostEntry(Dns.GetHostName()).AddressList.FirstOrDefault(Function(x) x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).ToString()
            End If

            If ((eType And enumIPAddressType.IPv6) <> enumIPAddressType.SysPrefDefault) Then
                ' The IPv6 part is the first InterNetworkV6 entry in the host's address list.
                Dim ipV6Address As IPAddress = Dns.GetHostEntry(Dns.GetHostName()).AddressList.FirstOrDefault(Function(x) x.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6)
                If ipV6Address Is Nothing Then
                    ' The host has no IPv6 address, so nothing is added.
                ElseIf sIPAddress = "" Then
                    sIPAddress = ipV6Address.ToString()
                Else
                    ' When both are requested, the result is "IPv4 (IPv6)".
                    sIPAddress += " (" + ipV6Address.ToString() + ")"
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' An empty string is returned when an exception was caught.
        Return sIPAddress
    End Function

    ' Updates the Numeric Field 1 value of the param to the value passed to the function
    Public Shared Function UpdateUniqueNumberPlaceHolderParam(sParamCode As String, lValueToSave As Long, typConnection As IConnectionVars) As Boolean
        ' Returns False when an exception is caught.
        UpdateUniqueNumberPlaceHolderParam = False
        Try
            Dim sSQL As String = ""
            sSQL = " UPDATE [Param] "
            ' Like the increment below, this update matches on CODE and the
            ' UNIQUE_NUMBER_PLACE_HOLDER param type.
            sSQL &= " SET [NumField1] = " & lValueToSave
            sSQL &= " WHERE "
            sSQL &= " [CODE] "
            sSQL &= " = "
            sSQL &= typConnection.dbcConnector.Str2SQL(sParamCode)
            sSQL &= " AND Param = 'UNIQUE_NUMBER_PLACE_HOLDER' "

            ' update the unique number. not using transactions as they cannot be used in this situation.
            UpdateUniqueNumberPlaceHolderParam = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetNextUniqueNumberPlaceHolderParam(sParamCode As String, ByRef lUniqueNumber As Long, typConnection As IConnectionVars) As Boolean
        ' Stays False on any failure. lUniqueNumber is only assigned after the increment succeeds.
        GetNextUniqueNumberPlaceHolderParam = False
        Try
            Dim sSQL As String = ""
            ' Increment the unique number by 1
            sSQL = " UPDATE [Param] "
            ' The increment happens in the database, so the new value is computed from the stored
            ' value and not from a copy held by this process.
            sSQL &= " SET [NumField1] = [NumField1] + 1"
            sSQL &= " WHERE "
            sSQL &= " [CODE] "
            sSQL &= " = "
            sSQL &= typConnection.dbcConnector.Str2SQL(sParamCode)
            ' Restricts the increment to rows of the UNIQUE_NUMBER_PLACE_HOLDER param type.
            sSQL &= " AND Param = 'UNIQUE_NUMBER_PLACE_HOLDER' "

            ' Insert the update record with the next unique number
            GetNextUniqueNumberPlaceHolderParam = typConnection.dbcConnector.BeginTransaction
            ' update the unique number
            If GetNextUniqueNumberPlaceHolderParam Then GetNextUniqueNumberPlaceHolderParam = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' pull the unique number
            If GetNextUniqueNumberPlaceHolderParam Then lUniqueNumber = CLng(Val(typConnection.prmParameters.GetParamID("UNIQUE_NUMBER_PLACE_HOLDER", LANTAVIA.Enums.SearchParam_Types.Details, sParamCode, LANTAVIA.Enums.SearchParam_SortByTypes.NumField1)))
            ' commit the data
            If GetNextUniqueNumberPlaceHolderParam Then GetNextUniqueNumberPlaceHolderParam = typConnection.dbcConnector.CommitTransaction

            ' A failure at any step rolls back the increment, so the stored number does not move.
            If Not GetNextUniqueNumberPlaceHolderParam Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Rolls back here too, so an exception in the middle of the transaction does not leave
            ' it open.
            typConnection.dbcConnector.RollbackTransaction()
        End Try
    End Function
#End Region

    ''moved from clsCommonEDI.vb
#Region "EDI"

    'This function updates the EDI_ProcessingLog table
    Public Shared Function UpdateEDIProcessingLog(eEDIType As eEDIProcessingType, dtsDataset As DataSet, typConnection As IConnectionVars) As Boolean

        ' Returns False for an empty type, an empty first table, or an exception.
        Dim bReturn As Boolean = False
        Dim strSql As String = ""

        Try
            'Validations
            ' 1. Check the EDI type is one of the three available
            If eEDIType = eEDIProcessingType.Empty Then
                ' The message shows the numeric value of the enum.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "Could not update table EDI_ProcessingLog, EDIType is " & eEDIType, MsgBoxStyle.Critical)
                Return False
            End If

            ' 2. Check if the dataset has any values
            If dtsDataset.Tables(0).Rows.Count = 0 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "Could not update table EDI_ProcessingLog, dataset was empty.", MsgBoxStyle.Critical)
                Return False
            End If

            ' we only want distinct Document IDs from the dataset. There are possibilities of the DO/GRN being listed more than once as parts could be ordered from multiple bays. Each part would have its own entry location
            For Each row As DataRow In dtsDataset.Tables(0).DefaultView.ToTable(True, "ID").Rows
                strSql &= " INSERT INTO EDI_ProcessingLog "
                strSql &= " (DocumentID, EDIType) "
                strSql &= " VALUES "
                ' The ID and the enum are concatenated as numbers, so each row writes one log
                ' entry for this EDI type.
                strSql &= "(" & row("ID") & "," & eEDIType & ")"
                strSql &= vbNewLine
            Next

            ' All inserts go to the database in one ExecSQL call, separated by new lines.
            bReturn = typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ' 10-11-2022    
    '**************************************************************************
    '*  ROUTINE     : GetTranslation                                          *
    '*  PARAMETERS  : sSearch - translation to search for in the parameters  *
    '*                IConnectionVars object                                  *
    '*  DESCRIPTION :                                                         *
    '*  ADDITIONAL INFO/WARNINGS  :                                           *
    '**************************************************************************
    Public Shared Function GetTranslation(sSearch As String, typConnection As IConnectionVars) As String
        Dim sReturnString As String = String.Empty
        Try
            Dim sTranslation As String = typConnection.prmParameters.GetParamID("TRANSLATIONS", Enums.SearchParam_Types.Details, sSearch, SearchParam_SortByTypes.TranslatedValue)
            ' A missing translation falls back to the search text, so the caller always gets
            ' something to display.
            If sTranslation = "" Then
                Return sSearch
            Else
                Return sTranslation
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This is reached only after an exception, and returns the value set when sReturnString
        ' was declared.
        Return sReturnString
    End Function

    ' WHEN GOING THROUGH GRID ID THERE IS NEED TO GET UOM TYPE ID
    Public Shared Function GetUOMType(typConnection As IConnectionVars, lUOMID As Long) As eUOMType
        Try
            ' Two-step lookup. The UOM param's NumField1 holds the ID of a UOM_TYPE param, whose
            ' NumField1 is the type.
            Dim lParamID As Long = Val(clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", Enums.ReturnTypes.ID, lUOMID, Enums.ReturnTypes.NumField1).ToString())
            Return Val(clsParamVar.GetValue(typConnection, "UOM_TYPE", Enums.ReturnTypes.ID, lParamID, Enums.ReturnTypes.NumField1).ToString())
        Catch ex As Exception
            ' There is no Return after the catch, so an error gives the enum's zero value.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Object Copy Functions - Public Share Functions"

    ''' <summary>
    ''' Copies public fields that match on both name and exact type. Reference values are assigned,
    ''' not cloned. The target instance passed in is returned. There is no Try here, so exceptions
    ''' go to the caller.
    ''' </summary>
    Public Shared Function CopyObjectFields(objCopyFrom As Object, objCopyTo As Object) As Object

        ' Get all the FieldInfos for each object
        Dim cFieldsFrom = objCopyFrom.GetType().GetFields.ToList()
        Dim cFieldsTo = objCopyTo.GetType().GetFields.ToList()

        ' cycle through the fieldsfrom fieldinfo variables
        For Each fieldFrom In cFieldsFrom
            'cycle through the fieldsto fieldinto variables comparing the fieldfrom and fieldto fields
            For Each fieldto In cFieldsTo  ' Can use detaillinks instead of cFieldsTo here
                'If BOTH the field name and field type are the same THEN it's a match, so copy!
                If fieldFrom.Name = fieldto.Name And fieldFrom.FieldType = fieldto.FieldType Then
                    ' Copies from the source into the target only. A field that does not match is
                    ' left as it was.
                    fieldto.SetValue(objCopyTo, fieldFrom.GetValue(objCopyFrom))
                End If
            Next
        Next
        Return objCopyTo
    End Function

    '--------------------------------------------------------------------------
    Public Shared Function CopyObjectMembers(objCopyFrom As Object, objCopyTo As Object) As Object

        ' Get all the MemberInfos for each object
        Dim cMembersFrom = objCopyFrom.GetType().GetMembers.ToList()
        ' GetMembers also returns methods, constructors and events. Only fields and properties are
        ' copied below.
        Dim cMembersTo = objCopyTo.GetType().GetMembers.ToList

        ' cycle through the MembersFrom MemberInfo variables
        For Each memberFrom In cMembersFrom
            ' Bug ID 5728 the System class don't have the boolean property and it
            ' is not valid to mess with a class from ther ware that heave not been 
            ' both Compiled together and decompiled together. 28/03/2014
            If memberFrom.Module.ToString = "CommonLanguageRuntimeLibrary" Then
                Continue For
            End If
            'cycle through the MembersTo membr variables comparing the MemberFrom and Memberto members
            For Each memberto In From x In cMembersTo Where x.Name = memberFrom.Name
                If memberto.Module.ToString = "CommonLanguageRuntimeLibrary" Then
                    Continue For
                End If
                ' This is a fudge to make FieldToProperty/PropertyToField work
                '  as the .MemberType returns differently for Field vrs Propery
                If memberFrom.MemberType = MemberTypes.Field Then
                    If memberto.MemberType = MemberTypes.Field Then
                        DirectCast(memberto, FieldInfo).SetValue(objCopyTo, DirectCast(memberFrom, FieldInfo).GetValue(objCopyFrom))
                    ElseIf memberto.MemberType = MemberTypes.Property Then
                        ' Read-only target properties are skipped, not treated as errors.
                        If DirectCast(memberto, PropertyInfo).CanWrite Then
                            DirectCast(memberto, PropertyInfo).SetValue(objCopyTo, DirectCast(memberFrom, FieldInfo).GetValue(objCopyFrom))
                        End If
                    End If
                ElseIf memberFrom.MemberType = MemberTypes.Property Then
                    ' Write-only source properties are skipped.
                    If DirectCast(memberFrom, PropertyInfo).CanRead Then
                        If memberto.MemberType = MemberTypes.Field Then
                            DirectCast(memberto, FieldInfo).SetValue(objCopyTo, DirectCast(memberFrom, PropertyInfo).GetValue(objCopyFrom))
                        ElseIf memberto.MemberType = MemberTypes.Property Then
                            If DirectCast(memberto, PropertyInfo).CanWrite Then
                                DirectCast(memberto, PropertyInfo).SetValue(objCopyTo, DirectCast(memberFrom, PropertyInfo).GetValue(objCopyFrom))
                            End If
                        End If
                    End If
                End If
            Next
        Next
        Return objCopyTo
    End Function

    '--------------------------------------------------------------------------
    Public Shared Function CopyObjectProperties(objCopyFrom As Object, objCopyTo As Object) As Object
        ' 02/07/2014 Not fully working as DocHeader/DocDetail Types are saved by LANTAVIA. Keeping Code here for reference.
        ' Get all the PropertyInfos for each object
        Dim cPropertiesFrom = objCopyFrom.GetType().GetProperties.ToList()
        Dim cPropertiesTo = objCopyTo.GetType().GetProperties.ToList()

        ' cycle through the propertiesfrom propertyinfo variables
        For Each propertyfrom In cPropertiesFrom
            'cycle through the propertiesto propertyinfo variables comparing the propertyfrom and propertyto names
            For Each propertyto In cPropertiesTo
                'If BOTH the property name and type are the same THEN it's a match, so copy!
                If propertyfrom.Name = propertyto.Name And propertyfrom.PropertyType = propertyto.PropertyType Then
                    ' Reads the value from the source property and writes it to the matching
                    ' property on the target.
                    propertyto.SetValue(objCopyTo, propertyfrom.GetValue(objCopyFrom))
                End If
            Next
        Next
        Return objCopyTo
    End Function

    '--------------------------------------------------------------------------
    Public Shared Function GetObjectFromName(objObjectToSearch As Object, sClassName As String) As Object

        ' Get all the PropertyInfos for each object
        Dim cProperties = objObjectToSearch.GetType().GetProperties.ToList()

        ' cycle through the propertiesfrom propertyinfo variables
        For Each propertyToSearch In cProperties
            'If the property name matches return
            If propertyToSearch.Name.ToString = sClassName Then
                ' Properties are searched before fields, so a property wins over a field with the
                ' same name. The match is exact and case-sensitive.
                Return propertyToSearch.GetValue(objObjectToSearch)
            End If
        Next

        Dim cFields = objObjectToSearch.GetType().GetFields.ToList()
        For Each fieldToSearch In cFields
            'If the field name matches return
            If fieldToSearch.Name.ToString = sClassName Then
                Return fieldToSearch.GetValue(objObjectToSearch)
            End If
        Next
        ' Returns Nothing when no member matches. A matching member that holds Nothing gives the
        ' same result.
        Return Nothing

    End Function

#End Region

End Class
