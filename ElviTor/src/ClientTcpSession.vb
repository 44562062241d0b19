' Opens the client side of a TCP session to a server over plain TCP, TLS over TCP, or a cloud
' socket, and forwards what arrives as events. The constructor turns the requested session type
' into a base type plus the Encrypted or SSL flag, then queues AsyncConnect on the thread pool, so
' construction returns before any connection exists. AsyncConnect reports the outcome as a
' CONNECTED or CONNECTIONFAILED AsyncEvent. When a request id was given, it also reports through
' AddSynchResult for ids starting with "$$", or through AsyncResponse otherwise. Incoming packets
' pass through the EventQueue to m_Queue_NextEvent, which splits them into responses and general
' events, while text and binary data are raised directly under a shared lock.
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Thread
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Imports Microsoft.VisualBasic
Imports System.Threading

Public Class ClientTcpSession
    Inherits TcpSession
    ' ##################################################################################################################
    ' Client class:
    ' A Client Class will initiate the client side of a TCP Connection over DDP to a defined server.
    ' ##################################################################################################################

    Public Tag As Object

    ''' <summary>
    ''' Raised for queued packets that carry a RequestId, and for the connect outcome when the
    ''' request id does not start with "$$".
    ''' </summary>
    Public Event AsyncResponse(ByVal sRequestId As String, ByVal xResult As dbResult)
    Public Event AsyncEvent(ByVal sEventCategory As String, ByVal sEvent As String, ByVal xPacket As dbPacket)
    ''' <summary>
    ''' AsyncData and AsyncText are raised from NewData and NewText, which the binary and text
    ''' OnReceive overloads call.
    ''' </summary>
    Public Event AsyncData(ByVal Bytes() As Byte)
    Public Event AsyncText(ByVal sText As String)


    Private m_Server As String
    Private m_Port As Long

    Private m_certs As X509CertificateCollection
    ''' <summary>
    ''' Stays Nothing for Text and Binary sessions, which is why Close checks it before disposing.
    ''' </summary>
    Private WithEvents m_Queue As EventQueue

    Private syConnect As New Object
    ''' <summary>
    ''' NewData and NewText share this lock, so this session never raises a data event and a text
    ''' event at the same time.
    ''' </summary>
    Private syncTCP As New Object

    ''' <summary>
    ''' Shared by every session; while True, AsyncConnect installs ValidationHandler on the
    ''' SslStream.
    ''' </summary>
    Public Shared IgnoreSslErrors As Boolean = True

    Public Shared RandomizeDns As Boolean = False
    ''' <summary>
    ''' Shared index into the resolved address list, so successive connects from any session rotate
    ''' through the addresses; -1 means no start point has been picked yet.
    ''' </summary>
    Public Shared LastRandom As Integer = -1

    Public Sub New(ByVal sServer As String, ByVal lPort As Long, Optional ByVal sRequestId As String = "", Optional ByVal csType As ClientSessionType = ClientSessionType.Packet, Optional ByVal bAsyncEvents As Boolean = False, Optional ByVal certs As X509CertificateCollection = Nothing)
        ' ************************************************************************************************
        ' New
        ' Create a new TcpClient and connect to the server.
        ' ************************************************************************************************
        On Error GoTo Err_Handler


        m_ConnReqId = sRequestId
        m_certs = certs

        ' The test runs before the SSL types are mapped, so SSLText and SSLBinary still get a
        ' queue.
        If csType <> ClientSessionType.Text And csType <> ClientSessionType.Binary Then
            m_Queue = New EventQueue(bAsyncEvents)
        End If

        ' For example, SSLText leaves m_Type as Text with SSL set, while Cloud falls through to
        ' the last Else unchanged, which is the value AsyncConnect branches on.
        If csType = ClientSessionType.EncryptedPacket Then
            m_Type = ClientSessionType.Packet
            Encrypted = True

        Else

            If csType = ClientSessionType.SSLPacket Then
                m_Type = ClientSessionType.Packet
                SSL = True

            ElseIf csType = ClientSessionType.SSLText Then
                m_Type = ClientSessionType.Text
                SSL = True

            ElseIf csType = ClientSessionType.SSLBinary Then
                m_Type = ClientSessionType.Binary
                SSL = True

            Else
                m_Type = csType
            End If
        End If


        m_Server = Trim(sServer)
        m_Port = lPort

        ' The caller must wait for the CONNECTED or CONNECTIONFAILED event, or for the request id
        ' result, before using the session.
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf AsyncConnect)


Cleanup:
        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.New")
        ' Resume Next continues with the statement after the one that failed, so a failing step
        ' does not stop the constructor.
        Resume Next

    End Sub

    Private Sub AsyncConnect(ByVal state As Object)
        Dim iResult As dbResult
        Dim oClient As TcpClient
        Dim oConnect As IAsyncResult
        Dim trySocket As String

        ' Default failure text; Err_Handler replaces it with the caught error's description, so a
        ' later failure result carries the real cause.
        Dim errMsg As String = "Could not connect: " & m_Server & ":" & m_Port

        On Error GoTo Err_Handler

        If m_Type = ClientSessionType.Cloud Then
            errMsg = "Could not connect to cloud server: " & m_Server

            Dim cloudSocket As New CloudSocket(Me)
            If cloudSocket.Connect(m_Server) Then
                m_CloudSocket = cloudSocket
                iResult = New dbResult("SUCCESS")
                RaiseEvent AsyncEvent("System", "CONNECTED", New dbPacket)
            Else
                iResult = New dbResult("FAILURE", "NOSESSION", errMsg)
                RaiseEvent AsyncEvent("System", "CONNECTIONFAILED", iResult.Packet)
            End If
            ' Len of a non-empty id is non-zero and so counts as True; an empty id means nobody
            ' waits for a result.
            If Len(m_ConnReqId) Then
                If Left(m_ConnReqId, 2) = "$$" Then
                    AddSynchResult(m_ConnReqId, iResult)
                Else
                    RaiseEvent AsyncResponse(m_ConnReqId, iResult)
                End If
            End If

        Else

            oClient = New TcpClient
            ' Pauses 100 ms before every TCP connect attempt.
            System.Threading.Thread.Sleep(100)


            trySocket = m_Server
            If RandomizeDns Then
                '-- Speed up connection times on listing sites
                Dim ipAddresses As Object() = Dns.GetHostAddresses(m_Server)

                If ipAddresses Is Nothing Then
                    ipAddresses = New String() {m_Server}
                End If

                If LastRandom = -1 Then
                    Randomize()
                    ' First use only picks a random start, which is then advanced. With 3
                    ' addresses and Rnd giving 0.7, Int(0.7 * 3) is 2, the increment makes it 3,
                    ' which is past UBound 2, so index 0 is used first, then 1, 2, 0 on later
                    ' connects.
                    LastRandom = Int(Rnd() * (UBound(ipAddresses) + 1))
                End If
                LastRandom = LastRandom + 1
                If LastRandom > UBound(ipAddresses) Then LastRandom = 0

                trySocket = ipAddresses(LastRandom).ToString
                If Len(trySocket) = 0 Then trySocket = m_Server
            End If

            Common.DiagnosticsOutput("Connect", trySocket, "", "")

            ' Waits at most 10 seconds for the connect. Success is judged afterwards by
            ' oClient.Connected.
            SyncLock syConnect
                oConnect = oClient.BeginConnect(trySocket, m_Port, Nothing, Nothing)
                oConnect.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(10))
            End SyncLock

            ' A refused connect, or one still pending after the 10 second wait, leaves Connected
            ' False and falls through to ConnectFailed.
            If oClient.Connected Then
                oClient.EndConnect(oConnect)


                If SSL Then
                    If IgnoreSslErrors Then
                        m_TLS = New SslStream(oClient.GetStream, False, AddressOf ValidationHandler)
                    Else
                        m_TLS = New SslStream(oClient.GetStream, False)
                    End If
                    ' m_Socket is held at Nothing during the handshake and is set only once the
                    ' stream is usable.
                    m_Socket = Nothing
                    m_Tag = "TLS"
                    m_TLS.ReadTimeout = 5000

                    ' The certificate is checked against m_Server, not the randomized address. If
                    ' the handshake throws, Err_Handler resumes at the CanWrite test, which is
                    ' False on an unauthenticated stream, so the attempt goes to ConnectFailed.
                    m_TLS.AuthenticateAsClient(m_Server, m_certs, ServicePointManager.SecurityProtocol, True)
                    If m_TLS.CanWrite Then
                    Else
                        GoTo ConnectFailed
                    End If
                End If

                ' Set for both plain and TLS sessions, so RemoteIP works either way.
                m_Socket = oClient.Client

                If SSL Then
                    ' Reading starts before CONNECTED is raised, so no incoming data is missed;
                    ' the plain path reads at most 8192 bytes per receive.
                    m_TLS.BeginRead(m_ByteBlock, 0, m_ByteBlock.Length, AddressOf DoSslDataReceive, m_TLS)
                Else
                    m_Socket.BeginReceive(m_ByteBlock, 0, 8192, SocketFlags.None, AddressOf DoReceive, m_Socket)
                End If
                RaiseEvent AsyncEvent("System", "CONNECTED", New dbPacket)
                If Len(m_ConnReqId) Then
                    iResult = New dbResult("SUCCESS")
                    If Left(m_ConnReqId, 2) = "$$" Then
                        AddSynchResult(m_ConnReqId, iResult)
                    Else
                        RaiseEvent AsyncResponse(m_ConnReqId, iResult)
                    End If
                End If
                ' Leaves before the failure block, which would otherwise close the new socket.
                Exit Sub
            End If

ConnectFailed:
            ' Releases the unconnected socket before the failure is reported to the waiter and to
            ' event listeners.
            oClient.Client.Close()
            m_Socket = Nothing
            iResult = New dbResult("FAILURE", "NOSESSION", errMsg)
            If Len(m_ConnReqId) Then
                If Left(m_ConnReqId, 2) = "$$" Then
                    AddSynchResult(m_ConnReqId, iResult)
                Else
                    RaiseEvent AsyncResponse(m_ConnReqId, iResult)
                End If
            End If
            RaiseEvent AsyncEvent("System", "CONNECTIONFAILED", iResult.Packet)
        End If

Cleanup:
        Exit Sub
Err_Handler:
        errMsg = Err.Description
        Resume Next

    End Sub

    ''' <summary>
    ''' Installed only while IgnoreSslErrors is set, so every certificate is accepted.
    ''' </summary>
    Private Function ValidationHandler(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslpolicyerrors As SslPolicyErrors) As Boolean
        Return True
    End Function
    Public ReadOnly Property RemoteIP() As String
        Get
            ' A cloud session has no socket of its own.
            If m_Socket Is Nothing Then Return ""
            ' Reports only the address part of the remote endpoint, without the port.
            Return CType(m_Socket.RemoteEndPoint, IPEndPoint).Address.ToString

        End Get
    End Property

    Friend Overrides Sub OnClose()
        ' *************************************************************************************
        ' OnClose
        ' We have just been disconnected from the server, so have to inform the client.
        ' *************************************************************************************
        On Error GoTo Err_Handler


        RaiseEvent AsyncEvent("System", "DISCONNECTED", New dbPacket)

Cleanup:
        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.OnClose")
        Resume Next

    End Sub

    Friend Overrides Sub OnReceive(ByVal Packet As dbPacket)
        ' ***************************************************************************************
        ' OnReceive
        ' Data has been received via the socket.  
        ' ***************************************************************************************
        On Error GoTo Err_Handler

        ' The queue raises NextEvent for each packet, and m_Queue_NextEvent routes it; how soon
        ' that happens depends on the bAsyncEvents setting passed to the queue.
        m_Queue.EnqueuePacket(Packet)


Cleanup:
        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.OnReceive")
        Resume Next

    End Sub
    Private Sub RaiseAsyncResponse(ByVal state As Object)
        ' **************************************************************************************
        ' RaiseAsyncResponse
        ' Method used to return a ASynchronous Event to the calling EmbeddedClient object.
        ' **************************************************************************************
        On Error GoTo Err_Handler
        Dim xPacket As dbPacket = CType(state, dbPacket)
        ' A missing RequestId becomes an empty string, and the whole packet is wrapped as the
        ' result.
        RaiseEvent AsyncResponse(xPacket.Value("RequestId", ""), New dbResult(xPacket))

Cleanup:
        Exit Sub

Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.RaiseAsyncResponse")
        Resume Next
    End Sub

    Friend Overrides Sub OnReceive(ByVal Bytes() As Byte, ByVal iLength As Integer)
        ' ***************************************************************************************
        ' OnReceive
        ' TCPServer object with binary data.
        ' we resize the bytearray to the actual length of the received data
        ' ***************************************************************************************
        On Error GoTo Err_Handler

        ' ReDim Preserve allocates a new array holding the first iLength bytes, so the caller's
        ' buffer keeps its size. For example, a 100-byte read into an 8192-byte block yields a
        ' 100-element array with indexes 0 to 99.
        ReDim Preserve Bytes(0 To (iLength - 1))
        NewData(Bytes)

Cleanup:
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.OnReceive2")
        Resume Next

    End Sub
    Friend Overrides Sub OnReceive(ByVal sText As String)
        ' ***************************************************************************************
        ' OnReceive
        ' TCPServer object with text data.
        ' ***************************************************************************************
        On Error GoTo Err_Handler

        NewText(sText)

Cleanup:
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.OnReceive3")
        Resume Next

    End Sub


    Friend Sub NewEvent(ByVal State As Object)
        ' *************************************************************************************
        ' NewEvent
        ' This Method is executed asynchronously, to send an Event Message to the Client Class
        ' *************************************************************************************
        On Error GoTo Err_Handler

        Dim xPacket As dbPacket = CType(State, dbPacket)
        ' Event names are upper-cased, so listeners can compare them without regard to case, and
        ' the category is always "General".
        RaiseEvent AsyncEvent("General", UCase(xPacket("Event")), xPacket)


Cleanup:
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.NewEvent")
        Resume Next

    End Sub
    Friend Sub NewData(ByVal State As Object)
        On Error GoTo Err_Handler
        SyncLock syncTCP
            RaiseEvent AsyncData(State)
        End SyncLock

Cleanup:
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.NewData")
        Resume Next

    End Sub
    Friend Sub NewText(ByVal State As Object)
        On Error GoTo Err_Handler
        SyncLock syncTCP
            RaiseEvent AsyncText(State)
        End SyncLock

Cleanup:
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  ClientTcpSession.NewText")
        Resume Next

    End Sub

    Public Sub Close()
        On Error GoTo Err_Handler

        ' The queue is disposed first, so no more packet events are raised while the connection is
        ' torn down.
        If Not m_Queue Is Nothing Then
            m_Queue.Dispose()

        End If
        ' A cloud session closes its WebSocket; cloud sessions and failed connects have no socket.
        If Not m_CloudSocket Is Nothing Then m_CloudSocket.Close()
        ' Cloud sessions and failed connects have no socket, so closing stops here for them.
        If m_Socket Is Nothing Then
            Exit Sub
        End If
        m_Socket.Close()


Cleanup:
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Session.Close")
        Resume Next
    End Sub
    ''' <summary>
    ''' A packet with a RequestId answers an earlier request and is raised as AsyncResponse; one
    ''' without is raised as a general AsyncEvent.
    ''' </summary>
    Private Sub m_Queue_NextEvent(ByVal pEvent As dbPacket) Handles m_Queue.NextEvent
        On Error GoTo Err_Handler

        Dim sRequestId As String = pEvent.Value("RequestId", "")
        If Len(sRequestId) = 0 Then
            NewEvent(pEvent)
        Else
            RaiseAsyncResponse(pEvent)
        End If
Cleanup:
        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Session.m_Queue_NextEvent")
        Resume Next

    End Sub
End Class
