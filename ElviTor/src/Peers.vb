' Keeps a dictionary of Peer objects keyed by id, and a queue that delivers dbPacket events on a
' thread-pool worker. Peers.Add builds a Peer and stores it under the dictionary lock. On request,
' Add also subscribes to the Peer's Updated event, so that non-empty changes are raised again with
' the Peer looked up by its id. Remove and Dispose dispose the Peers they handle. The EventQueue
' constructor starts one worker that waits on a ManualResetEvent, which EnqueuePacket sets. The
' worker dequeues packets one at a time and raises NextEvent, until Dispose or a CLOSEQUEUE
' command stops it.
Imports System.Threading

Public Class Peers
    Implements IEnumerable, IDisposable

    Public Event Added(ByVal sEntityId As String, ByVal _Peer As Peer)
    Public Event Updated(ByVal sEntityId As String, ByVal _Peer As Peer, ByVal sChanges As String)
    Public Event Removed(ByVal sEntityId As String)

    Private m_Dictionary As New Dictionary(Of String, Peer)

    Public Sub New()
        On Error GoTo eh
        Exit Sub
eh:
        DealError(Err.Description & " @ Peers_New")
        Resume Next
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' The peers are copied under the lock that Add and Remove take, so the enumeration does not
        ' see the list change.
        SyncLock m_Dictionary
            Return New List(Of Peer)(m_Dictionary.Values).GetEnumerator
        End SyncLock
    End Function


    ''' <summary>
    ''' An existing id gives FAILURE/DUPLICATE, and a Peer that is not Valid gives FAILURE/NOENTITY
    ''' and is never stored. The Updated handler is attached only after the lock is released, so a
    ''' change raised in between is not forwarded.
    ''' </summary>
    Public Function Add(ByVal sPeerId As String, Optional ByVal bWithEvents As Boolean = False) As dbResult

        Dim oPeer As Peer
        On Error GoTo eh
        GoTo DoIt
eh:
        DealError(Err.Description & " @ Peers_Add")
        Resume Next
DoIt:

        SyncLock m_Dictionary
            ' Returning from inside SyncLock still releases the lock.
            If m_Dictionary.ContainsKey(sPeerId) Then Return New dbResult("FAILURE", "DUPLICATE")
            oPeer = New Peer(sPeerId, bWithEvents)
            If Not oPeer.Valid Then Return New dbResult("FAILURE", "NOENTITY")

            m_Dictionary.Add(sPeerId, oPeer)

        End SyncLock


        If bWithEvents Then
            AddHandler oPeer.Updated, AddressOf HandleUpdateEvent
        End If

        Return New dbResult("SUCCESS")

    End Function

    ''' <summary>
    ''' The Peer is disposed before its entry is dropped. An unknown id gives FAILURE/NOENTITY and
    ''' changes nothing.
    ''' </summary>
    Public Function Remove(ByVal sPeerId As String) As dbResult
        On Error GoTo eh
        GoTo DoIt
eh:
        DealError(Err.Description & " @ Peers_Add")
        Resume Next
DoIt:

        SyncLock m_Dictionary
            If Not m_Dictionary.ContainsKey(sPeerId) Then Return New dbResult("FAILURE", "NOENTITY")

            m_Dictionary.Item(sPeerId).Dispose()
            m_Dictionary.Remove(sPeerId)

        End SyncLock
        Return New dbResult("SUCCESS")

    End Function


    ''' <summary>
    ''' An unknown id yields Nothing rather than an exception, and HandleUpdateEvent depends on that
    ''' to skip Peers already removed.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal sId As String) As Peer
        Get
            SyncLock m_Dictionary
                If m_Dictionary.ContainsKey(sId) Then
                    Return m_Dictionary.Item(sId)
                Else
                    Return Nothing
                End If
            End SyncLock

        End Get

    End Property

    ''' <summary>
    ''' The incoming packet is not passed on. Subscribers get the current Peer from the dictionary,
    ''' and only when sChanges is non-empty.
    ''' </summary>
    Friend Sub HandleUpdateEvent(ByVal Id As String, ByVal Packet As dbPacket, ByVal sChanges As String)
        On Error GoTo eh
        GoTo DoIt
eh:
        DealError(Err.Description & " @ HandleUpdateEvent")
        Resume Next
DoIt:
        Dim oPeer As Peer

        If Len(sChanges) > 0 Then
            oPeer = Me.Item(Id)
            If Not oPeer Is Nothing Then
                RaiseEvent Updated(Id, oPeer, sChanges)
            End If
        End If
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose

        On Error GoTo eh
        GoTo DoIt
eh:
        DealError(Err.Description & " @ Dispose")
        Resume Next
DoIt:
        Dim oPeer As Peer
        ' Each stored Peer is disposed, but the entries remain in the dictionary.
        For Each oPeer In m_Dictionary.Values
            If Not oPeer Is Nothing Then oPeer.Dispose()
        Next

        GC.SuppressFinalize(Me)
    End Sub


End Class

Public Class EventQueue
    Public Event NextEvent(ByVal pEvent As dbPacket)

    Dim qMaster As New Queue(Of dbPacket)
    ''' <summary>
    ''' The event stays set while packets are waiting and is reset when the worker empties the
    ''' queue, so WaitOne blocks only on an empty queue.
    ''' </summary>
    Dim mrQueued As New ManualResetEvent(False)  ' allow this async queue to enter a paused state
    Dim Synch_Lock = New Object  ' needed for a single threaded lock

    Dim bQuit As Boolean = False
    Dim bAsynch As Boolean = False

    Sub New(Optional ByVal bAsynchronous As Boolean = False )
        On Error GoTo eh
        GoTo DoIt
eh:
        DealError(Err.Description & "  @  EventQueue.New")
        Resume Next
DoIt:
        bAsynch = bAsynchronous
        ' Each EventQueue starts exactly one worker, so packets leave the queue in arrival order.
        ThreadPool.QueueUserWorkItem(AddressOf QueueWorker, Nothing)

    End Sub

    Public Sub Dispose()
        On Error GoTo eh
        GoTo DoIt
eh:
        DealError(Err.Description & "  @  EventQueue.Dispose")
        Resume Next
DoIt:

        ' Setting the event wakes a worker blocked in WaitOne. The worker then sees bQuit and
        ' exits without dequeuing.
        bQuit = True
        mrQueued.Set()  ' release the queue worker to exit

    End Sub

    Private Sub QueueWorker(ByVal stateInfo As Object)   ' runs asynh when the ThreadPool processes us
        Dim Packet As dbPacket = Nothing
        On Error GoTo eh
        GoTo DoIt
eh:
        DealError(Err.Description & "  @  EventQueue.QueueWorker")
        Resume Next
DoIt:
        Do Until bQuit
            mrQueued.WaitOne()     ' pause here until an event gets queued
            Packet = Nothing

            If bQuit Then Exit Sub

            SyncLock qMaster
                Packet = qMaster.Dequeue
                ' The reset happens under the same lock as EnqueuePacket's Set, so a packet added
                ' concurrently always leaves the event set.
                If qMaster.Count = 0 Then mrQueued.Reset()
            End SyncLock

            ' The command match ignores case. The close packet is not raised to handlers, and
            ' packets queued behind it stay in the queue.
            If UCase(Packet.Value("Command")) = "CLOSEQUEUE" Then Exit Sub

            If bAsynch Then     ' if we are running asynchronously, i.e., calls do not require to be processed sequentially, then just call the handler
                RaiseEvent NextEvent(Packet)
            Else             ' if we are processing calls using this object synchronously, then we must get a lock for each event to prevent multiple calls from processing concurrently
                ' Handlers run while holding Synch_Lock, which is private to this instance.
                SyncLock Synch_Lock
                    RaiseEvent NextEvent(Packet)
                End SyncLock
            End If
        Loop
        Exit Sub

    End Sub

    Sub EnqueueCommand(ByVal Cmd As String, Optional ByVal sData As String = "")
        On Error GoTo eh

        GoTo DoIt
eh:
        DealError(Err.Description & "  @  EventQueue.QuickCommand")
        Resume Next
DoIt:

        ' Cmd and sData are inserted as they are, so sData must already be packet child elements.
        ' For example, Cmd "CloseQueue" produces <Packet><Command>CloseQueue</Command></Packet>,
        ' which stops the worker.
        Me.EnqueuePacket(UCDatabase.StringToPacket("<Packet><Command>" & Cmd & "</Command>" & sData & "</Packet>"))

    End Sub

    ReadOnly Property Count
        Get
            Return qMaster.Count
        End Get
    End Property

    Public Sub EnqueuePacket(ByVal Packet As dbPacket)
        On Error GoTo eh
        GoTo DoIt
eh:
        DealError(Err.Description & "  @  EventQueue.EnqueuePacket")
        Resume Next
DoIt:

        SyncLock qMaster
            qMaster.Enqueue(Packet)
            mrQueued.Set()     ' release the queue worker from its paused state
        End SyncLock
    End Sub

End Class
