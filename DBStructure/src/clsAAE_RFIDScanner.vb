' Drives a serial-port RFID reader by building hex command frames, sending them through one
' CommMgr shared by every instance, and turning the reader's space-separated hex replies into
' cls_AAE_RFIDMessage objects. The constructor sets the line settings, reads an optional port list
' from "ComPort Settings.txt", and probes candidate ports with the serial-number command until one
' answers. Each public Cmd_ method takes the same path: SetMessage builds the frame, WriteMessage
' sends it, IncomingMessage polls for a reply, and GetIncomingData checks the frame layout and
' fills fields according to the message type. Exceptions inside the methods, apart from the
' Dispose pair, go to the error handler on the connection variables rather than reaching the
' caller.
Imports LANTAVIA.Entities
Imports System.Threading
Imports System.IO

''' <summary>
''' Wraps one reader connection. Frames are hex text: a fixed header (AAE, PART1), a four-digit
''' command code, PART2, a one-byte length, then either PART4 straight away or PART3, the data and
''' PART4.
''' </summary>
Public Class clsAAE_RFIDScanner
    Implements IDisposable


    ''' <summary>
    ''' Shared, so it is created only by the first instance and every later instance reuses it,
    ''' together with the connection variables and port state that first instance gave it.
    ''' </summary>
    Private Shared CommMgr As clsCommManager
    ''' <summary>
    ''' Kept per instance so each catch block can reach chlHandler.Err_Handler.
    ''' </summary>
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars


#Region "Properties and Variables"
    ''' <summary>
    ''' Five display colours, one per entry, held as a fixed array.
    ''' </summary>
    Private MessageColor() As Color = New Color() {Color.Blue, Color.Green, Color.Black, Color.Orange, Color.Red}

    ''' <summary>
    ''' Used only as a list that CommMgr.SetPortNameValues fills with port names; the constructor
    ''' walks its Items to choose which ports to probe, and Dispose releases it.
    ''' </summary>
    Private cboPorts As ComboBox

    ''' <summary>
    ''' Line settings are strings because CommMgr takes them as strings; the constructor assigns
    ''' them before any port is opened, so every probe uses the same settings.
    ''' </summary>
    Private Const PARITY As String = "None"
    Private Const STOPBITS As String = "One"
    Private Const DATABITS As String = "8"
    Private Const BAUDRATE As String = "36000"

    ''' <summary>
    ''' Set only after a port has been opened and has answered the serial-number probe, and cleared
    ''' by ClosePort. PortName trusts this cached flag, while PortOpen refreshes it from CommMgr.
    ''' </summary>
    Private _bPortOpen As Boolean = False
    ''' <summary>
    ''' Becomes True once the settings file lists at least one Port entry; from then on the
    ''' constructor probes only the listed ports instead of every port in cboPorts.
    ''' </summary>
    Private _bAvailablePorts As Boolean = False
    ''' <summary>
    ''' Keyed by port name, with the same name stored as the value. A lookup of an unlisted name
    ''' returns Nothing, which CStr turns into an empty string.
    ''' </summary>
    Private _hstAvailablePorts As New Hashtable


    ''' <summary>
    ''' Frame markers shared by SetMessage, which writes them, and GetIncomingData, which checks
    ''' them at fixed character offsets: AAE at 0-5, PART1 at 6-7, PART2 at 12-13, then PART3 or
    ''' PART4 at 16-17. ZERO doubles as an empty length byte and as the "00" setting value.
    ''' </summary>
    Const AAE As String = "414145"
    Const PART1 As String = "01"
    Const PART2 As String = "02"
    Const PART3 As String = "03"
    Const PART4 As String = "04"
    Const ZERO As String = "00"

    ''' <summary>
    ''' Command codes go into the frame at characters 8-11. GetIncomingData reads the same four
    ''' characters from a reply and picks its Select Case branch on them, so a reply is matched to
    ''' its request only through this code.
    ''' </summary>
    Public Const GETSERIALNO As String = "0101"
    Public Const GETREADERTYPE As String = "0102"
    Public Const GETHARDWAREREV As String = "0103"
    Public Const GETSOFTWAREREV As String = "0104"
    Public Const GETBOOTLOADERREV As String = "0105"
    Public Const GETCURRENTSTATE As String = "0107"
    Public Const GETSTATUSREG As String = "0108"

    Public Const GETATTENUATION As String = "0201"
    Public Const GETFREQUENCY As String = "0204"
    Public Const GETSENSITIVITY As String = "0203"

    Public Const REBOOT As String = "0301"
    Public Const SETHEARTBEAT As String = "0302"
    Public Const SETANTENNA As String = "0303"
    Public Const SETATTENUATION As String = "0304"
    Public Const SETFREQUENCY As String = "0305"
    Public Const SETSENSITIVITY As String = "0306"
    Public Const FACTORYSETTINGS As String = "0320"
    Public Const SAVESETTINGS As String = "0321"
    Public Const SETPARAM As String = "0330"
    Public Const GETPARAM As String = "0331"

    ''' <summary>
    ''' Tag commands. The parser only decodes INVSINGLE and INVCYCLIC replies fully; the read,
    ''' write, lock, kill and custom codes get a fixed "not currently supported" text.
    ''' </summary>
    Public Const INVSINGLE As String = "5001"
    Public Const INVCYCLIC As String = "5002"
    Public Const READFROMTAG As String = "5003"
    Public Const WRITETOTAG As String = "5004"
    Public Const LOCKTAG As String = "5005"
    Public Const KILLTAG As String = "5006"
    Public Const CUSTOMTAG As String = "5010"

    ''' <summary>
    ''' These codes are never sent by this class. They only appear in replies and are parsed in
    ''' GetIncomingData, where their branches set Result themselves.
    ''' </summary>
    Public Const HEARTBEATINTERUPT As String = "9001"
    Public Const INVCYCLICINTERUPT As String = "9002"
    Public Const STATECHGINTERUPT As String = "9003"
    Public Const STATUSREGCHGINTERUPT As String = "9004"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Order matters: the manager must exist and have its line settings before LoadPortsFromFile
    ''' decides which ports count, and both must be in place before OpenPort probes anything. If no
    ''' port answers, the instance stays usable, but PortOpen reports False and PortName returns "".
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            ' Only the first construction in the process creates the manager; later calls with
            ' different connection variables still talk through the manager built from the first
            ' ones.
            If CommMgr Is Nothing Then
                CommMgr = New clsCommManager(typConnection)
            End If

            _typConnection = typConnection

            ' A throwaway ComboBox acts as the container SetPortNameValues fills with port names;
            ' it is never shown.
            cboPorts = New System.Windows.Forms.ComboBox()
            CommMgr.SetPortNameValues(cboPorts)

            CommMgr.Parity = PARITY
            CommMgr.StopBits = STOPBITS
            CommMgr.DataBits = DATABITS
            CommMgr.BaudRate = BAUDRATE

            ' Must run before the loop below, because it sets _bAvailablePorts and fills
            ' _hstAvailablePorts, and those decide which ports are probed.
            LoadPortsFromFile()

            'now open the first available port
            For Each varPort As Object In cboPorts.Items
                ' With a port list, unlisted ports are skipped. Without one, every port is tried
                ' in cboPorts order. Either way the loop stops at the first port that answers the
                ' probe. Example: cboPorts holds COM1, COM3 and the file lists only COM3, so COM1
                ' is skipped and COM3 is probed.
                If _bAvailablePorts Then
                    ' An unlisted name gives Nothing from the Hashtable, and CStr turns that into
                    ' "", which marks the port as skipped.
                    If CStr(_hstAvailablePorts(varPort.ToString)) = "" Then
                        Continue For
                    Else : If OpenPort(varPort.ToString) Then
                            Exit For
                        End If
                    End If
                Else : If OpenPort(varPort.ToString) Then
                        Exit For
                    End If
                End If
            Next
        Catch objException As Exception
            ' Construction never throws to the caller through this path; a failure leaves the
            ' instance with whatever state was reached, often with no port open.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try


    End Sub

#End Region

    ''' <summary>
    ''' Opens a port and checks that a reader is really attached by sending the serial-number
    ''' command. The port counts as open only if that reply parses into a non-empty ResponseData,
    ''' that is, an eight-character serial number. If an exception occurs, the function's default
    ''' value False is returned.
    ''' </summary>
    Private Function OpenPort(ByVal sPortName As String) As Boolean

        OpenPort = False

        Try
            ' The manager is shared, so setting PortName here changes the port for every instance.
            CommMgr.PortName = sPortName

            If CommMgr.OpenPort() Then
                ' The probe runs through the full send-and-poll path, so each candidate port can
                ' take up to the six polls of IncomingMessage before it is rejected. A reply that
                ' is missing, malformed or of another type leaves ResponseData empty, and the port
                ' is closed again.
                If Cmd_GetSerialNo().ResponseData = "" Then
                    CommMgr.ClosePort()
                Else
                    ' Clears anything else the reader sent after the probe reply, so the next
                    ' command does not read a stale message.
                    CommMgr.ClearIncomingMessage()
                    _bPortOpen = True
                End If
            End If

            ' Returns the cached flag rather than a local result; the constructor stops probing on
            ' the first True.
            Return _bPortOpen

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Reads "ComPort Settings.txt" from the current working directory. If the file is missing the
    ''' method returns at once and every port stays eligible. Lines have the form "[Group] value";
    ''' only the group "Port" is used, and each listed port is added to _hstAvailablePorts.
    ''' </summary>
    Friend Sub LoadPortsFromFile()

        Dim i As Int32

        Dim sFileLines As String = ""
        Dim sFileLinesArray() As String
        Dim sFileLine As String = ""
        Dim sValue As String = ""
        Dim sGroup As String = ""
        Dim iRemark As Integer

        Try

            ' A missing file is a normal case, not an error; _bAvailablePorts stays False.
            If File.Exists("ComPort Settings.txt") Then

                Dim srMngFile As StreamReader
                ' The whole file is read at once and the reader is closed before any parsing, so
                ' the file is released even if a later line fails to parse.
                srMngFile = New StreamReader(File.Open("ComPort Settings.txt", FileMode.Open))
                sFileLines = CStr(srMngFile.ReadToEnd)
                srMngFile.Close()

            Else
                'no file exists, don't do anything, so just get out of here using the default properties
                Exit Sub
            End If

            ' Splits on carriage-return plus line-feed pairs and keeps empty entries; the empty
            ' ones are skipped below.
            sFileLinesArray = sFileLines.Split({vbNewLine}, StringSplitOptions.None)

            For i = 0 To sFileLinesArray.Length - 1
                sFileLine = sFileLinesArray(i)
                ' Strips any line-feed characters left in an entry after the split.
                sFileLine = sFileLine.Replace(vbLf, "")

                If sFileLine = "" Then
                    Continue For
                End If

                ' InStr is 1-based, so for "[Port] COM3" the bracket is found at position 6.
                iRemark = InStr(sFileLine, "]")
                If iRemark > 0 Then
                    ' Drops the opening character and stops before the bracket: with iRemark 6,
                    ' Substring(1, 4) gives "Port". A line whose first character is "]" gives a
                    ' negative length, throws, and ends the whole loop through the catch block.
                    sGroup = sFileLine.Substring(1, iRemark - 2)
                    ' Skips the bracket and one more character, so "[Port] COM3" yields "COM3".
                    ' Without the space, "[Port]COM3" would yield "OM3".
                    sValue = sFileLine.Substring(iRemark + 1)
                Else
                    sGroup = ""
                    sValue = ""
                End If


                ' Other groups are read but ignored. Duplicate Port lines just overwrite the same
                ' key.
                If sGroup = "Port" Then
                    _hstAvailablePorts.Item(sValue) = sValue
                    _bAvailablePorts = True
                End If

            Next

        Catch objException As Exception
            ' An error here leaves only the ports read so far in the list, and _bAvailablePorts
            ' reflects just those.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try


    End Sub

#Region "Property Members"

    ''' <summary>
    ''' Refreshes the cached flag from the manager each time it is read, so a port closed elsewhere
    ''' is reported correctly and PortName sees the change afterwards.
    ''' </summary>
    Public ReadOnly Property PortOpen() As Boolean
        Get
            ' The manager is shared, so this reflects the port state of every instance, not only
            ' this one.
            _bPortOpen = CommMgr.IsPortOpen
            Return _bPortOpen
        End Get
    End Property
    ''' <summary>
    ''' Uses the cached flag without refreshing it; read PortOpen first if the port may have closed
    ''' since.
    ''' </summary>
    Public ReadOnly Property PortName() As String
        Get
            If _bPortOpen Then
                Return CommMgr.PortName
            Else : Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Passes straight through to the shared manager, so the value may come from another instance's
    ''' traffic.
    ''' </summary>
    Public ReadOnly Property Message() As String
        Get
            Message = CommMgr.Message
        End Get
    End Property
    ''' <summary>
    ''' Reads the manager's Type, the value WriteMessage sets to Normal before each send.
    ''' </summary>
    Public ReadOnly Property MessageType() As String
        Get
            MessageType = CommMgr.Type
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Before closing, sends the cyclic inventory command with setting "00" and waits for its
    ''' reply, then clears the buffer so nothing from this session is left behind. The flag is
    ''' cleared even if the port was already closed.
    ''' </summary>
    Public Sub ClosePort()
        Try
            If CommMgr.IsPortOpen Then
                Dim typMessage As cls_AAE_RFIDMessage
                ' Goes through the full command path, so the close waits up to the IncomingMessage
                ' polling time for the reader to answer. The returned message is not examined.
                typMessage = Cmd_InvCyclic(ZERO)
                ' Must come before ClosePort so that any reply or interrupt still buffered is
                ' discarded rather than read later.
                CommMgr.ClearIncomingMessage()
                CommMgr.ClosePort()
            End If
            ' Runs whether or not the port was open, but is skipped if an exception occurs above.
            _bPortOpen = False
        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

    End Sub

    'Low level access to the communication manager
    Public Function GetMessage(Optional ByVal iCheckCount As Int32 = 5, Optional ByVal iSleep As Int32 = 100) As cls_AAE_RFIDMessage

        ' Reads whatever reply or interrupt is waiting, without sending anything first, using the
        ' same polling and parsing as the Cmd_ methods. With the defaults it polls up to six
        ' times, 100 ms apart. It returns a blank message when nothing arrives.
        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            typMessage = IncomingMessage(iCheckCount, iSleep)
        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Also used by OpenPort as the probe. A valid reply has four data bytes, and ResponseData
    ''' becomes them joined by dashes, for example "12-34-56-78".
    ''' </summary>
    Public Function Cmd_GetSerialNo() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETSERIALNO)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            ' Result is only ever set to True here, never cleared. A reply of another type keeps
            ' whatever Result the parser gave it, and some interrupt branches set it to True, so
            ' callers should check MessageType as well as Result.
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETSERIALNO Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' The reply is laid out like the serial number: four data bytes joined by dashes in
    ''' ResponseData, and "Invalid Reader Type" unless exactly eight data characters arrive.
    ''' </summary>
    Public Function Cmd_GetReaderType() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETREADERTYPE)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETREADERTYPE Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Of the four reply bytes, only the last two are used, shown as "cc.dd" in ResponseData.
    ''' </summary>
    Public Function Cmd_GetHardwareRev() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETHARDWAREREV)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETHARDWAREREV Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' All four reply bytes are used as two dotted pairs, labelled App and Kernal in ResponseData.
    ''' </summary>
    Public Function Cmd_GetSoftwareRev() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETSOFTWAREREV)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETSOFTWAREREV Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Formatted like the hardware revision: only the third and fourth data bytes appear, joined by
    ''' a dot.
    ''' </summary>
    Public Function Cmd_GetBootLoaderRev() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETBOOTLOADERREV)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETBOOTLOADERREV Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' The one-byte reply goes into Status, not ResponseData, so ResponseData stays "" for this
    ''' command.
    ''' </summary>
    Public Function Cmd_GetCurrentState() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETCURRENTSTATE)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETCURRENTSTATE Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' The four reply bytes are copied into ResponseData unchanged, as eight hex characters without
    ''' separators.
    ''' </summary>
    Public Function Cmd_GetStatusRegister() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETSTATUSREG)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETSTATUSREG Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Expects seven data bytes. The parser writes the status byte and two two-byte values into
    ''' ProcessedMessage only; ResponseData stays "".
    ''' </summary>
    Public Function Cmd_GetAttenuation() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETATTENUATION)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETATTENUATION Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' The parser accepts between 6 and 26 data characters and lists each three-byte frequency
    ''' entry in ProcessedMessage.
    ''' </summary>
    Public Function Cmd_GetFrequency() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETFREQUENCY)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETFREQUENCY Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Expects seven data bytes: a status byte and three two-byte values, written into
    ''' ProcessedMessage, with Status also filled.
    ''' </summary>
    Public Function Cmd_GetSensitivity() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(GETSENSITIVITY)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETSENSITIVITY Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Sends the reboot frame without waiting. Nothing is read back here, so a later GetMessage or
    ''' command call may pick up whatever the reader sent in reply.
    ''' </summary>
    Public Sub Cmd_Reboot()

        Try
            ' The frame has no data: AAE, PART1, "0301", PART2, "00", PART4.
            WriteMessage(SetMessage(REBOOT))

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Sends SETHEARTBEAT with a one-byte setting, so the reply is matched against SETHEARTBEAT.
    ''' Only "00" or "01" are accepted; anything else, including Nothing, returns a message whose
    ''' IncomingMessage is "Invalid Setting" and sends nothing.
    ''' </summary>
    Public Function Cmd_GetHeartbeat(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            ' Both comparisons must fail for rejection. Example: "01" matches PART1 and is sent;
            ' "1" matches neither and is rejected.
            If sSetting <> ZERO And sSetting <> PART1 Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(SETHEARTBEAT, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                ' The parser also sets Result to True for a two-character SETHEARTBEAT reply, so
                ' either step can raise the flag.
                If .MessageType = SETHEARTBEAT Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Accepts only "00" or "01", the same rule as the heartbeat setting, and sends it as a single
    ''' data byte. The reply status byte ends up in Status.
    ''' </summary>
    Public Function Cmd_SetAntenna(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            ' Exact string comparison, so case and padding matter: " 01" is rejected.
            If sSetting <> ZERO And sSetting <> PART1 Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(SETANTENNA, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = SETANTENNA Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Takes a setting of four hex characters, which SetMessage sends with length byte "02".
    ''' Example: "0100" produces the frame 414145 01 0304 02 02 03 0100 04, written without spaces.
    ''' </summary>
    Public Function Cmd_SetAttenuation(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            ' A Nothing setting throws on Trim; the catch block reports it and the blank message
            ' created at the start is returned.
            If sSetting.Trim.Length <> 4 Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(SETATTENUATION, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = SETATTENUATION Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Any non-blank setting is sent as is; its byte length comes from the character count halved,
    ''' so an odd count loses its last half byte in the length field.
    ''' </summary>
    Public Function Cmd_SetFrequency(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            ' Only blank input is rejected; the content is not checked as hex.
            If sSetting.Trim = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(SETFREQUENCY, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = SETFREQUENCY Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' The reply is expected to carry three bytes: a status byte into Status and a two-byte value
    ''' into ResponseData.
    ''' </summary>
    Public Function Cmd_SetSensitivity(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            If sSetting.Trim = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(SETSENSITIVITY, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = SETSENSITIVITY Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Sends the command with no data; the reply's status byte goes into Status.
    ''' </summary>
    Public Function Cmd_FactorySettings() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(FACTORYSETTINGS)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = FACTORYSETTINGS Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Sends the command with no data; the reply's single status byte goes into Status.
    ''' </summary>
    Public Function Cmd_SaveSettings() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(SAVESETTINGS)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = SAVESETTINGS Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' The setting is sent as is after a blank check; the reply is a one-byte status.
    ''' </summary>
    Public Function Cmd_SetParam(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            If sSetting.Trim = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(SETPARAM, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = SETPARAM Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' The reply carries a status byte, a size byte and that many parameter bytes, which the parser
    ''' copies into ResponseData.
    ''' </summary>
    Public Function Cmd_GetParam(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            If sSetting.Trim = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(GETPARAM, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = GETPARAM Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' A reply with three data bytes means no tag; a longer one has one tag ID read from a fixed
    ''' offset and returned in ResponseData, dash-separated.
    ''' </summary>
    Public Function Cmd_InvSingle() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            'set and send the message
            sMessage = SetMessage(INVSINGLE)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = INVSINGLE Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Accepts only "00" or "01". ClosePort calls it with "00" before closing. Tags reported
    ''' afterwards arrive as INVCYCLICINTERUPT messages that GetMessage can read.
    ''' </summary>
    Public Function Cmd_InvCyclic(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            ' Rejected settings return without touching the port.
            If sSetting <> ZERO And sSetting <> PART1 Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(INVCYCLIC, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = INVCYCLIC Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Only an empty setting is rejected (Nothing also compares equal to "" in VB). The reply is
    ''' recognised by type, but its data is not decoded.
    ''' </summary>
    Public Function Cmd_ReadFromTag(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            ' Plain comparison with no Trim, unlike the set commands, so a setting of spaces is
            ' sent.
            If sSetting = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(READFROMTAG, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = READFROMTAG Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Same checks as Cmd_ReadFromTag; the reply gets the fixed "not currently supported" text in
    ''' ProcessedMessage, while Result still follows the type match.
    ''' </summary>
    Public Function Cmd_WriteToTag(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            If sSetting = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(WRITETOTAG, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = WRITETOTAG Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Same checks and reply handling as the other undecoded tag commands.
    ''' </summary>
    Public Function Cmd_LockTag(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            If sSetting = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(LOCKTAG, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = LOCKTAG Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Same checks and reply handling as the other undecoded tag commands.
    ''' </summary>
    Public Function Cmd_KillTag(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            If sSetting = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(KILLTAG, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = KILLTAG Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Same checks and reply handling as the other undecoded tag commands.
    ''' </summary>
    Public Function Cmd_CustomTag(ByVal sSetting As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sMessage As String = ""

            If sSetting = "" Then
                typMessage = New cls_AAE_RFIDMessage
                typMessage.IncomingMessage = "Invalid Setting"
                Return typMessage
            End If

            'set and send the message
            sMessage = SetMessage(CUSTOMTAG, sSetting)
            WriteMessage(sMessage)

            'get the response
            typMessage = IncomingMessage()
            With typMessage
                .OutgoingMessage = sMessage
                If .MessageType = CUSTOMTAG Then .Result = True
            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

#End Region

#Region "Low Level Communications"

    ''' <summary>
    ''' Builds a frame as one unspaced hex string. Without data: AAE, PART1, code, PART2, "00",
    ''' PART4, giving 18 characters. With data, the length byte and PART3 come before the data. Also
    ''' switches the shared manager to hex transmission, so the frame must be built before
    ''' WriteMessage is called.
    ''' </summary>
    Private Function SetMessage(ByVal sMessageType As String, Optional ByVal sMessage As String = "") As String

        SetMessage = ""

        Try
            Dim iLength As Int32 = 0
            Dim sHexLength As String = ""

            ' The length byte counts bytes, taken as data characters divided by two.
            iLength = sMessage.Length

            ' SetMessage is the function's return variable and starts at "", so each line appends
            ' the next field.
            SetMessage &= AAE
            SetMessage &= PART1
            SetMessage &= sMessageType
            SetMessage &= PART2
            ' An empty setting sends "00" and no PART3 at all, matching the zero-length check in
            ' GetIncomingData.
            If iLength = 0 Then
                SetMessage &= ZERO
            Else
                ' Integer division, then two hex digits. Example: "0100" has 4 characters, so 4 \
                ' 2 = 2 and Right("02", 2) = "02". Right keeps only the last two digits, so 256
                ' bytes would become "00".
                sHexLength = Right("0" & Hex(iLength \ 2), 2)
                SetMessage &= sHexLength
                SetMessage &= PART3
                SetMessage &= sMessage
            End If
            SetMessage &= PART4

            ' Set on every build, so a send after SetMessage always goes out in hex mode even if
            ' another caller changed the mode in between.
            CommMgr.CurrentTransmissionType = CType(clsCommManager.TransmissionType.Hex, clsCommManager.TransmissionType)

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Marks the outgoing message as Normal on the shared manager and hands the hex text to
    ''' WriteData; no reply is read here.
    ''' </summary>
    Private Sub WriteMessage(ByVal sMessage As String)

        Try
            CommMgr.Type = CType(clsCommManager.MessageType.Normal, clsCommManager.MessageType)
            CommMgr.WriteData(sMessage)

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Polls the manager up to iCheckCount + 1 times, sleeping iSleep milliseconds between polls
    ''' but not before the first. With the defaults that is 6 polls and at most 5 sleeps, about 500
    ''' ms. The first non-empty string is parsed; if none arrives a blank message is returned. The
    ''' calling thread blocks for the whole wait.
    ''' </summary>
    Private Function IncomingMessage(Optional ByVal iCheckCount As Int32 = 5, Optional ByVal iSleep As Int32 = 100) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim i As Int32 = 0
            Dim sMessage As String = ""

            ' Stops on either condition. Example: with iCheckCount 5, i runs 0 to 5 and the loop
            ' ends when i reaches 6.
            Do Until i > iCheckCount Or sMessage <> ""
                ' Skipping the sleep on the first pass lets a reply that is already waiting be
                ' returned without delay.
                If i > 0 Then
                    Thread.Sleep(iSleep)
                End If
                sMessage = CommMgr.GetIncomingMessage()
                i += 1
            Loop

            ' A blank object means no reply; its fields stay at their defaults, so callers such as
            ' OpenPort see an empty ResponseData.
            If sMessage = "" Then
                typMessage = New cls_AAE_RFIDMessage
            Else : typMessage = GetIncomingData(sMessage)
            End If
        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' A single check with no waiting, using LookIncomingMessage instead of GetIncomingMessage; a
    ''' non-empty result is parsed the same way as in IncomingMessage.
    ''' </summary>
    Private Function CheckMessage() As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Dim sMessage As String = ""

        Try
            ' Only one look and no retries, so a reply still in transit yields a blank message.
            sMessage = CommMgr.LookIncomingMessage()
            If sMessage = "" Then
                typMessage = New cls_AAE_RFIDMessage
            Else : typMessage = GetIncomingData(sMessage)
            End If
        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Public access to clearing the shared manager's incoming buffer; it affects every instance,
    ''' since they share one manager.
    ''' </summary>
    Public Sub ClearMessage()
        Try
            CommMgr.ClearIncomingMessage()

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Validates a reply and decodes it. The text must be hex bytes separated by spaces. After the
    ''' spaces are removed, fixed offsets hold AAE (0-5), PART1 (6-7), the message type (8-11),
    ''' PART2 (12-13), the length byte (14-15) and PART3 or PART4 (16-17). Each failure sets
    ''' ProcessedMessage and returns early with the fields filled so far. If all checks pass, the
    ''' Select Case decodes IncomingData by type.
    ''' </summary>
    Private Function GetIncomingData(ByVal sIncomingMessage As String) As cls_AAE_RFIDMessage

        Dim typMessage As New cls_AAE_RFIDMessage

        Try
            Dim sIHexMessage As String = ""

            'Load the typMessage with the new message
            With typMessage

                'start with empty message and response data
                .ProcessedMessage = ""
                ' Reset first, so any early return or unmatched type leaves ResponseData as ""
                ' rather than unset; OpenPort relies on that to reject a port.
                .ResponseData = ""

                'save this message
                .IncomingMessage = sIncomingMessage

                ' Fewer than nine space-separated pieces cannot hold the nine header bytes; an
                ' unspaced string counts as one piece and is rejected here.
                If .IncomingMessage.Split(" ").Count < 9 Then
                    .ProcessedMessage = "Invalid Message Format"
                    Return typMessage
                Else
                    ' Parsing from here works on character offsets in the unspaced string, two
                    ' characters per byte. MessageLength counts those characters.
                    sIHexMessage = .IncomingMessage.Replace(" ", "")
                    .MessageLength = sIHexMessage.Length
                End If

                'check for full string
                If .MessageLength < 18 Then
                    ' Eighteen characters is the shortest valid frame: the eight header bytes plus
                    ' PART4 for a zero-length reply.
                    .ProcessedMessage = "Invalid Message Length"
                    Return typMessage
                End If

                'check for initial message parts
                If sIHexMessage.Substring(0, 6) <> AAE Then
                    ' Checked before the type is read, so a reply with the wrong header leaves
                    ' MessageType unset.
                    .ProcessedMessage = "Message Part Missing"
                    Return typMessage
                End If
                If sIHexMessage.Substring(6, 2) <> PART1 Then
                    .ProcessedMessage = "Message Part Missing"
                    Return typMessage
                End If

                'get message type
                .MessageType = sIHexMessage.Substring(8, 4)

                'check for next message parts
                If sIHexMessage.Substring(12, 2) <> PART2 Then
                    ' MessageType is already set when this fails, so the caller can still see
                    ' which command the reply claimed to be.
                    .ProcessedMessage = "Message Part Missing"
                    Return typMessage
                End If

                'get data length
                .DataLength = CInt("&H00" & sIHexMessage.Substring(14, 2)) * 2

                'check for zero length data
                If .DataLength = 0 Then
                    ' A zero length byte must be followed directly by PART4 at 16-17; no PART3 is
                    ' expected in that case.
                    .IncomingData = ""
                    ' Trailing characters after this PART4 are not checked.
                    If sIHexMessage.Substring(16, 2) = PART4 Then
                        'this is ok and nothing more to process
                    Else
                        .ProcessedMessage = "Message Part Missing"
                        Return typMessage
                    End If

                Else

                    'check for minimum bytes available
                    If .MessageLength < .DataLength + 20 Then
                        ' Requires DataLength + 20 characters, the header (18), data and
                        ' closing 04 (2) added up. Example: 4 data bytes (8 characters) need
                        ' at least 28 characters here.
                        .ProcessedMessage = "Invalid Message Length"
                        Return typMessage
                    End If

                    'check x03 and get incoming data
                    If sIHexMessage.Substring(16, 2) <> PART3 Then
                        ' A non-empty reply must carry PART3 before its data, mirroring
                        ' SetMessage.
                        .ProcessedMessage = "Message Part Missing"
                        Return typMessage
                    Else
                        'check for min length
                        If .MessageLength < .DataLength + 20 Then
                            ' Repeats the bound checked just above, so this branch is never taken
                            ' once that earlier check has passed.
                            .ProcessedMessage = "Invalid Message Length"
                            Return typMessage
                        Else
                            ' Data starts right after PART3. Example: "41 41 45 01 01 01 02 04 03
                            ' 12 34 56 78 04" has length byte "04", so DataLength is 8, and
                            ' IncomingData becomes "12345678".
                            .IncomingData = sIHexMessage.Substring(18, .DataLength)
                        End If
                    End If

                    ' The closing marker must sit right after the data; in the example above it is
                    ' at 26-27. Bytes after it are ignored.
                    If sIHexMessage.Substring(.DataLength + 18, 2) <> PART4 Then
                        .ProcessedMessage = "Message Part Missing"
                        Return typMessage
                    End If

                End If

                ' Each branch checks DataLength, which is in hex characters, not bytes, against
                ' the layout for that type. An unlisted type passes through with only the header
                ' fields and IncomingData set. A length field that claims more than the data holds
                ' throws on Substring; the catch returns the message partly filled.
                Select Case .MessageType

                    ' For the example data "12345678", ResponseData becomes "12-34-56-78" and
                    ' ProcessedMessage "Serial No.: 12-34-56-78".
                    Case GETSERIALNO 'Get Serial No.- valid response
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Serial No."
                        Else

                            ' ResponseData was reset to "" above, so appending builds the value
                            ' from nothing.
                            .ResponseData &= .IncomingData.Substring(0, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(2, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(4, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Serial No.: " & .ResponseData

                        End If

                    Case GETREADERTYPE 'Get Reader Type - valid response
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Reader Type"
                        Else

                            .ResponseData &= .IncomingData.Substring(0, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(2, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(4, 2) & "-"
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Reader Type: " & .ResponseData

                        End If

                    Case GETHARDWAREREV 'Get Hardware Rev - valid response
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Hardware Revision"
                        Else
                            ' The first two data bytes are skipped. Data "00000102" gives "01.02".
                            .ResponseData &= .IncomingData.Substring(4, 2) & "."
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Hardware Revision: " & .ResponseData
                        End If

                    Case GETSOFTWAREREV 'Get Software Rev - valid response
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Software Revision"
                        Else
                            ' ResponseData begins with a space and the App label, then two dotted
                            ' pairs. Data "01020304" gives " App:-01.02 Kernal:-03.04".
                            .ResponseData &= " App:-"
                            .ResponseData &= .IncomingData.Substring(0, 2) & "."
                            .ResponseData &= .IncomingData.Substring(2, 2)
                            .ResponseData &= " Kernal:-"
                            .ResponseData &= .IncomingData.Substring(4, 2) & "."
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Software Revision: " & .ResponseData

                        End If

                    Case GETBOOTLOADERREV 'Get Boot Loader Rev - valid response
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Boot Loader Revision"
                        Else
                            .ResponseData &= .IncomingData.Substring(4, 2) & "."
                            .ResponseData &= .IncomingData.Substring(6, 2)

                            .ProcessedMessage = "Boot Loader Revision: " & .ResponseData

                        End If

                    ' DataLength 2 means one byte, which is stored in Status only.
                    Case GETCURRENTSTATE 'Get Current State- valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Current State"
                        Else

                            ' Status is appended to, but each reply gets a new message object, so
                            ' it holds just this byte.
                            .Status &= .IncomingData.Substring(0, 2)

                            .ProcessedMessage = "Current State: " & .Status

                        End If

                    Case GETSTATUSREG 'Get Status Register- valid response
                        If .DataLength <> 8 Then
                            .ProcessedMessage = "Invalid Status Register"
                        Else

                            .ResponseData &= .IncomingData.Substring(0, 8)

                            .ProcessedMessage = "Status Register: " & .ResponseData

                        End If

                    ' Fourteen characters make seven bytes: a status byte and two four-character
                    ' values at offsets 2 and 6. The last two bytes are not shown. Status is not
                    ' filled in this branch.
                    Case GETATTENUATION 'Get Attenuation - valid response
                        If .DataLength <> 14 Then
                            .ProcessedMessage = "Invalid Attenuation"
                        Else

                            .ProcessedMessage = "Attenuation: "
                            .ProcessedMessage &= " Status "
                            .ProcessedMessage &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage &= " Max "
                            .ProcessedMessage &= .IncomingData.Substring(2, 4)
                            .ProcessedMessage &= " Current "
                            .ProcessedMessage &= .IncomingData.Substring(6, 4)

                        End If

                    Case GETFREQUENCY 'Get Frequency - valid response
                        'Example: 0204 1A 00 02C6B00308B4200C71EE01 2A C3 C4 10 C3 EA 42 01 02C6E4 13 02C707
                        If .DataLength < 6 Or .DataLength > 26 Then
                            ' The upper bound of 26 characters fits the four header bytes plus at
                            ' most three six-character entries.
                            .ProcessedMessage = "Invalid Frequency"
                        Else
                            ' Only the status byte goes into Status; the rest of the decoded
                            ' values are used only in the ProcessedMessage text.
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Frequency: Status "
                            .ProcessedMessage &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage &= " Mode "
                            .ProcessedMessage &= .IncomingData.Substring(2, 2)
                            .ProcessedMessage &= " Max Freq. "
                            .ProcessedMessage &= .IncomingData.Substring(4, 2)
                            .ProcessedMessage &= " Count "
                            .ProcessedMessage &= .IncomingData.Substring(6, 2)
                            ' The entry count is taken from the reply itself, not from DataLength,
                            ' so a count larger than the data throws on Substring.
                            Dim iCount As Integer = CInt("&H00" & .IncomingData.Substring(6, 2))
                            For i As Integer = 1 To iCount
                                .ProcessedMessage &= " Freq " & i.ToString
                                ' Entry i starts at character 8 + (i - 1) * 6. With a count of 3,
                                ' the entries are read from 8-13, 14-19 and 20-25, which needs
                                ' DataLength 26.
                                .ProcessedMessage &= .IncomingData.Substring(8 + ((i - 1) * 6), 6)
                            Next

                        End If

                    ' Seven bytes: a status byte, then three four-character values at offsets 2, 6
                    ' and 10.
                    Case GETSENSITIVITY 'Get Sensitivity - valid response
                        If .DataLength <> 14 Then
                            .ProcessedMessage = "Invalid Sensitivity"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Sensitivity: Status "
                            .ProcessedMessage &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage &= " Max "
                            .ProcessedMessage &= .IncomingData.Substring(2, 4)
                            .ProcessedMessage &= " Min "
                            .ProcessedMessage &= .IncomingData.Substring(6, 4)
                            .ProcessedMessage &= " Current "
                            .ProcessedMessage &= .IncomingData.Substring(10, 4)
                        End If

                    ' One status byte. This branch and a few others also set Result, while most
                    ' command branches leave that to the calling Cmd_ method.
                    Case SETHEARTBEAT 'Set Heartbeat - valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Heartbeat"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Heartbeat: Status " & .Status
                            ' Set here whatever command was pending, so a heartbeat reply read by
                            ' another Cmd_ call still arrives with Result True.
                            .Result = True
                        End If

                    Case SETANTENNA 'Set Antenna - valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Antenna"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Antenna: Status " & .Status
                        End If

                    Case SETATTENUATION 'Set Attenuation - valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Atennuation"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Atennuation: Status " & .Status
                            .Result = True
                        End If

                    Case SETFREQUENCY 'Set Frequency - valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Frequency"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Frequency: Status " & .Status
                        End If

                    ' Three bytes, unlike the other set commands: a status byte, then the two-byte
                    ' value the reader reports back in ResponseData.
                    Case SETSENSITIVITY 'Set Sensitivity - valid response
                        If .DataLength <> 6 Then
                            .ProcessedMessage = "Invalid Set Sensitivity"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            ' Offsets 2-5 hold the value the reader reports, labelled "Actual" in
                            ' ProcessedMessage.
                            .ResponseData &= .IncomingData.Substring(2, 4)
                            .ProcessedMessage = "Sensitivity: Status " & .Status
                            .ProcessedMessage &= " Actual " & .ResponseData
                        End If

                    Case FACTORYSETTINGS 'Factory Settings - valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Factory Settings"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Factory Settings: Status " & .Status

                        End If

                    Case SAVESETTINGS 'Save Settings - valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Save Settings"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Save Settings: Status " & .Status

                        End If

                    Case SETPARAM 'Set Params - valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Set Param"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Set Param: Status " & .Status
                        End If

                    Case GETPARAM 'Get Params - valid response
                        If .DataLength < 4 Then
                            ' Fewer than four characters cannot hold both the status byte and the
                            ' size byte.
                            .ProcessedMessage = "Invalid Get Param"
                        Else
                            ' Offsets 0-1 hold the status byte, 2-3 the parameter size in bytes,
                            ' and the parameter follows from 4.
                            .Status &= .IncomingData.Substring(0, 2)
                            Dim iSize As Integer
                            ' Same conversion as the header length: a hex text literal, doubled to
                            ' get characters. Example: size "02" gives 4 characters.
                            iSize = CInt("&H00" & .IncomingData.Substring(2, 2)) * 2
                            ' With data "000212AB", Status is "00" and ResponseData "12AB". A size
                            ' larger than the remaining data throws.
                            .ResponseData &= .IncomingData.Substring(4, iSize)
                            .ProcessedMessage = "Get Param: Status " & .Status
                            .ProcessedMessage &= " Size " & .IncomingData.Substring(2, 2)
                            .ProcessedMessage &= " Param " & .ResponseData
                        End If

                    ' Data layout: status, ID count, packet ID count, tag info length, start, ID
                    ' length, then the tag ID from offset 12.
                    Case INVSINGLE 'INVSINGLE - valid response
                        ' Anything shorter than the fixed six-byte prefix is either a no-tag reply
                        ' or rejected.
                        If .DataLength < 12 Then
                            ' Exactly three bytes is treated as the reader reporting no tag in
                            ' range, not as an error.
                            If .DataLength = 6 Then
                                .ProcessedMessage = "No Tag Read"
                            Else
                                .ProcessedMessage = "Invalid Inventory Single"
                            End If
                        Else
                            .Status &= .IncomingData.Substring(0, 2)

                            'only support a single tag id at this time
                            Dim iTagLength As Integer = CInt("&H00" & .IncomingData.Substring(10, 2)) * 2
                            ' Only the first tag ID is taken. Example: ID length "04" gives 8
                            ' characters, so "AABBCCDD" becomes "AA-BB-CC-DD" in ResponseData.
                            .ResponseData &= Separate(.IncomingData.Substring(12, iTagLength), "-")

                            .ProcessedMessage = "Inventory Single: Status " & .Status
                            .ProcessedMessage &= " ID Count " & .IncomingData.Substring(2, 2)
                            .ProcessedMessage &= " Packet ID Count " & .IncomingData.Substring(4, 2)
                            .ProcessedMessage &= " TagInfo Length " & .IncomingData.Substring(6, 2)
                            .ProcessedMessage &= " Start " & .IncomingData.Substring(8, 2)
                            .ProcessedMessage &= " ID Length " & .IncomingData.Substring(10, 2)
                            .ProcessedMessage &= vbNewLine & vbTab & " Tag ID " & .ResponseData
                        End If

                    Case INVCYCLIC 'INVCYCLIC - valid response
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Inventory Cyclic"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Inventory Cyclic: Status " & .Status
                        End If


                    ' The type is recognised, but its data is not decoded; only this fixed text is
                    ' set.
                    Case READFROMTAG 'READFROMTAG - valid response
                        '5003 00 0011 030302270001FE0207007B918A5F14
                        .ProcessedMessage = "READFROMTAG not currently supported"
                    Case WRITETOTAG 'WRITETOTAG - valid response
                        '5004 00 0011 030302270001FE0207007B918A5F14
                        .ProcessedMessage = "WRITETOTAG not currently supported"
                    Case LOCKTAG 'LOCKTAG - valid response
                        '5005 00 0011 030302270001FE0207007B918A5F14
                        .ProcessedMessage = "LOCKTAG not currently supported"
                    Case KILLTAG 'KILLTAG - valid response
                        '5006 00 0011 030302270001FE0207007B918A5F14
                        .ProcessedMessage = "KILLTAG not currently supported"
                    Case CUSTOMTAG 'CUSTOMTAG - valid response
                        '5010 00 0011 030302270001FE0207007B918A5F14
                        .ProcessedMessage = "CUSTOMTAG not currently supported"

                    ' A one-byte interrupt payload. Result is set here because no Cmd_ method ever
                    ' asks for this type.
                    Case HEARTBEATINTERUPT 'HEARTBEATINTERUPT - valid response
                        '9001 00 0004 03 01 00
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid Heartbeat Interupt"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "Heartbeat Interupt: Status " & .Status
                            .Result = True
                        End If

                    Case INVCYCLICINTERUPT 'INVCYCLICINTERUPT - valid response
                        '9002 02 0011 03 03 02270001FE0207007B918A5F 14
                        '9002 02 ---- ## ## ############################# ##
                        Dim iBufferLength As Integer
                        ' No overall length check in this branch; the ID length byte at offsets
                        ' 2-3 decides how much is read, and a value too large for the data throws.
                        iBufferLength = CInt("&H00" & .IncomingData.Substring(2, 2)) * 2
                        ' The tag ID starts at offset 4. Example: ID length "03" reads 6
                        ' characters, so "0A0B0C" becomes "0A-0B-0C".
                        .ResponseData &= Separate(.IncomingData.Substring(4, iBufferLength), "-")
                        .ProcessedMessage = "Inventory Cyclic Interupt: Start " & .IncomingData.Substring(0, 2)
                        .ProcessedMessage &= " ID Length " & .IncomingData.Substring(2, 2)
                        .ProcessedMessage &= " Tag ID " & .ResponseData

                        ' Always set for this type, so a caller polling with GetMessage can tell a
                        ' decoded tag report by Result together with MessageType.
                        .Result = True

                    Case STATECHGINTERUPT 'STATECHGINTERUPT - valid response
                        '9003 00 0004 03 01 23
                        If .DataLength <> 2 Then
                            .ProcessedMessage = "Invalid State Change Interupt"
                        Else
                            .Status &= .IncomingData.Substring(0, 2)
                            .ProcessedMessage = "State Change Interupt: Status " & .Status
                            .Result = True
                        End If

                    Case STATUSREGCHGINTERUPT 'STATUSREGCHGINTERUPT - valid response
                        '9004 00 000A 03 08 0467000301402000
                        .Status &= .IncomingData.Substring(0, .DataLength)
                        ' Status holds the entire data field here, not just the first byte,
                        ' because the branch copies DataLength characters.
                        .ProcessedMessage = "Status Register Change Interupt: Status " & .Status
                        .Result = True

                End Select

            End With

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return typMessage

    End Function

    ''' <summary>
    ''' Splits text into chunks of iChars characters joined by sSeparator; a last chunk shorter than
    ''' iChars is kept whole. Example: "AABBC" with "-" gives "AA-BB-C". A zero chunk size or an
    ''' empty separator returns the input unchanged.
    ''' </summary>
    Private Function Separate(ByVal sData As String, Optional ByVal sSeparator As String = " ", Optional ByVal iChars As Int32 = 2) As String

        Dim sOut As String = ""

        Try
            Dim i As Integer = 0

            ' Guards the Step below; a step of 0 would never advance.
            If iChars = 0 Or sSeparator.Length = 0 Then
                Return sData
            End If

            Dim iLength As Integer
            iLength = sData.Length
            ' With "AABBC" (length 5) and iChars 2, i takes 0, 2 and 4.
            For i = 0 To iLength - 1 Step iChars
                ' True only for the final partial or exact chunk. For length 5 the threshold is 2,
                ' so at i = 4 Substring(4, 1) takes "C" instead of reading past the end.
                If i > iLength - iChars - 1 Then
                    sOut &= sData.Substring(i, iLength - i) & sSeparator
                Else : sOut &= sData.Substring(i, iChars) & sSeparator
                End If
            Next

            ' Trims the separator left after the last chunk. Empty input leaves sOut as "", this
            ' Substring throws, and the catch returns "" after calling the error handler.
            sOut = sOut.Substring(0, sOut.Length - sSeparator.Length)

        Catch objException As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try

        Return sOut

    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Guards Dispose(Boolean) so its body runs at most once; it is never read elsewhere.
    ''' </summary>
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No managed or unmanaged resources are released in this method; the ComboBox is released
        ' by the public Dispose instead.
        If Not disposedValue Then
            If disposing Then
            End If
        End If
        ' Set even on a repeat call, which has no further effect.
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(bool disposing) weiter oben ein.
        Dispose(True)
        ' There is no finalizer in the class, so this call has no finalizer to skip.
        GC.SuppressFinalize(Me)

        ' Only the helper ComboBox is released. The shared CommMgr and any open port are left as
        ' they are, so ClosePort is what stops the reader and closes the port.
        If Not cboPorts Is Nothing Then
            cboPorts.Dispose()
        End If

    End Sub
#End Region


End Class
