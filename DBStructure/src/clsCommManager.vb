Imports System.IO.Ports

''' <summary>
''' The serial port of a device (the RFID scanner of clsAAE_RFIDScanner), over
''' System.IO.Ports.SerialPort. What arrives is collected in a buffer: GetIncomingMessage takes
''' it, LookIncomingMessage reads it and leaves it, ClearIncomingMessage empties it. In Hex mode
''' data goes out and comes back as hex bytes separated by spaces ("41 41 45 01").
''' </summary>
Public Class clsCommManager

    Public Enum TransmissionType
        Text = 0
        Hex = 1
    End Enum

    Public Enum MessageType
        Normal = 2
        [Error] = 4
    End Enum

    Private _typConnection As IConnectionVars
    Private WithEvents _comPort As New SerialPort
    Private ReadOnly _stbIncoming As New System.Text.StringBuilder
    Private ReadOnly _objLock As New Object

    Public Property PortName As String = ""
    Public Property Parity As String = "None"
    Public Property StopBits As String = "One"
    Public Property DataBits As String = "8"
    Public Property BaudRate As String = "9600"
    Public Property CurrentTransmissionType As TransmissionType = TransmissionType.Hex
    Public Property Type As MessageType = MessageType.Normal
    ''' <summary>
    ''' The last message written, received or reported.
    ''' </summary>
    Public Property Message As String = ""

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    Public ReadOnly Property IsPortOpen As Boolean
        Get
            Return _comPort.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' Lists the serial ports of this machine in cboPorts.
    ''' </summary>
    Public Sub SetPortNameValues(ByVal cboPorts As ComboBox)
        Try
            cboPorts.Items.Clear()
            For Each sPort As String In SerialPort.GetPortNames()
                cboPorts.Items.Add(sPort)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Opens PortName with the set parity, stop bits, data bits and baud rate. False when the port
    ''' cannot be opened.
    ''' </summary>
    Public Function OpenPort() As Boolean
        Try
            If _comPort.IsOpen Then _comPort.Close()
            _comPort.PortName = PortName
            _comPort.Parity = CType([Enum].Parse(GetType(System.IO.Ports.Parity), Parity, True), System.IO.Ports.Parity)
            _comPort.StopBits = CType([Enum].Parse(GetType(System.IO.Ports.StopBits), StopBits, True), System.IO.Ports.StopBits)
            _comPort.DataBits = CInt(Val(DataBits))
            _comPort.BaudRate = CInt(Val(BaudRate))
            _comPort.Open()
            Message = PortName & " opened"
            Return True
        Catch ex As Exception
            Type = MessageType.Error
            Message = ex.Message
            Return False
        End Try
    End Function

    Public Sub ClosePort()
        Try
            If _comPort.IsOpen Then _comPort.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes sData: in Hex mode the hex bytes it lists, otherwise the text itself.
    ''' </summary>
    Public Sub WriteData(ByVal sData As String)
        Try
            If Not _comPort.IsOpen Then _comPort.Open()
            If CurrentTransmissionType = TransmissionType.Hex Then
                Dim bytData() As Byte = HexToBytes(sData)
                _comPort.Write(bytData, 0, bytData.Length)
            Else
                _comPort.Write(sData)
            End If
            Message = sData
        Catch ex As Exception
            Type = MessageType.Error
            Message = ex.Message
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns what has arrived since the last call and empties the buffer ("" when nothing).
    ''' </summary>
    Public Function GetIncomingMessage() As String
        SyncLock _objLock
            Dim sMessage As String = _stbIncoming.ToString.Trim
            _stbIncoming.Clear()
            Return sMessage
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns what has arrived and leaves it in the buffer.
    ''' </summary>
    Public Function LookIncomingMessage() As String
        SyncLock _objLock
            Return _stbIncoming.ToString.Trim
        End SyncLock
    End Function

    Public Sub ClearIncomingMessage()
        SyncLock _objLock
            _stbIncoming.Clear()
        End SyncLock
        Try
            If _comPort.IsOpen Then _comPort.DiscardInBuffer()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub _comPort_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles _comPort.DataReceived
        Try
            Dim iCount As Integer = _comPort.BytesToRead
            Dim bytData(iCount - 1) As Byte
            _comPort.Read(bytData, 0, iCount)
            SyncLock _objLock
                If CurrentTransmissionType = TransmissionType.Hex Then
                    For Each bytValue As Byte In bytData
                        _stbIncoming.Append(bytValue.ToString("X2")).Append(" ")
                    Next
                Else
                    _stbIncoming.Append(System.Text.Encoding.ASCII.GetString(bytData))
                End If
            End SyncLock
        Catch ex As Exception
            Type = MessageType.Error
            Message = ex.Message
        End Try
    End Sub

    Private Shared Function HexToBytes(ByVal sHex As String) As Byte()
        Dim sDigits As String = sHex.Replace(" ", "")
        Dim bytData(sDigits.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytData.Length - 1
            bytData(i) = Convert.ToByte(sDigits.Substring(i * 2, 2), 16)
        Next
        Return bytData
    End Function

End Class
