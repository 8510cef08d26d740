' STAND-IN for the SMS providers' HTTP service (the messages API that
' DBStructure.clsSendSMS_MessageMedia posts to), which cannot be reached from here. It is a
' small HTTPS receiver on this machine: it takes POST /v1/messages as the sender sends it (basic
' authentication, a JSON body {"messages": [{"content", "destination_number", "format"}]}),
' records each message with a new message id and answers with the messages, their ids and the
' status "queued". Nothing is delivered to a telephone. The SMS set-up's address (SMS_SETUP
' TextField2) names it, e.g. 127.0.0.1:5190.
' The sender always calls https, so the receiver serves TLS with a certificate for 127.0.0.1 of
' its own, made once and kept in the user's application data (LANTAVIA/SmsProvider.pfx), which it
' adds to the user's Mono trust store when that lacks it (as `cert-sync --user` does), so that this
' machine's clients trust it.
'   mono SmsProvider.exe [port]    runs it until ENTER, printing each message it takes.

''' <summary>The HTTPS receiver: Start, then the messages it took are in Messages.</summary>
Public Class SmsProvider
    Implements IDisposable

    Public Const cSubject As String = "CN=127.0.0.1, O=LANTAVIA SMS provider stand-in"

    ''' <summary>A message as taken: its text, the number it is for, its format, the user name of the call and its id.</summary>
    Public Class ReceivedMessage
        Public Property Content As String
        Public Property DestinationNumber As String
        Public Property Format As String
        Public Property UserName As String
        Public Property MessageID As String
    End Class

    Private ReadOnly _lstMessages As New List(Of ReceivedMessage)
    Private ReadOnly _tcpListener As TcpListener
    Private ReadOnly _crtServer As Security.Cryptography.X509Certificates.X509Certificate2

    Public Sub New(ByVal iPort As Integer)
        _crtServer = GetCertificate()
        _tcpListener = New TcpListener(IPAddress.Loopback, iPort)
    End Sub

    Public Shared Sub Main(ByVal sArgs() As String)
        Using typProvider As New SmsProvider(If(sArgs.Length > 0, CInt(sArgs(0)), 5190))
            typProvider.Start()
            Console.WriteLine("SMS provider stand-in on https://127.0.0.1:" & CType(typProvider._tcpListener.LocalEndpoint, IPEndPoint).Port & "/v1/messages; ENTER ends it.")
            Console.ReadLine()
        End Using
    End Sub

    ''' <summary>The messages taken so far, oldest first.</summary>
    Public ReadOnly Property Messages As List(Of ReceivedMessage)
        Get
            SyncLock _lstMessages
                Return New List(Of ReceivedMessage)(_lstMessages)
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        _tcpListener.Start()
        _tcpListener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
    End Sub

    Private Sub Accept(ByVal iarResult As IAsyncResult)
        Dim tcpClient As TcpClient
        Try
            tcpClient = _tcpListener.EndAcceptTcpClient(iarResult)
        Catch ex As ObjectDisposedException
            Exit Sub
        End Try
        _tcpListener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
        Using tcpClient
            Try
                Using stmSsl As New Net.Security.SslStream(tcpClient.GetStream())
                    stmSsl.AuthenticateAsServer(_crtServer)
                    Answer(stmSsl)
                End Using
            Catch ex As Exception
                Console.Error.WriteLine("SMS provider stand-in: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>Reads one request and writes its answer.</summary>
    Private Sub Answer(ByVal stmSsl As Stream)
        Dim sRequestLine As String = ReadLine(stmSsl)
        Dim dicHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Do
            Dim sHeader As String = ReadLine(stmSsl)
            If sHeader = "" Then Exit Do
            dicHeaders(sHeader.Split(":"c)(0).Trim) = sHeader.Substring(sHeader.IndexOf(":"c) + 1).Trim
        Loop
        Dim bytBody(If(dicHeaders.ContainsKey("Content-Length"), CInt(dicHeaders("Content-Length")), 0) - 1) As Byte
        Dim iRead As Integer = 0
        Do While iRead < bytBody.Length
            Dim iCount As Integer = stmSsl.Read(bytBody, iRead, bytBody.Length - iRead)
            If iCount = 0 Then Exit Do
            iRead += iCount
        Loop

        Dim sAuthorization As String = If(dicHeaders.ContainsKey("Authorization"), dicHeaders("Authorization"), "")
        If Not sRequestLine.StartsWith("POST /v1/messages ") Then
            Write(stmSsl, "404 Not Found", "{""message"":""Not found""}")
        ElseIf Not sAuthorization.StartsWith("Basic ") Then
            Write(stmSsl, "401 Unauthorized", "{""message"":""Authentication required""}")
        Else
            Dim sUserName As String = Encoding.ASCII.GetString(Convert.FromBase64String(sAuthorization.Substring(6))).Split(":"c)(0)
            Dim jsnRequest As JObject = JObject.Parse(Encoding.UTF8.GetString(bytBody))
            Dim jsnMessages As New JArray
            For Each jsnMessage As JObject In jsnRequest("messages")
                Dim typMessage As New ReceivedMessage With {.Content = CStr(jsnMessage("content")), .DestinationNumber = CStr(jsnMessage("destination_number")),
                                                            .Format = CStr(jsnMessage("format")), .UserName = sUserName, .MessageID = Guid.NewGuid.ToString}
                SyncLock _lstMessages
                    _lstMessages.Add(typMessage)
                End SyncLock
                Console.WriteLine("SMS to " & typMessage.DestinationNumber & ": " & typMessage.Content)
                jsnMessages.Add(New JObject(New JProperty("content", typMessage.Content), New JProperty("destination_number", typMessage.DestinationNumber),
                                            New JProperty("format", typMessage.Format), New JProperty("status", "queued"), New JProperty("message_id", typMessage.MessageID)))
            Next
            Write(stmSsl, "202 Accepted", New JObject(New JProperty("messages", jsnMessages)).ToString)
        End If
    End Sub

    Private Shared Function ReadLine(ByVal stmSsl As Stream) As String
        Dim lstBytes As New List(Of Byte)
        Do
            Dim iByte As Integer = stmSsl.ReadByte()
            If iByte < 0 OrElse iByte = 10 Then Exit Do
            If iByte <> 13 Then lstBytes.Add(CByte(iByte))
        Loop
        Return Encoding.ASCII.GetString(lstBytes.ToArray)
    End Function

    Private Shared Sub Write(ByVal stmSsl As Stream, ByVal sStatus As String, ByVal sBody As String)
        Dim bytBody() As Byte = Encoding.UTF8.GetBytes(sBody)
        Dim bytHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & sStatus & vbCrLf & "Content-Type: application/json" & vbCrLf &
                                                        "Content-Length: " & bytBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stmSsl.Write(bytHead, 0, bytHead.Length)
        stmSsl.Write(bytBody, 0, bytBody.Length)
        stmSsl.Flush()
    End Sub

    ''' <summary>
    ''' The receiver's certificate, made on first use and kept; the user's trust store is given it
    ''' when it lacks it (an older one of the stand-in is taken out).
    ''' </summary>
    Private Shared Function GetCertificate() As Security.Cryptography.X509Certificates.X509Certificate2
        Dim sFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LANTAVIA", "SmsProvider.pfx")
        If Not File.Exists(sFile) Then
            Dim rsaKey As New Security.Cryptography.RSACryptoServiceProvider(2048)
            Dim typBuilder As New Mono.Security.X509.X509CertificateBuilder(3) With {
                .SerialNumber = Guid.NewGuid.ToByteArray, .IssuerName = cSubject, .SubjectName = cSubject, .SubjectPublicKey = rsaKey,
                .NotBefore = Date.UtcNow.AddDays(-1), .NotAfter = Date.UtcNow.AddYears(10)}
            typBuilder.Extensions.Add(New Mono.Security.X509.Extensions.SubjectAltNameExtension(Nothing, Nothing, {"127.0.0.1"}, Nothing))
            Dim p12File As New Mono.Security.X509.PKCS12 With {.Password = ""}
            p12File.AddCertificate(New Mono.Security.X509.X509Certificate(typBuilder.Sign(rsaKey)))
            p12File.AddPkcs8ShroudedKeyBag(rsaKey, New Hashtable)
            Directory.CreateDirectory(Path.GetDirectoryName(sFile))
            File.WriteAllBytes(sFile, p12File.GetBytes)
        End If
        Dim crtServer As New Security.Cryptography.X509Certificates.X509Certificate2(sFile, "")

        Dim typTrusted As Mono.Security.X509.X509Store = Mono.Security.X509.X509StoreManager.NewCurrentUser.TrustedRoot
        Dim crtOwn As New Mono.Security.X509.X509Certificate(crtServer.RawData)
        If Not typTrusted.Certificates.Cast(Of Mono.Security.X509.X509Certificate).Any(Function(c) c.RawData.SequenceEqual(crtOwn.RawData)) Then
            For Each crtOld As Mono.Security.X509.X509Certificate In typTrusted.Certificates.Cast(Of Mono.Security.X509.X509Certificate).ToList
                If crtOld.SubjectName = crtOwn.SubjectName Then typTrusted.Remove(crtOld)
            Next
            typTrusted.Import(crtOwn)
        End If
        Return crtServer
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _tcpListener.Stop()
    End Sub

End Class
