' Peer holds one peer's record fetched from a device, and the PeerGlobal module lets several Peer
' objects for the same id share a single device monitor. Each Peer created with events joins a
' per-id PeerMonitor. The first Peer for an id starts monitoring, and disposing the last one stops
' it. Device peer events go to ProcessPeerEvent, which hands them to every registered Peer for
' that id; each Peer merges the update and raises Updated when something changed.
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports Microsoft.VisualBasic

Module PeerGlobal
    ''' <summary>
    ''' Shared device used by the id-only Peer constructor and by the queue handler below.
    ''' </summary>
    Public gCommonDevice As Device = Device.GetInstance

    ''' <summary>
    ''' Keyed by peer id; every read and write of the dictionary happens under SyncLock on it.
    ''' </summary>
    Friend PeerMonitorList As New Dictionary(Of String, PeerMonitor)

    Friend WithEvents PeerQueue As New EventQueue(False)

    ''' <summary>
    ''' Count is the number of live event-enabled Peers for one id. PeersWithEvents starts with a
    ''' single empty slot at index 0 that is never filled, so peers occupy index 1 upward and
    ''' disposed peers leave Nothing behind.
    ''' </summary>
    Friend Class PeerMonitor
        Public Count As Integer = 0
        Public PeersWithEvents(0) As Peer
    End Class

    ''' <summary>
    ''' Events for ids with no monitor are ignored. The monitor is looked up under the lock, but its
    ''' array is walked after the lock is released, and empty slots are skipped.
    ''' </summary>
    Public Sub ProcessPeerEvent(ByVal sPeerId As String, ByVal Packet As dbPacket)
        On Error GoTo ErrorHandler
        On Error Resume Next
        Dim oMonitor As PeerMonitor = Nothing

        SyncLock PeerMonitorList
            If PeerMonitorList.ContainsKey(sPeerId) Then
                oMonitor = PeerMonitorList.Item(sPeerId)
            End If
        End SyncLock
        If oMonitor Is Nothing Then Exit Sub

        If oMonitor.PeersWithEvents Is Nothing Then Exit Sub

        Dim Peer As Peer
        For Each Peer In oMonitor.PeersWithEvents
            If Not Peer Is Nothing Then
                Peer.HandleUpdateEvent(Packet)
            End If
        Next

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & " @ ProcessPeerEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' For a new id, the constructor both queues a Monitor command, which arrives here and goes to
    ''' gCommonDevice, and calls MonitorPeer on its own device directly.
    ''' </summary>
    Private Sub PeerQueue_NextEvent(ByVal pEvent As dbPacket) Handles PeerQueue.NextEvent
        On Error GoTo ErrorHandler
        On Error Resume Next
        Dim sId As String

        sId = pEvent.Value("Id")
        gCommonDevice.MonitorPeer(sId)

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & " @ PeerQueue_NextEvent")
        Resume Next
    End Sub

End Module


Public Class Peer
    Inherits dbPacket
    Implements IDisposable

    Event Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)
    Event Removed(ByVal sEntityId As String)

    ''' <summary>
    ''' Set only when the device returned a record, and Valid depends on it.
    ''' </summary>
    Private m_Id As String
    ''' <summary>
    ''' Set only for peers created with events; Dispose needs it to stop monitoring.
    ''' </summary>
    Private m_MonitorId As String
    Private m_bWithEvents As Boolean
    ''' <summary>
    ''' While this field is set, the device's PeerEvent reaches m_Device_PeerEvent.
    ''' </summary>
    Friend WithEvents m_Device As Interfaces.IDevicePeers = Nothing


    Public Sub New(ByVal sId As String, Optional ByVal bWithEvents As Boolean = False)
        Me.New(gCommonDevice, sId, bWithEvents)
    End Sub

    Public Sub New(ByVal oDevice As Interfaces.IDevicePeers, ByVal sId As String, Optional ByVal bWithEvents As Boolean = False)
        On Error GoTo ErrorHandler
        On Error Resume Next
        Dim PeerNode As dbPacket
        Dim oMonitor As PeerMonitor
        Dim iIndex As Integer
        Dim bNew As Boolean = False

        m_Device = oDevice
        ' Without a device the Peer stays empty with no Id, so Valid is False.
        If m_Device Is Nothing Then Exit Sub

        m_bWithEvents = bWithEvents

        PeerNode = m_Device.GetPeer(sId)

        ' An unknown peer is marked Disabled and keeps an empty m_Id.
        If PeerNode Is Nothing Then
            Me.Value("Disabled") = "1"
        Else
            ' The device's record element is taken over and renamed "Peer", and its Id is set to
            ' sId exactly as the caller passed it.
            Me.XmlElement() = PeerNode.XmlElement()
            Me.Rename("Peer")
            Me.Value("Id") = sId
            m_Id = sId

            If bWithEvents Then
                SyncLock PeerMonitorList
                    If PeerMonitorList.ContainsKey(m_Id) Then
                        oMonitor = PeerMonitorList.Item(sId)
                    Else
                        oMonitor = New PeerMonitor
                        PeerMonitorList.Add(sId, oMonitor)
                        bNew = True
                    End If
                    ' For example, the first Peer for "x" creates the monitor, giving Count 1 and
                    ' filling index 1. A second Peer for "x" brings Count to 2 and fills index 2.
                    oMonitor.Count += 1
                    iIndex = UBound(oMonitor.PeersWithEvents) + 1
                    ReDim Preserve oMonitor.PeersWithEvents(iIndex)
                    oMonitor.PeersWithEvents(iIndex) = Me
                    m_MonitorId = sId
                End SyncLock


                ' Monitoring starts only for the first Peer of an id, after the lock has been
                ' released.
                If bNew Then
                    PeerQueue.EnqueueCommand("Monitor", "<Id>" & m_MonitorId & "</Id>")

                    m_Device.MonitorPeer(m_MonitorId)
                End If
            End If
        End If

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & " @ Peer_New")
        Resume Next
    End Sub

    Friend Sub HandleUpdateEvent(ByVal Packet As dbPacket)
        On Error GoTo ErrorHandler
        On Error Resume Next
        Dim sChanges As String

        ' Bookkeeping fields are stripped so only property values are merged. The removals happen
        ' on the packet passed in, which is the same packet each peer in one dispatch receives.
        Packet.Remove("EventNo")
        Packet.Remove("Event")
        Packet.Remove("Id")

        sChanges = Me.Merge(Packet)
        If Len(sChanges) > 0 Then
            RaiseEvent Updated(m_Id, Me, sChanges)
        End If

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & " @ HandleUpdateEvent")
        Resume Next
    End Sub

    Public ReadOnly Property Valid() As Boolean
        Get
            Return Len(m_Id) > 0
        End Get
    End Property

    ''' <summary>
    ''' The availability image is drawn at the top-left directly onto the State bitmap returned by
    ''' the device. Without a device both images stay Nothing and the result is Nothing.
    ''' </summary>
    Public ReadOnly Property Picture() As System.Drawing.Bitmap
        Get
            On Error GoTo ErrorHandler
            On Error Resume Next
            Dim State As Bitmap = Nothing
            Dim Availability As Bitmap = Nothing

            If m_Device IsNot Nothing Then
                State = m_Device.GetPicture("State", Me.Value("State"))
                Availability = m_Device.GetPicture("Availability", Me.Value("Availability"))
            End If

            If Availability IsNot Nothing Then
                Dim objGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(State)
                objGraphics.DrawImageUnscaled(Availability, 0, 0)
                objGraphics.Dispose()
                objGraphics = Nothing
            End If

            Return State

            Exit Property
ErrorHandler:
            Call DealError(Err().Description & " @ Peer.Picture")
            Resume Next
        End Get
    End Property

    Public ReadOnly Property Photo() As Bitmap
        Get
            On Error GoTo ErrorHandler
            On Error Resume Next
            Dim oPhoto As Bitmap = Nothing

            ' With no device this call fails and is skipped, so the built-in photo is returned.
            oPhoto = m_Device.GetPicture("Peer", m_Id)
            If oPhoto Is Nothing Then
                oPhoto = My.Resources.Photo
            End If
            Return oPhoto

            Exit Property
ErrorHandler:
            Call DealError(Err().Description & " @ Peer.Photo")
            Resume Next
        End Get
    End Property

    Private Sub m_Device_PeerEvent(ByVal Packet As dbPacket) Handles m_Device.PeerEvent
        On Error GoTo ErrorHandler
        On Error Resume Next

        ' Dispatch goes by the packet's Id, not this peer's id, so every Peer subscribed to a
        ' device passes on that device's events for all ids.
        Call ProcessPeerEvent(Packet.Value("Id"), Packet)

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & " @ m_Device_PeerEvent")
        Resume Next
    End Sub

    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        On Error GoTo ErrorHandler
        On Error Resume Next
        Dim bUnmonitor As Boolean = False

        ' disposedValue stops repeated calls from decrementing Count more than once. Only a Peer
        ' created with events was counted.
        If Not Me.disposedValue Then

            ' A Peer without an id or without events was never counted, so it skips the monitor
            ' bookkeeping.
            If Len(m_Id) > 0 And m_bWithEvents Then
                SyncLock PeerMonitorList
                    Dim oMonitor As PeerMonitor

                    If PeerMonitorList.ContainsKey(m_Id) Then
                        oMonitor = PeerMonitorList.Item(m_Id)

                        oMonitor.Count -= 1
                        ' This peer leaves the list, so no more updates are merged into it.
                        For i As Integer = 1 To UBound(oMonitor.PeersWithEvents)
                            If oMonitor.PeersWithEvents(i) Is Me Then oMonitor.PeersWithEvents(i) = Nothing
                        Next
                        ' When the last Peer for an id goes, the entry is removed and the device
                        ' is told to unmonitor after the lock is released.
                        If oMonitor.Count <= 0 Then
                            PeerMonitorList.Remove(m_Id)
                            If Len(m_MonitorId) > 0 And m_Device IsNot Nothing Then
                                bUnmonitor = True
                            Else
                                bUnmonitor = False
                            End If
                        End If
                    End If
                End SyncLock
            End If

            If bUnmonitor = True Then
                m_Device.UnmonitorPeer(m_MonitorId)
            End If
            ' Letting go of the device ends this peer's subscription to its events.
            m_Device = Nothing

        End If
        ' Set on every call, so later calls skip all the cleanup above.
        Me.disposedValue = True

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & " @ Peer_Dispose")
        Resume Next
    End Sub

End Class
