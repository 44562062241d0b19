Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public Class SessionTests

    ''' <summary>
    ''' A client session and what it raises, as "System CONNECTED", "General RING",
    ''' "Response 7 SUCCESS", "Text ..." or "Data 1,2,3".
    ''' </summary>
    Private Class Client
        Implements IDisposable
        ''' <summary>
        ''' WithEvents lets the Handles clauses below attach to whatever session is assigned.
        ''' </summary>
        Public WithEvents Session As ClientTcpSession
        ''' <summary>
        ''' The session raises its events on its own threads while the test polls, so the queue must
        ''' be safe for concurrent use.
        ''' </summary>
        Public ReadOnly Heard As New ConcurrentQueue(Of String)

        Public Sub New(ByVal iPort As Integer, Optional ByVal csType As TcpSession.ClientSessionType = TcpSession.ClientSessionType.Packet, Optional ByVal sRequestId As String = "", Optional ByVal sServer As String = "127.0.0.1")
            Session = New ClientTcpSession(sServer, iPort, sRequestId, csType)
        End Sub

        Private Sub Session_AsyncEvent(ByVal sEventCategory As String, ByVal sEvent As String, ByVal xPacket As dbPacket) Handles Session.AsyncEvent
            Heard.Enqueue(sEventCategory & " " & sEvent)
        End Sub

        Private Sub Session_AsyncResponse(ByVal sRequestId As String, ByVal xResult As dbResult) Handles Session.AsyncResponse
            ' The result's ToString gives its code, for example SUCCESS.
            Heard.Enqueue("Response " & sRequestId & " " & xResult.ToString)
        End Sub

        Private Sub Session_AsyncText(ByVal sText As String) Handles Session.AsyncText
            Heard.Enqueue("Text " & sText)
        End Sub

        Private Sub Session_AsyncData(ByVal Bytes() As Byte) Handles Session.AsyncData
            Heard.Enqueue("Data " & String.Join(",", Bytes))
        End Sub

        ''' <summary>
        ''' The wait succeeds only when an entry equals the text exactly; it polls until then or
        ''' until iSeconds run out.
        ''' </summary>
        Public Function Hears(ByVal sWhat As String, Optional ByVal iSeconds As Integer = 10) As Boolean
            Return WaitFor(Function() Heard.Contains(sWhat), iSeconds)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Session.Close()
        End Sub
    End Class

    ''' <summary>
    ''' A WebSocket frame as a browser sends it: text, masked, with a 64-bit length past 65535 bytes.
    ''' </summary>
    Private Shared Function Masked(ByVal sText As String) As Byte()
        ' A fixed mask keeps the frames the same on every run.
        Dim vMask As Byte() = {1, 2, 3, 4}
        Dim vData As Byte() = Encoding.UTF8.GetBytes(sText)
        ' Past 65535 bytes, the 127 length marker is followed by eight bytes. Four are zero and
        ' four are the length reversed into big-endian order, so 70000 (&H11170) becomes
        ' 0,0,0,0,0,1,&H11,&H70. Otherwise the length goes in the low bits beside the mask bit.
        Dim vHead As Byte() = If(vData.Length > 65535, New Byte() {&H81, &HFF, 0, 0, 0, 0}.Concat(BitConverter.GetBytes(vData.Length).Reverse).ToArray, New Byte() {&H81, CByte(&H80 Or vData.Length)})
        ' Each payload byte is XORed with the mask byte at its position modulo 4. The same step
        ' undoes it.
        Return vHead.Concat(vMask).Concat(vData.Select(Function(b, i) CByte(b Xor vMask(i Mod 4)))).ToArray
    End Function

    <Fact>
    Public Sub PacketSessionConnectsFramesAndAnswers()
        ' The request id "r1" is answered with a SUCCESS response once the connection is made,
        ' besides the CONNECTED system event.
        Using oServer As New LoopbackServer, oClient As New Client(oServer.Port, , "r1")
            oServer.Accept()
            Assert.True(oClient.Hears("System CONNECTED"))
            Assert.True(oClient.Hears("Response r1 SUCCESS"))
            Assert.True(WaitFor(Function() oClient.Session.Connected))
            Assert.Equal("127.0.0.1", oClient.Session.RemoteIP)
            ' A packet split over two reads arrives once; one with a RequestId is a response.
            oServer.Write("<Packet><Event>Ring</Event></Pac")
            ' The pause keeps the two halves in separate reads. The session must hold the partial
            ' packet until the rest arrives.
            Thread.Sleep(200)
            oServer.Write("ket><Packet><RequestId>7</RequestId><Result>Success</Result></Packet>")
            ' Event names are reported upper-cased: "Ring" is heard as RING.
            Assert.True(oClient.Hears("General RING"))
            Assert.True(oClient.Hears("Response 7 SUCCESS"))
            oClient.Session.Send("<Packet><Command>Ping</Command></Packet>")
            ' A packet session sends the text as it is, with no framing.
            Assert.Equal("<Packet><Command>Ping</Command></Packet>", oServer.ReadText())
            ' Closing the server's side of the socket makes the client report DISCONNECTED.
            oServer.Client.Close()
            Assert.True(oClient.Hears("System DISCONNECTED"))
        End Using
    End Sub

    <Fact>
    Public Sub Framing_OtherRootsDeclarationsAndMalformedData()
        Using oServer As New LoopbackServer, oClient As New Client(oServer.Port)
            oServer.Accept()
            Assert.True(oClient.Hears("System CONNECTED"))
            ' Any root element makes a packet; a declaration before it is skipped.
            oServer.Write("<?xml version=""1.0""?><Notice><Event>Moved</Event></Notice>")
            Assert.True(oClient.Hears("General MOVED"))
            ' A malformed packet is dropped; what follows is kept and read with the next data.
            oServer.Write("<Packet><Event>Bad</Packet><Packet><Event>Good</Event></Packet>")
            ' The pause keeps the next write in a separate read. That shows the good packet is
            ' only processed when more data comes in.
            Thread.Sleep(300)
            oServer.Write("<Packet><Event>Next</Event></Packet>")
            Assert.True(oClient.Hears("General NEXT"))
            Assert.True(oClient.Hears("General GOOD"))
            Assert.DoesNotContain("General BAD", oClient.Heard)
        End Using
    End Sub

    <Fact>
    Public Sub TextBinaryAndEncryptedSessions()
        Using oServer As New LoopbackServer, oClient As New Client(oServer.Port, TcpSession.ClientSessionType.Text)
            oServer.Accept()
            oServer.Write("hello")
            Assert.True(oClient.Hears("Text hello"))
        End Using
        Using oServer As New LoopbackServer, oClient As New Client(oServer.Port, TcpSession.ClientSessionType.Binary)
            oServer.Accept()
            oServer.Write(New Byte() {1, 2, 3})
            Assert.True(oClient.Hears("Data 1,2,3"))
            ' True sends the text as raw bytes, so ChrW(200) goes out as the single byte 200 and
            ' "A" as 65.
            oClient.Session.Send(ChrW(200) & "A", True)
            Assert.Equal(New Byte() {200, 65}, oServer.Read())
        End Using
        ' Encrypted packets are compressed UTF-16 between 2222 and 3333 markers, both ways.
        Dim oFraming As New TcpSession
        Using oServer As New LoopbackServer, oClient As New Client(oServer.Port, TcpSession.ClientSessionType.EncryptedPacket)
            oServer.Accept()
            Assert.True(oClient.Hears("System CONNECTED"))
            Dim vFrame As Byte() = oFraming.EncryptData("<Packet><Event>Secret</Event></Packet>")
            Dim vSecond As Byte() = oFraming.EncryptData("<Packet><Event>Second</Event></Packet>")
            ' The first frame is split after 10 bytes. The second write carries its rest, the
            ' whole second frame and the first two bytes of another copy of the first.
            oServer.Write(vFrame.Take(10).ToArray)
            Thread.Sleep(200)
            oServer.Write(vFrame.Skip(10).Concat(vSecond).Concat(vFrame.Take(2)).ToArray)
            Assert.True(oClient.Hears("General SECRET"))
            Assert.True(oClient.Hears("General SECOND"))
            ' The start of a third packet is kept; the packets before it are not read again.
            Thread.Sleep(200)
            ' These bytes complete the third frame. The count of SECRET becomes 2, while SECOND,
            ' checked for one second, must not be heard again.
            oServer.Write(vFrame.Skip(2).ToArray)
            Assert.True(WaitFor(Function() oClient.Heard.Where(Function(x) x = "General SECRET").Count = 2))
            Assert.False(WaitFor(Function() oClient.Heard.Where(Function(x) x = "General SECOND").Count > 1, 1))
            oClient.Session.Send("<Packet><Command>Reply</Command></Packet>")
            Dim vReply As Byte() = oServer.Read()
            ' The reply's first four bytes are each 2, the opening marker. DecryptData over the
            ' whole buffer gives back the sent text.
            Assert.Equal({2, 2, 2, 2}, vReply.Take(4).Select(Function(b) CInt(b)).ToArray)
            Assert.Equal("<Packet><Command>Reply</Command></Packet>", oFraming.DecryptData(vReply, 0, vReply.Length))
        End Using
    End Sub

    <Fact>
    Public Sub WebSocketFramesBothWays()
        Using oServer As New LoopbackServer, oClient As New Client(oServer.Port)
            oServer.Accept()
            Assert.True(oClient.Hears("System CONNECTED"))
            ' Setting the tag on a live session switches it to WebSocket framing for data in both
            ' directions.
            oClient.Session.m_Tag = "WSPACKET"
            oServer.Write(Masked("<Packet><Event>Framed</Event></Packet>"))
            Assert.True(oClient.Hears("General FRAMED"))
            ' Two frames in one read are both decoded, and a frame past 65535 bytes, in several reads.
            oServer.Write(Masked("<Packet><Event>One</Event></Packet>").Concat(Masked("<Packet><Event>Two</Event></Packet>")).ToArray)
            ' Both frames are decoded from one read. Hears checks only presence, not order.
            Assert.True(oClient.Hears("General TWO"))
            Assert.True(oClient.Hears("General ONE"))
            oServer.Write(Masked("<Packet><Event>Long</Event><Data>" & New String("x"c, 70000) & "</Data></Packet>"))
            Assert.True(oClient.Hears("General LONG"))
            ' The session answers in unmasked text frames; characters past ASCII go as entities.
            oClient.Session.Send("<Packet>é</Packet>")
            Dim vFrame As Byte() = oServer.Read()
            Assert.Equal(&H81, CInt(vFrame(0)))
            ' The payload is under 126 bytes, so the second byte is its length and has no mask
            ' bit: server-to-client frames are unmasked.
            Assert.Equal(vFrame.Length - 2, CInt(vFrame(1)))
            Assert.Equal("<Packet>&#233;</Packet>", Encoding.ASCII.GetString(vFrame, 2, vFrame.Length - 2))
            ' Past 65535 bytes the length takes eight bytes.
            oClient.Session.Send(New String("y"c, 70000))
            ' The first byte is 127, and then 70000 is given as the eight big-endian bytes
            ' 0,0,0,0,0,1,&H11,&H70, followed by the first "y".
            Assert.Equal({&H81, 127, 0, 0, 0, 0, 0, 1, &H11, &H70, AscW("y")}, oServer.Read().Take(11).Select(Function(b) CInt(b)).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub TlsSessionsIgnoreCertificateErrorsOnlyWhenAsked()
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "ElviTor-tls")
        Directory.CreateDirectory(sFolder)
        ' This makes a self-signed certificate for CN localhost with an unencrypted key in the
        ' temp folder.
        Process.Start(New ProcessStartInfo("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=localhost") With {.WorkingDirectory = sFolder, .UseShellExecute = False, .RedirectStandardError = True}).WaitForExit()
        ' The key and the certificate are packed into a PKCS#12 file with the password "x", which
        ' the next line loads.
        Process.Start(New ProcessStartInfo("openssl", "pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -out cert.pfx -inkey key.pem -in cert.pem -passout pass:x") With {.WorkingDirectory = sFolder, .UseShellExecute = False}).WaitForExit()
        Dim oCert As New X509Certificate2(Path.Combine(sFolder, "cert.pfx"), "x")

        For Each bIgnore As Boolean In {True, False}
            ' The flag is shared, so it is set before each client is made. It is set back to True
            ' at the end.
            ClientTcpSession.IgnoreSslErrors = bIgnore
            ' The server name "localhost" matches the certificate's CN, so the only fault left is
            ' that the certificate is self-signed.
            Using oServer As New LoopbackServer, oClient As New Client(oServer.Port, TcpSession.ClientSessionType.SSLPacket, , "localhost")
                Dim oTls As New SslStream(oServer.Accept())
                ' The server handshake is started and not awaited. The client's reaction decides
                ' each case.
                Dim oAuth As Task = oTls.AuthenticateAsServerAsync(oCert)
                If bIgnore Then
                    Assert.True(oClient.Hears("System CONNECTED"))
                    oTls.Write(Encoding.UTF8.GetBytes("<Packet><Event>Private</Event></Packet>"))
                    Assert.True(oClient.Hears("General PRIVATE"))
                Else
                    ' The self-signed certificate is refused.
                    Assert.True(oClient.Hears("System CONNECTIONFAILED"))
                End If
            End Using
        Next
        ClientTcpSession.IgnoreSslErrors = True
    End Sub

    <Fact>
    Public Sub CloudSessionsGoThroughAWebSocket()
        ' Port 0 is passed, and the address comes from the ws URL, which points at the loopback
        ' server.
        Using oServer As New LoopbackServer, oClient As New Client(0, TcpSession.ClientSessionType.Cloud, "c1", "ws://127.0.0.1:" & oServer.Port & "/")
            Dim oStream As Stream = oServer.Accept()
            Dim sRequest As String = oServer.ReadText()
            ' The key from the client's upgrade request is needed to build the accept header.
            Dim sKey As String = Text.RegularExpressions.Regex.Match(sRequest, "Sec-WebSocket-Key: *(\S+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
            ' The accept value is the base64 SHA-1 of the key joined to the fixed WebSocket GUID,
            ' as the handshake requires.
            oServer.Write("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf &
                          "Sec-WebSocket-Accept: " & Convert.ToBase64String(SHA1.Create.ComputeHash(Encoding.ASCII.GetBytes(sKey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"))) & vbCrLf & vbCrLf)
            Assert.True(oClient.Hears("System CONNECTED"))
            Assert.True(oClient.Hears("Response c1 SUCCESS"))
            ' EncodeWS builds an unmasked frame, the kind a server sends.
            oServer.Write(New TcpSession().EncodeWS("<Packet><Event>Cloudy</Event></Packet>"))
            Assert.True(oClient.Hears("General CLOUDY"))
            oClient.Session.Send("<Packet><Command>Up</Command></Packet>")
            Dim vFrame As Byte() = oServer.Read()
            ' Client frames are masked. The four mask bytes follow the two-byte header because the
            ' payload is short, and the payload starts after them.
            Dim vMask As Byte() = vFrame.Skip(2).Take(4).ToArray
            Assert.Equal("<Packet><Command>Up</Command></Packet>", Encoding.UTF8.GetString(vFrame.Skip(6).Select(Function(b, i) CByte(b Xor vMask(i Mod 4))).ToArray))
            ' Close sends the close frame, and nothing that the server sends after it is heard.
            Dim oClose As Task = Task.Run(AddressOf oClient.Session.Close)
            Assert.Equal(CByte(&H88), oServer.Read()(0))
            Dim iHeard As Integer = oClient.Heard.Count
            oServer.Write(New TcpSession().EncodeWS("<Packet><Event>Late</Event></Packet>"))
            ' The server's close reply lets Close finish, which is allowed up to 10 seconds. The
            ' packet sent before it must not be reported.
            oServer.Write(New Byte() {&H88, 0})
            Assert.True(oClose.Wait(10000))
            Assert.False(WaitFor(Function() oClient.Heard.Count > iHeard, 1))
        End Using
        ' A cloud server that cannot be reached fails the session, once the connect has given up,
        ' which CloudSocket.Connect allows 10 s.
        Using oClient As New Client(0, TcpSession.ClientSessionType.Cloud, "c2", "ws://127.0.0.1:1/")
            ' The response fails only after the connect gives up, so 15 seconds are allowed.
            Assert.True(oClient.Hears("Response c2 FAILURE", 15))
            Assert.True(oClient.Hears("System CONNECTIONFAILED"))
        End Using
    End Sub

    <Fact>
    Public Sub SynchronousWaitsGetTheirResultOrAreReleased()
        ' The wait is registered under the id that the client then uses as its request id. The
        ' connect result sets the event and fills Result.
        Dim oWait As New dbSynch With {.mrEvent = New ManualResetEvent(False)}
        AddSynch("$$connect", oWait)
        Using oServer As New LoopbackServer, oClient As New Client(oServer.Port, , "$$connect")
            oServer.Accept()
            Assert.True(oWait.mrEvent.WaitOne(10000))
            Assert.True(oWait.Result.Success)
        End Using
        ' A second registration under the same id is refused; the first stays.
        Dim oOther As New dbSynch With {.mrEvent = New ManualResetEvent(False)}
        AddSynch("$$connect", oOther)
        ReleaseSynch("$$connect")
        ' A result for an id no longer registered is dropped.
        AddSynchResult("$$connect", New dbResult("SUCCESS"))
        ' The second wait was refused and the later result was dropped, so its event is never set.
        Assert.False(oOther.mrEvent.WaitOne(0))
        ' Release wakes a waiter that got no result.
        Dim oReleased As New dbSynch With {.mrEvent = New ManualResetEvent(False)}
        AddSynch("$$gone", oReleased)
        ReleaseSynch("$$gone")
        Assert.True(oReleased.mrEvent.WaitOne(0))
        ' Release sets the event but leaves Result as Nothing, which tells a released waiter from
        ' one that got a result.
        Assert.Null(oReleased.Result)
    End Sub

End Class
