Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A session's connection through a cloud server: a WebSocket to the server's URL, e.g.
''' "wss://cloud.example/session". Each text message is one packet, both ways; what arrives
''' is handed to the session as a received packet, and its end closes the session. After Close
''' nothing more reaches the session.
''' </summary>
Public Class CloudSocket
    ''' <summary>
    ''' The session that receives every decoded packet and the close notice; it is set once, in the
    ''' constructor.
    ''' </summary>
    Private m_Session As TcpSession
    Private m_Socket As ClientWebSocket = Nothing
    ''' <summary>
    ''' Close sets this flag before it closes the socket. Receive checks it so that it stops handing
    ''' messages to the session and does not call OnClose for a close the session started itself.
    ''' </summary>
    Private m_Closed As Boolean = False

    Sub New(ByVal oSession As TcpSession)
        m_Session = oSession
    End Sub

    ''' <summary>
    ''' Connect creates a new ClientWebSocket and waits up to ten seconds for the handshake. It
    ''' returns False on a timeout or an error. Only after a successful connect does a thread-pool
    ''' thread start Receive. Send and Close use m_Socket, which exists only once Connect has run.
    ''' </summary>
    Public Function Connect(ByVal sServer As String) As Boolean
        On Error GoTo ErrHandler

        m_Socket = New ClientWebSocket
        If Not m_Socket.ConnectAsync(New Uri(sServer), CancellationToken.None).Wait(TimeSpan.FromSeconds(10)) Then Return False
        ThreadPool.QueueUserWorkItem(AddressOf Receive)
        Return True

ErrHandler:
        DealError(Err.Description & "  @  CloudSocket.Connect")
        Return False
    End Function

    Private Sub Receive(ByVal state As Object)
        On Error GoTo ErrHandler

        Dim rResult As WebSocketReceiveResult
        ' Each blocking read fills at most 8192 bytes, and oMessage gathers the reads until
        ' EndOfMessage. For example, a 20000-byte message arrives as 8192 + 8192 + 3616 bytes and
        ' is decoded once.
        Dim vBlock(8191) As Byte
        Dim oMessage As New IO.MemoryStream
        Do While m_Socket.State = WebSocketState.Open
            rResult = m_Socket.ReceiveAsync(New ArraySegment(Of Byte)(vBlock), CancellationToken.None).Result
            If rResult.MessageType = WebSocketMessageType.Close OrElse m_Closed Then Exit Do
            oMessage.Write(vBlock, 0, rResult.Count)
            If rResult.EndOfMessage Then
                ' The whole message is decoded as UTF-8 in one step, so a multibyte character
                ' split across two reads still decodes correctly.
                m_Session.OnReceive(UCDatabase.StringToPacket(Encoding.UTF8.GetString(oMessage.ToArray)))
                oMessage.SetLength(0)
            End If
        Loop
        ' The loop ends when the socket leaves the Open state, when a Close message arrives, or
        ' when m_Closed is set. OnClose is raised only if Close did not start the shutdown.
        If Not m_Closed Then m_Session.OnClose()
        Exit Sub

ErrHandler:
        DealError(Err.Description & "  @  CloudSocket.Receive")
        ' A failed read also ends the session, unless Close already ran.
        If Not m_Closed Then m_Session.OnClose()
    End Sub

    Public Sub Close()
        On Error GoTo ErrHandler

        m_Closed = True
        ' The flag is set first, so a Receive that is still running sees it. The close handshake
        ' is given at most five seconds.
        m_Socket.CloseAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).Wait(TimeSpan.FromSeconds(5))
        Exit Sub

ErrHandler:
        DealError(Err.Description & "  @  CloudSocket.Close")
    End Sub

    Public Function Send(ByVal sData As String) As Boolean
        On Error GoTo ErrHandler

        ' Each string goes out as one complete UTF-8 text message. The result is False if the send
        ' does not finish within ten seconds or if it fails.
        Return m_Socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(sData)), WebSocketMessageType.Text, True, CancellationToken.None).Wait(TimeSpan.FromSeconds(10))

ErrHandler:
        DealError(Err.Description & "  @  CloudSocket.Send")
        Return False
    End Function
End Class
