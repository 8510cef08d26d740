Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A TCP end point in the manner of the old Winsock control, over System.Net.Sockets. A listening
''' instance raises ConnectionRequest for each client; the handler gives the socket to a new
''' instance through Accept, which then raises Connected, DataArrival and Disconnected.
''' A message is the text up to EOT. GetData hands out one received message per DataArrival,
''' without its EOT; Send sends the text as given, so the sender ends each message with EOT.
''' Within a message the command stands before EndOfCommand and records are split by
''' RecordSeparator. Events are raised on socket threads.
''' </summary>
Public Class Winsock
    Implements IDisposable

    Public Event ConnectionRequest(ByRef sender As Winsock, ByVal sckRequestID As Socket)
    Public Event Connected(ByRef sender As Winsock)
    Public Event Disconnected(ByRef sender As Winsock)
    Public Event DataArrival(ByRef sender As Winsock, ByVal BytesTotal As Integer)
    Public Event StateChanged(ByRef sender As Winsock, ByVal state As WinsockStates)

    Private _sckSocket As Socket
    Private _sLocalIP As String = ""
    Private _lLocalPort As Long = 0
    Private _wsState As WinsockStates = WinsockStates.wskClosed
    Private _objStateLock As New Object
    Private _objSendLock As New Object

    Private _bytBuffer(8191) As Byte
    Private _dcdDecoder As Decoder = Encoding.UTF8.GetDecoder()
    Private _sbReceived As New StringBuilder
    Private _qMessages As New Queue(Of String)
    Private _tmrRefreshState As Threading.Timer

#Region "Properties"

    ''' <summary>
    ''' Errors of the socket threads are reported here; Nothing reports none.
    ''' </summary>
    Public Property CentralHandler As CentralHandlerLibrary.Handler

    ''' <summary>
    ''' Milliseconds between checks that an accepted connection is still open; 0 checks never.
    ''' A connection found closed raises Disconnected.
    ''' </summary>
    Public Property RefreshStateInterval As Integer = 0

    Public Property Index As Integer = 0
    Public Property SessionName As String = ""
    Public Property DatabaseNo As Integer = 0
    Public Property UserID As Long = 0
    Public Property IsSuperUser As Boolean = False
    Public Property LicensingMode As LANTAVIA.Enums.LANTAVIALicensingMode

    Public ReadOnly Property EndOfCommand As String
        Get
            Return Chr(29)
        End Get
    End Property

    Public ReadOnly Property RecordSeparator As String
        Get
            Return Chr(30)
        End Get
    End Property

    Public ReadOnly Property EOT As String
        Get
            Return Chr(4)
        End Get
    End Property

    Public ReadOnly Property LocalPort As Long
        Get
            Return _lLocalPort
        End Get
    End Property

    Public ReadOnly Property RemoteHostIP As String
        Get
            Try
                If _sckSocket IsNot Nothing AndAlso _sckSocket.RemoteEndPoint IsNot Nothing Then
                    Return CType(_sckSocket.RemoteEndPoint, IPEndPoint).Address.ToString
                End If
            Catch ex As ObjectDisposedException
            End Try
            Return ""
        End Get
    End Property

#End Region

    Public Sub New()
    End Sub

    Public Sub New(ByVal sLocalIP As String, ByVal lLocalPort As Long)
        _sLocalIP = sLocalIP
        _lLocalPort = lLocalPort
    End Sub

    ''' <summary>
    ''' This machine's first IPv4 address, or 127.0.0.1 when it has none.
    ''' </summary>
    Public Shared Function LocalIP() As String
        Try
            For Each ipaAddress As IPAddress In Dns.GetHostAddresses(Dns.GetHostName())
                If ipaAddress.AddressFamily = AddressFamily.InterNetwork Then Return ipaAddress.ToString
            Next
        Catch ex As SocketException
        End Try
        Return IPAddress.Loopback.ToString
    End Function

    Public Function GetState() As WinsockStates
        Return _wsState
    End Function

#Region "Listening"

    ''' <summary>
    ''' Binds to the local address and port given to the constructor (an empty address means all
    ''' of this machine's addresses) and starts accepting. The state ends as wskListening, or as
    ''' wskError after the error is reported.
    ''' </summary>
    Public Sub Listen()
        Dim sckListener As Socket = Nothing

        SetState(WinsockStates.wskStarting)
        Try
            sckListener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            sckListener.Bind(New IPEndPoint(ResolveAddress(_sLocalIP), CInt(_lLocalPort)))
            sckListener.Listen(100)
            _lLocalPort = CType(sckListener.LocalEndPoint, IPEndPoint).Port
            _sckSocket = sckListener

            SetState(WinsockStates.wskListening)
            sckListener.BeginAccept(AddressOf AcceptCallback, sckListener)
        Catch ex As Exception
            If sckListener IsNot Nothing Then sckListener.Close()
            _sckSocket = Nothing
            ReportError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    Private Sub AcceptCallback(ByVal arResult As IAsyncResult)
        Dim sckListener As Socket = CType(arResult.AsyncState, Socket)
        Dim sckClient As Socket

        Try
            sckClient = sckListener.EndAccept(arResult)
        Catch ex As Exception
            ' A listener that was closed ends its pending accept with an error; that is no fault.
            If _wsState = WinsockStates.wskListening Then ListenerFailed(ex)
            Exit Sub
        End Try

        Try
            sckListener.BeginAccept(AddressOf AcceptCallback, sckListener)
        Catch ex As Exception
            If _wsState = WinsockStates.wskListening Then ListenerFailed(ex)
        End Try

        RaiseEvent ConnectionRequest(Me, sckClient)
    End Sub

    ''' <summary>
    ''' The listener stopped accepting: it is closed, so that a new one can bind the port, and the
    ''' error is reported (state wskError).
    ''' </summary>
    Private Sub ListenerFailed(ByVal ex As Exception)
        SyncLock _objStateLock
            CloseSocket()
        End SyncLock
        ReportError("AcceptCallback", ex)
    End Sub

    Private Shared Function ResolveAddress(ByVal sAddress As String) As IPAddress
        Dim ipaAddress As IPAddress = Nothing

        If sAddress Is Nothing OrElse sAddress.Trim = "" Then Return IPAddress.Any
        If IPAddress.TryParse(sAddress.Trim, ipaAddress) Then Return ipaAddress
        For Each ipaHost As IPAddress In Dns.GetHostAddresses(sAddress.Trim)
            If ipaHost.AddressFamily = AddressFamily.InterNetwork Then Return ipaHost
        Next
        Throw New SocketException(CInt(SocketError.HostNotFound))
    End Function

#End Region

#Region "Connection"

    ''' <summary>
    ''' Takes over a socket that a listener's ConnectionRequest handed on, raises Connected and
    ''' starts receiving.
    ''' </summary>
    Public Sub Accept(ByVal sckRequestID As Socket)
        Try
            _sckSocket = sckRequestID
            _lLocalPort = CType(sckRequestID.LocalEndPoint, IPEndPoint).Port
            _sckSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
            SetState(WinsockStates.wskConnected)
            RaiseEvent Connected(Me)

            If RefreshStateInterval > 0 Then
                _tmrRefreshState = New Threading.Timer(AddressOf RefreshState, Nothing, RefreshStateInterval, RefreshStateInterval)
            End If
            BeginReceive(sckRequestID)
        Catch ex As Exception
            ReportError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    Private Sub BeginReceive(ByVal sckClient As Socket)
        Try
            sckClient.BeginReceive(_bytBuffer, 0, _bytBuffer.Length, SocketFlags.None, AddressOf ReceiveCallback, sckClient)
        Catch ex As ObjectDisposedException
        Catch ex As SocketException
            ConnectionLost()
        End Try
    End Sub

    Private Sub ReceiveCallback(ByVal arResult As IAsyncResult)
        Dim sckClient As Socket = CType(arResult.AsyncState, Socket)
        Dim iBytes As Integer = 0
        Dim lstMessages As New List(Of String)

        Try
            iBytes = sckClient.EndReceive(arResult)
        Catch ex As ObjectDisposedException
            Exit Sub
        Catch ex As SocketException
            iBytes = 0
        End Try

        If iBytes = 0 Then
            ConnectionLost()
            Exit Sub
        End If

        Dim chrText(_dcdDecoder.GetCharCount(_bytBuffer, 0, iBytes) - 1) As Char
        _dcdDecoder.GetChars(_bytBuffer, 0, iBytes, chrText, 0)

        SyncLock _qMessages
            _sbReceived.Append(chrText)
            Dim iPos As Integer = _sbReceived.ToString.IndexOf(EOT)
            While iPos >= 0
                Dim sMessage As String = _sbReceived.ToString(0, iPos)
                _qMessages.Enqueue(sMessage)
                lstMessages.Add(sMessage)
                _sbReceived.Remove(0, iPos + EOT.Length)
                iPos = _sbReceived.ToString.IndexOf(EOT)
            End While
        End SyncLock

        For Each sMessage As String In lstMessages
            Try
                RaiseEvent DataArrival(Me, Encoding.UTF8.GetByteCount(sMessage))
            Catch ex As Exception
                If CentralHandler IsNot Nothing Then CentralHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        Next

        If _wsState = WinsockStates.wskConnected Then BeginReceive(sckClient)
    End Sub

    ''' <summary>
    ''' Hands out the oldest received message not yet read, without its EOT; "" when none waits.
    ''' </summary>
    Public Sub GetData(ByRef sData As String)
        SyncLock _qMessages
            If _qMessages.Count > 0 Then
                sData = _qMessages.Dequeue()
            Else
                sData = ""
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends the text as given. Errors go to the caller.
    ''' </summary>
    Public Sub Send(ByVal sData As String)
        Dim sckClient As Socket = _sckSocket
        If sckClient Is Nothing Or _wsState <> WinsockStates.wskConnected Then
            Throw New InvalidOperationException("The connection is not open.")
        End If

        Dim bytData() As Byte = Encoding.UTF8.GetBytes(sData)
        SyncLock _objSendLock
            Dim iSent As Integer = 0
            While iSent < bytData.Length
                iSent += sckClient.Send(bytData, iSent, bytData.Length - iSent, SocketFlags.None)
            End While
        End SyncLock
    End Sub

    Private Sub RefreshState(ByVal objState As Object)
        Try
            Dim sckClient As Socket = _sckSocket
            If _wsState <> WinsockStates.wskConnected Or sckClient Is Nothing Then Exit Sub
            ' Readable with nothing to read means the other side has closed.
            If sckClient.Poll(0, SelectMode.SelectRead) AndAlso sckClient.Available = 0 Then ConnectionLost()
        Catch ex As ObjectDisposedException
        Catch ex As SocketException
            ConnectionLost()
        End Try
    End Sub

    ''' <summary>
    ''' The other side closed or the connection broke: close this end and raise Disconnected once.
    ''' </summary>
    Private Sub ConnectionLost()
        SyncLock _objStateLock
            If _wsState <> WinsockStates.wskConnected Then Exit Sub
            CloseSocket()
        End SyncLock
        RaiseEvent StateChanged(Me, WinsockStates.wskClosed)
        RaiseEvent Disconnected(Me)
    End Sub

#End Region

#Region "Closing"

    ''' <summary>
    ''' Closes the listener or connection. Disconnected is not raised for a close from this side.
    ''' </summary>
    Public Sub Close()
        Dim wsOld As WinsockStates
        SyncLock _objStateLock
            wsOld = _wsState
            CloseSocket()
        End SyncLock
        If wsOld <> WinsockStates.wskClosed Then RaiseEvent StateChanged(Me, WinsockStates.wskClosed)
    End Sub

    Private Sub CloseSocket()
        Dim sckOld As Socket = _sckSocket

        _wsState = WinsockStates.wskClosed
        _sckSocket = Nothing
        If _tmrRefreshState IsNot Nothing Then
            _tmrRefreshState.Dispose()
            _tmrRefreshState = Nothing
        End If
        If sckOld IsNot Nothing Then
            Try
                If sckOld.Connected Then sckOld.Shutdown(SocketShutdown.Both)
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
            sckOld.Close()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

#End Region

    Private Sub SetState(ByVal wsState As WinsockStates)
        _wsState = wsState
        RaiseEvent StateChanged(Me, wsState)
    End Sub

    Private Sub ReportError(ByVal sMethodName As String, ByVal ex As Exception)
        SetState(WinsockStates.wskError)
        If CentralHandler IsNot Nothing Then CentralHandler.Err_Handler(sMethodName, ex, MsgBoxStyle.Critical)
    End Sub

End Class
