Imports System.Collections.Concurrent
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The common device as the program sets it up (settings file beside the program, accounts from
''' the stand-in plug-in), shared by the tests, and helpers to wait for what it reports.
''' </summary>
Public Module Harness
    Public Const NumberA As String = "02071234001"
    Public Const NumberB As String = "02071234002"
    Public Const NumberC As String = "02071234003"
    Public Const HandsetC As String = "<Account><Id>PhoneC</Id><Sort>4</Sort><ShortName>devUC.Device</ShortName><Name>Carl's handset</Name><Device>" & NumberC & "</Device></Account>"
    Private m_Loaded As Boolean = False

    Public Function Dev() As Device
        SyncLock GetType(Harness)
            If Not m_Loaded Then
                Device.GetInstance.SetProperty("Translation", New Translation(gAppDisplayName, "EnglishUK"))
                Device.GetInstance.Initialize(Common.Settings.SubPacket("Configuration"))
                Device.GetInstance.Load()
                m_Loaded = True
                AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf StopWorkers
            End If
        End SyncLock
        Return Device.GetInstance
    End Function

    ''' <summary>
    ''' Under Mono a worker that swallows the abort at shutdown keeps the process alive, so the
    ''' queues and the cache thread are ended first.
    ''' </summary>
    Private Sub StopWorkers(ByVal sender As Object, ByVal e As EventArgs)
        Dev.Unload()
        PeerQueue.Dispose()
        CType(GetType(Device).GetField("_fifoQueue", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Dev), EventQueue).Dispose()
        Thread.Sleep(1500)
    End Sub

    ''' <summary>
    ''' Runs a test with one more account configured and loaded, then sets the device up as shipped.
    ''' </summary>
    Public Sub WithAccount(ByVal sAccount As String, ByVal oTest As Action)
        Dim xConfig As dbPacket = Common.Settings.SubPacket("Configuration").Clone("")
        xConfig.Append(UCDatabase.StringToPacket(sAccount))
        Dev.Initialize(xConfig)
        Dev.Load()
        Try
            oTest()
        Finally
            HangupAll()
            Dev.Initialize(Common.Settings.SubPacket("Configuration"))
            Dev.Load()
        End Try
    End Sub

    Public Function WaitFor(ByVal bCondition As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until bCondition() OrElse Now > dEnd
            Thread.Sleep(50)
        Loop
        Return bCondition()
    End Function

    ''' <summary>
    ''' The device's connection in a state, once it is there.
    ''' </summary>
    Public Function Conn(ByVal sState As String) As Connection
        Dim oConn As Connection = Nothing
        WaitFor(Function()
                    oConn = Dev.GetConnection("", sState)
                    Return oConn IsNot Nothing
                End Function)
        Return oConn
    End Function

    Public Sub HangupAll()
        For Each xConn As dbPacket In CType(Dev.GetProperty("Connections"), dbPacket).SubPackets
            Dev.Hangup(xConn.Id)
        Next
        WaitFor(Function() Dev.ConnectionsCount = 0)
    End Sub

    ''' <summary>
    ''' Collects the DeviceEvents raised while it lives.
    ''' </summary>
    Public Class Events
        Implements IDisposable
        Public ReadOnly Items As New ConcurrentQueue(Of dbPacket)

        Public Sub New()
            AddHandler Dev.DeviceEvent, AddressOf Items.Enqueue
        End Sub

        Public Function Wait(ByVal sEvent As String, Optional ByVal bMatch As Func(Of dbPacket, Boolean) = Nothing) As dbPacket
            Dim xFound As dbPacket = Nothing
            WaitFor(Function()
                        xFound = Items.FirstOrDefault(Function(x) UCase(x.Value("Event")) = sEvent AndAlso (bMatch Is Nothing OrElse bMatch(x)))
                        Return xFound IsNot Nothing
                    End Function)
            Return xFound
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler Dev.DeviceEvent, AddressOf Items.Enqueue
        End Sub
    End Class
End Module

''' <summary>
''' A server on 127.0.0.1 for the sessions to reach: accepts one connection and reads and writes
''' raw bytes.
''' </summary>
Public Class LoopbackServer
    Implements IDisposable
    Private m_Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Public Stream As IO.Stream
    Public Client As Net.Sockets.TcpClient

    Public Sub New()
        m_Listener.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, Net.IPEndPoint).Port
        End Get
    End Property

    Public Function Accept() As IO.Stream
        Client = m_Listener.AcceptTcpClient()
        Stream = Client.GetStream
        Stream.ReadTimeout = 10000
        Return Stream
    End Function

    Public Function Read() As Byte()
        Dim vBytes(65535) As Byte
        Dim iRead As Integer = Stream.Read(vBytes, 0, vBytes.Length)
        ReDim Preserve vBytes(iRead - 1)
        Return vBytes
    End Function

    Public Function ReadText() As String
        Return Text.Encoding.UTF8.GetString(Read())
    End Function

    Public Sub Write(ByVal vBytes As Byte())
        Stream.Write(vBytes, 0, vBytes.Length)
        Stream.Flush()
    End Sub

    Public Sub Write(ByVal sText As String)
        Write(Text.Encoding.UTF8.GetBytes(sText))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Client IsNot Nothing Then Client.Close()
        m_Listener.Stop()
    End Sub
End Class
