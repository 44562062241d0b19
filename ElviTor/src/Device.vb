' Keeps the state of one device account: its connection list, device and agent state strings,
' configuration and log, and it sends numbered event packets to upper layers through
' RaiseDeviceEvent. Connection lookups lock the Connections array and skip empty slots and entries
' with an empty Id. They return a new Connection built from ConnItem.Clone after AddCallActions
' has run on it, not the stored entry. The posting methods share the EventNo counter and put m_Id
' in AccountId when it is empty. Each method uses On Error with Resume Next, so a failing
' statement is passed to DealError and execution goes on with the next one.
Imports System.Collections.Concurrent
Imports System.Web
Imports Interfaces

Partial Public Class Device
    Inherits MarshalByRefObject
    Implements IDevice, IDeviceCalendar, IDeviceContacts, IDeviceMessaging
    Implements IDeviceChat, IDeviceTasks, IDeviceTelephony, IDevicePeers, IDeviceMeeting, IDeviceVideo
    Private WithEvents m_DevUc As IDeviceAll = Nothing
    Protected m_Error As String
    Protected m_Id As String = ""
    Protected m_State As String = "INITIALIZING"
    Protected m_AgentState As String = "INITIALIZING"
    Protected m_UserState As String = "ONLINE"
    Protected m_Availability As String = "UNKNOWN"
    Protected m_AvailabilityUntil As DateTime = Date.MinValue
    Protected Friend m_Config As New dbPacket("Configuration")
    Protected m_Ready As Boolean = False
    Protected m_ConfigChanged As Boolean = False
    Protected m_Log As New dbPacket("Log")
    Protected m_Capabilities As New dbPacket("Capabilities")
    Protected m_Location As New dbPacket("Location")
    Protected m_Intersite As String = ""
    Private EventNo As Integer = 0
    Private m_Disabled As Boolean = False
    Private m_MultiDev As Boolean = False
    Private m_ActiveConnectionId As String = ""
    Private m_RingingConnectionId As String = ""
    Private m_HeldConnectionId As String = ""
    Private m_ConnectedConnectionId As String = ""
    Private m_LastMeetingId As String = ""
    Private m_Meeting As New dbPacket()
    ''' <summary>
    ''' Starts with one slot at index 0; PostStateEvent cuts the array back to that single slot with
    ''' ReDim Preserve.
    ''' </summary>
    Private Connections(0) As Connection
    Private m_MinSearchLen As Integer = 6
    Friend m_Branding As IBranding = Nothing
    Friend m_Branding2 As IBranding = Nothing
    Friend m_DevTelephony As IDeviceTelephony = Nothing
    Private syncDeviceEvent As Object = New Object
    Private WithEvents fifoQueue As EventQueue = New EventQueue(False)
    Private m_Translate As Translation = Nothing
    Private m_DialDeviceId As String = ""
    Private m_CurrentTel As String = ""
    Private m_Session As Session = Nothing
    Private m_CacheThread As Integer = 0
    Private m_CacheMins As Integer = 60
    Private m_Cache As New dbPacket()
    ''' <summary>
    ''' True when the process command line contains "-ShortDDI" in any letter case, because InStr
    ''' returns a position above zero only when the text is found.
    ''' </summary>
    Public gShortDdi As Boolean = InStr(Command(), "-ShortDDI", CompareMethod.Text) > 0
    Public gUnhandledException As Boolean = False
    Private syncSearch As Object = New Object
    Private Shared m_Instance As New Device()

    Public Event DeviceEvent As IDevice.DeviceEventEventHandler Implements IDevice.DeviceEvent
    Public Event PendingEvent As IDevice.PendingEventEventHandler Implements IDevice.PendingEvent
    Public Event MeetingEvent As IDeviceMeeting.MeetingEventEventHandler Implements IDeviceMeeting.MeetingEvent

    Public Property Id As String Implements IDevice.Id
        Get
            Id = m_Id
        End Get
        Set(value As String)
            m_Id = value
        End Set
    End Property

    Public Property Disabled As Boolean Implements IDevice.Disabled
        Get
            Disabled = m_Disabled
        End Get
        Set(value As Boolean)
            m_Disabled = value
        End Set
    End Property

    Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
        Get
            Return m_ActiveConnectionId
        End Get
    End Property

    Public ReadOnly Property RingingConnectionId As String Implements IDevice.RingingConnectionId
        Get
            Return m_RingingConnectionId
        End Get
    End Property

    Public ReadOnly Property HeldConnectionId As String Implements IDevice.HeldConnectionId
        Get
            Return m_HeldConnectionId
        End Get
    End Property

    Public ReadOnly Property ConnectedConnectionId As String Implements IDevice.ConnectedConnectionId
        Get
            Return m_ConnectedConnectionId
        End Get
    End Property

    Public Function GetConnection(ByVal ConnectionId As String) As Connection Implements IDevice.GetConnection
        ' The ByVal id goes into the ByRef overload with an empty State, so the caller gets no
        ' values back. An empty or "*" id returns the first valid connection.
        Return GetConnection(ConnectionId, "")
    End Function

    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDevice.GetConnection
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ GetConnection")
        Resume Next
GoThrough:
        ' "*" means no specific connection, so the state filter below picks the result.
        If ConnectionId = "*" Then ConnectionId = ""
        Dim oConn As dbPacket
        ' A 32-character id that parses as a Guid, meaning 32 hex digits without hyphens, is
        ' rewritten in the hyphenated 8-4-4-4-12 form so it can equal stored Ids kept in that
        ' form.
        If Len(ConnectionId) = 32 Then
            Dim oGuid As New Guid
            If Guid.TryParse(ConnectionId, oGuid) Then
                ConnectionId = oGuid.ToString
            End If


        End If

        SyncLock Connections.SyncRoot
            For Each ConnItem As Connection In Connections
                If Not ConnItem Is Nothing Then
                    If Len(ConnItem.Id) > 0 Then
                        ' found matching connectionid
                        If ConnItem.Id = ConnectionId Then
                            ' ConnectionId and State are ByRef and are written back, so the caller
                            ' learns which connection matched and its current state.
                            ConnectionId = ConnItem.Id
                            State = ConnItem.Value("State", Nothing)
                            oConn = ConnItem.Clone("")
                            AddCallActions(oConn)
                            Return New Connection(oConn)
                        ElseIf Len(ConnectionId) = 0 _
                               AndAlso (InStr(State & ",", ConnItem.Value("State", Nothing) & ",", CompareMethod.Text) Or Len(State) = 0) Then
                            ' one matching state requested
                            ConnectionId = ConnItem.Id
                            ' Reached when no id was given and either State is empty or the
                            ' connection's state is in the comma-separated State list. For
                            ' example, "RINGING,HELD" becomes "RINGING,HELD," and contains
                            ' "HELD,". The first such connection in array order wins.
                            State = ConnItem.Value("State", Nothing)
                            oConn = ConnItem.Clone("")
                            AddCallActions(oConn)
                            Return New Connection(oConn)
                        End If
                    End If
                End If
            Next
        End SyncLock
        ' Nothing means no id or state matched; GetConnectionFromHostId returns an empty
        ' Connection instead.
        Return Nothing
    End Function

    Public Function GetConnectionFromHostId(ByVal HostId As String) As Connection
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ GetConnectionFromHostId")
        Resume Next
GoThrough:
        Dim oConn As dbPacket
        SyncLock Connections.SyncRoot
            For Each ConnItem As Connection In Connections
                If Not ConnItem Is Nothing Then
                    ' check valid connection
                    If Len(ConnItem.Id) > 0 Then
                        ' Matches on the connection's HostId value rather than its Id, and returns
                        ' the first hit in array order.
                        If ConnItem.Value("HostId", Nothing) = HostId Then
                            HostId = ConnItem.Id
                            oConn = ConnItem.Clone("")
                            AddCallActions(oConn)
                            Return New Connection(oConn.Clone(""))
                        End If
                    End If
                End If
            Next
        End SyncLock
        ' Gives back an empty Connection rather than Nothing, so callers always get an object.
        Return New Connection
    End Function

    Public Property State As String Implements IDevice.State
        Get
            State = m_State
        End Get
        Set(value As String)
            m_State = value
        End Set
    End Property

    Friend Function InitializeBase(ByVal Config As dbPacket) As dbResult
        ' Initialize for Endpoint
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ InitializeBase")
        Resume Next
GoThrough:
        ' When the new configuration equals the current one, nothing changes: m_ConfigChanged is
        ' not set and nothing is logged.
        If Not m_Config Is Nothing AndAlso m_Config.Equals(Config) Then
            Return New dbResult("SUCCESS")
        End If

        m_Config = Config
        m_ConfigChanged = True

        ' verify config values
        If m_Config Is Nothing OrElse Not m_Config.Valid Then
            m_Config = New dbPacket("Configuration")
        End If

        ' m_Id is read from the configuration's Id value, with GetGuid(False) passed as the
        ' fallback argument.
        m_Id = m_Config.Value("Id", GetGuid(False))
        AppendLog("Initializing", "")

        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Index is 1-based and counts only non-empty entries with an Id, so 1 is the first real
    ''' connection whatever its array slot. Zero, a negative value or anything above
    ''' ConnectionsCount returns Nothing.
    ''' </summary>
    Public Function GetConnection(ByRef iIndex As Integer) As Connection
        Dim oConn As dbPacket, iCount As Integer
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ GetConnection (Index)")
        Resume Next
GoThrough:
        SyncLock Connections.SyncRoot
            For Each ConnItem As Connection In Connections
                If Not ConnItem Is Nothing Then
                    If Len(ConnItem.Id) > 0 Then
                        iCount = iCount + 1
                        If iCount = iIndex Then
                            oConn = ConnItem.Clone("")
                            AddCallActions(oConn)
                            Return New Connection(oConn)
                        End If
                    End If
                End If
            Next
        End SyncLock

        Return Nothing
    End Function

    ''' <summary>
    ''' Counts with the same filter as GetConnection(Index) and ConnectionIndex, so valid indexes
    ''' run from 1 to this value.
    ''' </summary>
    Public ReadOnly Property ConnectionsCount As Integer
        Get
            Dim iCount As Integer
            On Error GoTo cError
            GoTo GoThrough
cError:
            DealError(Err.Description & " @ ConnectionsCount")
            Resume Next
GoThrough:
            SyncLock Connections.SyncRoot
                For Each ConnItem As Connection In Connections
                    If Not ConnItem Is Nothing Then
                        If Len(ConnItem.Id) > 0 Then
                            iCount = iCount + 1
                        End If
                    End If
                Next
            End SyncLock
            Return iCount

        End Get
    End Property

    ''' <summary>
    ''' Default property: device("id") gives the connection's 1-based position under the same
    ''' counting as GetConnection(Index), or 0 when no valid entry has that Id.
    ''' </summary>
    Default Public ReadOnly Property ConnectionIndex(ByVal sId As String) As Integer
        Get
            Dim iCount As Integer
            On Error GoTo cError
            GoTo GoThrough
cError:
            DealError(Err.Description & " @ ConnectionIndex")
            Resume Next
GoThrough:
            SyncLock Connections.SyncRoot
                For Each ConnItem As Connection In Connections
                    If Not ConnItem Is Nothing Then
                        If Len(ConnItem.Id) > 0 Then
                            iCount = iCount + 1
                            ' found matching connectionid
                            If ConnItem.Id = sId Then
                                Return iCount
                            End If
                        End If
                    End If
                Next
            End SyncLock
            Return 0
        End Get
    End Property

    Private Sub PostPrivateEvent(ByVal sEvent As String, _
                        Optional ByVal Vars As dbPacket = Nothing)
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ PostPrivateEvent")
        Resume Next
GoThrough:
        ' The event name goes under Private\Event, and the top-level Event is always "Private".
        If Vars Is Nothing Then Vars = New dbPacket("Packet")
        ' Event numbers run from 1 to 100000; after 100000 the next number is 1.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        Vars.Value("Event", Nothing) = "Private"
        Vars.Value("Private\Event", Nothing) = sEvent
        ' A caller-supplied AccountId is kept, and only an empty one is filled with this device's
        ' id.
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id
        RaiseDeviceEvent(Vars)
    End Sub


    Friend Sub PostEvent(ByVal sEvent As String, _
                         Optional ByVal Vars As dbPacket = Nothing)
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ PostEvent")
        Resume Next
GoThrough:
        If Vars Is Nothing Then Vars = New dbPacket
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        ' Unlike PostPrivateEvent, the caller's event name becomes the top-level Event value.
        Vars.Value("Event", Nothing) = sEvent
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id
        RaiseDeviceEvent(Vars)
    End Sub

    Friend Sub PostEventError(ByVal sError As String)
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ PostEventError")
        Resume Next
GoThrough:
        Dim Vars As New dbPacket
        ' The text passed through QT is both logged and sent in the event's Text field.
        sError = QT(sError, False, ApplicationName(), "")
        AppendLog(QT("Error:", False, "", "") & " " & sError, "")

        ' Raise Event to Upper layers
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        Vars.Value("Event", Nothing) = "ERROR"
        Vars.Value("Text", Nothing) = sError
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id
        RaiseDeviceEvent(Vars)

    End Sub

    Friend Sub PostEventInfo(ByVal sInfo As String)
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ PostEventInfo")
        Resume Next
GoThrough:
        Dim Vars As New dbPacket
        ' Logged before the INFO event is raised, so the log entry is written even if no handler
        ' is attached.
        AppendLog(QT("Information:", False, "", "") & " " & sInfo, "")

        ' Raise Event to Upper layers
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        Vars.Value("Event", Nothing) = "INFO"
        Vars.Value("Text", Nothing) = sInfo
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id
        RaiseDeviceEvent(Vars)

    End Sub

    Protected Sub PostStateEvent(ByVal sDeviceState As String, Optional ByVal sAvailability As String = "")
        ' Raise a statechange event to upper layers
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ PostStateEvent")
        Resume Next
GoThrough:
        ' Comparison is on the upper-cased value, so "onhook" when the state is already ONHOOK
        ' raises nothing and leaves state and availability unchanged.
        If m_State = UCase(sDeviceState) Then Exit Sub
        Dim Vars As New dbPacket("Packet")
        ' This number is taken before any CONNECTIONREMOVE numbers below. With EventNo at 10 and
        ' two connections, STATEUPDATE gets 11 and the removals get 12 and 13, but STATEUPDATE is
        ' raised last.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        Vars.Value("Event", Nothing) = "STATEUPDATE"
        m_State = UCase(sDeviceState)
        Vars.Value("State", Nothing) = m_State
        ' An empty sAvailability keeps the previous m_Availability and leaves Availability out of
        ' the packet.
        If Len(sAvailability) > 0 Then
            m_Availability = UCase(sAvailability)
            Vars.Value("Availability", Nothing) = m_Availability
        End If
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id
        ' Matches only the exact upper-case text "ONHOOK", unlike the upper-cased check above. It
        ' applies only when m_MultiDev is off and the array has more than one slot; each valid
        ' stored connection is then announced as removed.
        If sDeviceState = "ONHOOK" AndAlso Not m_MultiDev AndAlso UBound(Connections) > 0 Then
            SyncLock Connections.SyncRoot
                For Each ConnItem As Connection In Connections
                    If Not ConnItem Is Nothing AndAlso ConnItem.Valid Then
                        Dim oPacket As dbPacket = ConnItem.Clone("")
                        oPacket.Value("AccountId", Nothing) = m_Id
                        oPacket.Value("Event", Nothing) = "CONNECTIONREMOVE"
                        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
                        oPacket.Value("EventNo", Nothing) = EventNo
                        RaiseDeviceEvent(oPacket)
                    End If
                Next
                ' Keeps only slot 0 and whatever it holds, dropping every later slot.
                ReDim Preserve Connections(0)
            End SyncLock
        End If
        RaiseDeviceEvent(Vars)
    End Sub

    Protected Sub PostAgentStateEvent(ByVal sAgentState As String)
        ' Raise a statechange event to upper layers
        On Error GoTo cError
        GoTo GoThrough
cError:
        DealError(Err.Description & " @ PostAgentStateEvent")
        Resume Next
GoThrough:
        ' Same suppression of unchanged values as PostStateEvent, but with no connection clean-up
        ' or availability.
        If m_AgentState = UCase(sAgentState) Then Exit Sub
        Dim Vars As New dbPacket("Packet")
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo", Nothing) = EventNo
        Vars.Value("Event", Nothing) = "AGENTSTATEUPDATE"
        m_AgentState = UCase(sAgentState)
        Vars.Value("AgentState", Nothing) = m_AgentState
        If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id
        RaiseDeviceEvent(Vars)
    End Sub
End Class
