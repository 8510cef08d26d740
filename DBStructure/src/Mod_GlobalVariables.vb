' Holds the process-wide state for this library and fills it from the database and the config
' file. Either Initialise overload runs SetLanguageObject, SetPrintingMargin and
' SetTestingModeInfo in that order, and sets bInitialised only when all three return without
' throwing. The first two report and swallow their own errors, while SetTestingModeInfo reports
' and rethrows. Language, culture and date/time formats are placed on the connection's handler,
' and the language IDs are copied into sysInfo. gDebugMode and gLog are filled from the app
' settings when the module is first used, and LogData writes through them.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CommonLibrary
Imports Twilio
Imports System.Configuration
Imports System.Reflection
Imports System.Globalization
Imports Winsock
Imports ClientSpecificInterface

Public Module Mod_GlobalVariables

    Friend gcmlFunction As New CommonFunctions
    ''' <summary>
    ''' Set only by the Initialise overload that takes a client object; the other overload leaves it
    ''' as it was.
    ''' </summary>
    Friend gcsiClient As Library
    Public gEncryption As New CommonLibrary.Encryption("CommonLibrary.Encryption")
    ''' <summary>
    ''' Nothing until SetWinsockClient stores a client here.
    ''' </summary>
    Public gwskClient As Winsock.Winsock
    Public sysInfo As SysInfoType

    ''' <summary>
    ''' Module field initialisers run in declaration order on first use of the module, so the debug
    ''' flag is read from the config file before the log below is created.
    ''' </summary>
    Public gDebugMode As Boolean = GetDebugMode()
    ''' <summary>
    ''' The log's path comes from the DEBUG_PATH setting; GetPath gives an empty string when the key
    ''' is missing or reading the config fails.
    ''' </summary>
    Public gLog As New LogSystem.TextFileLog(GetPath)

    ''' <summary>
    ''' Set True at the end of either Initialise, after all three setup steps; an exception that
    ''' reaches Initialise's Catch leaves it False.
    ''' </summary>
    Public bInitialised As Boolean = False

    ''' <summary>
    ''' The purpose of this Sub is to set the Language object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetLanguageObject(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' Any error below is reported through the handler and swallowed, so Initialise goes on to
        ' the next setup step even when the language load fails.
        Try
            With typConnection.chlHandler

                'Instantiate the Language object if it has not yet been instantiated
                If .Language Is Nothing Then
                    .Language = New CentralHandlerLibrary.clsLanguage
                End If

                'Create a Hashtable for the time and date formats
                If .Language.Formats Is Nothing Then
                    .Language.Formats = New Hashtable
                Else
                    ' Clearing keeps the same Hashtable instance; if the formats query below fails
                    ' or returns no rows, the table is left empty.
                    .Language.Formats.Clear()
                End If

                'Load the Language file from the Language object
                Dim dtsDataset As DataSet = _
                        clsLanguage.Search_Language(typConnection, "WHERE ID = 1")

                ' The culture comes from the language row with ID 1; only a False (non-empty)
                ' result sets it, so an empty or failed lookup leaves the culture unchanged
                ' without reporting anything.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                    'Set the CultureInfo object
                    .Language.CurrentCulture = New CultureInfo(dtsDataset.Tables(0).Rows(0)("CultureInfoName").ToString, False)
                End If

                'Load in the Formats for Time and Date.  These are used in
                'converting these formats into SQL Server readable from whatever
                'standard is being used
                Dim sSQL As String = clsLanguage.GetSQL_Formats(1, typConnection)

                Dim dtsFormats As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                ' Error reports the connector's last exception, and any result other than False
                ' leaves Formats empty.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFormats)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case LANTAVIA.Enums.TrueFalseErrorType.False

                        For i As Integer = 0 To dtsFormats.Tables(0).Rows.Count - 1
                            With dtsFormats.Tables(0).Rows(i)
                                ' Assigning through the indexer means a Name that appears twice
                                ' keeps the FormatString of the later row, instead of throwing as
                                ' Add would.
                                typConnection.chlHandler.Language.Formats(.Item("Name").ToString) = .Item("FormatString").ToString
                            End With
                        Next

                End Select

                ' The languages and the current and default language IDs that the screens read
                ' from sysInfo.
                clsLanguage.LoadSystemlanguages(sysInfo.Languages, typConnection)
                sysInfo.CurrentLanguageID = .Language.CurrentLanguageID
                sysInfo.DefaultLanguageID = .Language.DefaultLanguageID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' The client object is cast to Library first; a wrong type throws into the Catch, which
    ''' reports it and rethrows before any setup step runs.
    ''' </summary>
    Public Sub Initialise(ByVal csiClient As Object, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try

            gcsiClient = CType(csiClient, ClientSpecificInterface.Library)
            SetLanguageObject(typConnection)
            SetPrintingMargin(typConnection)
            SetTestingModeInfo(typConnection, True)

            bInitialised = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Unlike the other overload, this one rethrows, so the caller also sees a failure
            ' after it has been reported.
            Throw

        End Try


    End Sub

    ''' <summary>
    ''' Creates a Multilingual.Processor on the connection when it has none, never touches
    ''' gcsiClient, and swallows errors after reporting them.
    ''' </summary>
    Public Sub Initialise(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try

            If typConnection.mlpProcessor Is Nothing Then
                typConnection.mlpProcessor = New Multilingual.Processor
            End If
            SetLanguageObject(typConnection)
            SetPrintingMargin(typConnection)
            ' A throw from SetTestingModeInfo is reported twice: once in its own Catch and again
            ' in the Catch below.
            SetTestingModeInfo(typConnection, True)

            bInitialised = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    Public Sub SetTestingModeInfo(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bForceReloadParam As Boolean = False)
        Try
            ' Runs only while testing mode is on; once a call switches it off, later calls return
            ' at once and cannot switch it back on.
            If Not clsTestingMode.TestingMode Then
                Exit Sub
            End If

            ' Val of a missing or non-numeric LIVE_MODE text is 0, which keeps testing mode on; a
            ' value of "1" gives 1, so TestingMode becomes False, yet the test addresses below are
            ' still loaded.
            clsTestingMode.TestingMode = Val(clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "LIVE_MODE", ReturnTypes.TextField1, False, False)) = 0
            Dim senderEmail As String = ""
            Dim receiverEmail As String = ""

            senderEmail = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "TEST_EMAIL_SENDER", ReturnTypes.TextField1, False, False).Trim
            receiverEmail = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "TEST_EMAIL_RECEIVER", ReturnTypes.TextField1, False, False).Trim

            ' Blank settings leave the existing sender and receiver untouched.
            If Not senderEmail = "" Then
                clsTestingMode.Email.Sender = senderEmail
            End If
            If Not receiverEmail = "" Then
                clsTestingMode.Email.Receiver = receiverEmail
            End If
            ' Only the SMS lookups honour bForceReloadParam; the other parameters here always pass
            ' False for it.
            clsTestingMode.SMSReceiver = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "TEST_SMS_RECEIVER", ReturnTypes.TextField1, bForceReloadParam, False).Trim
            If String.IsNullOrEmpty(clsTestingMode.SMSReceiver) Then
                ' Falls back to the Description column of the same parameter when TextField1 is
                ' blank.
                clsTestingMode.SMSReceiver = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "TEST_SMS_RECEIVER", ReturnTypes.Description, bForceReloadParam, False).Trim
            End If
            Dim strColour As String = ""
            ' Green is used when the colour setting is blank.
            Dim foreColour As Color = Color.Green
            strColour = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "TEST_SERVER_INFO_COLOUR", ReturnTypes.TextField1, False, False).Trim
            If Not strColour = "" Then
                foreColour = clsCommonFunctions.GetColour(strColour, typConnection)
            End If
            clsTestingMode.ServerInfo.ServerInfoFontColour = foreColour
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Throw
        End Try
    End Sub

    Public Sub SetPrintingMargin(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' Without a connector or a parameter set, the current margins are kept and no error is
            ' raised.
            If IsNothing(typConnection.dbcConnector) Then
                Exit Sub
            End If
            If IsNothing(typConnection.prmParameters) Then
                Exit Sub
            End If
            Dim DefaultSetting As New clsDefaultValueVar(typConnection, "PRINTING_MARGIN")
            ' Val turns a missing or non-numeric value into 0, and the Double is rounded into an
            ' Integer: "12.5" becomes 12 and "12.7" becomes 13.
            Dim MarginLeft As Integer = Val(DefaultSetting.GetValue("LEFT", EnumReturnValue.RETURN_STRING))
            Dim MarginRight As Integer = Val(DefaultSetting.GetValue("RIGHT", EnumReturnValue.RETURN_STRING))
            Dim MarginTop As Integer = Val(DefaultSetting.GetValue("TOP", EnumReturnValue.RETURN_STRING))
            Dim MarginBottom As Integer = Val(DefaultSetting.GetValue("BOTTOM", EnumReturnValue.RETURN_STRING))
            ' Only positive values replace a margin, so 0 or a negative number keeps the current
            ' Print_Preview setting.
            If MarginLeft > 0 Then
                Print_Preview.PrintingMargin.Left = MarginLeft
            End If
            If MarginBottom > 0 Then
                Print_Preview.PrintingMargin.Bottom = MarginBottom
            End If
            If MarginRight > 0 Then
                Print_Preview.PrintingMargin.Right = MarginRight
            End If
            If MarginTop > 0 Then
                Print_Preview.PrintingMargin.Top = MarginTop
            End If
            ' Unlike the margins, the hide flag is always overwritten.
            Print_Preview.PrintingMargin.HideEmailAsButton = DefaultSetting.GetValue_HideValue("HIDE_EMAILAS_BUTTON")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub SetWinsockClient(ByVal wskClient As Winsock.Winsock, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            gwskClient = wskClient
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the table one level deep: ICloneable values get their own Clone, the four listed List
    ''' types are copied into new lists because List(Of T) is not ICloneable, and any other value,
    ''' including Nothing, is shared with the source. Keys are always shared.
    ''' </summary>
    Public Function DeepClone(ByVal hstTable As Hashtable) As Hashtable
        Dim newHashTable As New Hashtable
        For Each dicEnry As DictionaryEntry In hstTable
            If TypeOf dicEnry.Value Is ICloneable Then
                newHashTable.Add(dicEnry.Key, DirectCast(dicEnry.Value, ICloneable).Clone)
            ElseIf TypeOf dicEnry.Value Is List(Of Long) Then
                newHashTable.Add(dicEnry.Key, (From p As Long In DirectCast(dicEnry.Value, List(Of Long)) Select p).ToList)
            ElseIf TypeOf dicEnry.Value Is List(Of Integer) Then
                newHashTable.Add(dicEnry.Key, (From p As Integer In DirectCast(dicEnry.Value, List(Of Integer)) Select p).ToList)
            ElseIf TypeOf dicEnry.Value Is List(Of Double) Then
                newHashTable.Add(dicEnry.Key, (From p As Double In DirectCast(dicEnry.Value, List(Of Double)) Select p).ToList)
            ElseIf TypeOf dicEnry.Value Is List(Of Decimal) Then
                newHashTable.Add(dicEnry.Key, (From p As Decimal In DirectCast(dicEnry.Value, List(Of Decimal)) Select p).ToList)
            Else
                newHashTable.Add(dicEnry.Key, dicEnry.Value)
            End If
        Next
        Return newHashTable
    End Function


    Public Function GetDebugMode() As Boolean
        Const DEBUG As String = "DEBUG"

        Try
            ' The comparison is case-sensitive, so only the exact text TRUE turns debug mode on;
            ' "true" or a missing key gives False.
            If GetAppSetting(DEBUG) = "TRUE" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetPath() As String
        Const DEBUG As String = "DEBUG_PATH"

        Try
            Return GetAppSetting(DEBUG)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function GetAppSetting(ByVal key As String) As String
        ' Opens the .config file that sits beside this assembly's own file, found from the
        ' location of the assembly running this code.
        Dim configFile = ConfigurationManager.OpenExeConfiguration(New Uri(Assembly.GetExecutingAssembly().Location).LocalPath)
        Dim setting = configFile.AppSettings.Settings(key)
        ' A missing key and an empty value both come back as String.Empty, so callers cannot tell
        ' them apart.
        If setting IsNot Nothing Then
            Dim strValue = setting.Value
            If Not String.IsNullOrEmpty(strValue) Then
                Return strValue
            End If
        End If
        Return String.Empty
    End Function

    Public Sub LogData(ByVal sData As String)
        ' Writes only in debug mode, and any failure while writing is ignored, so logging never
        ' interrupts the caller.
        Try
            If gDebugMode Then
                gLog.WriteLog(sData)
            End If
        Catch ex As Exception

        End Try
    End Sub
End Module
