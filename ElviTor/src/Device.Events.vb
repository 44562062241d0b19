' Turns raw telephony, meeting, peer and pending-request notifications into dbPacket events and
' raises them to the device's listeners. PostConnectionEvent keeps the shared Connections array
' under its SyncRoot lock: it finds, renames or allocates a slot by HostId, merges the incoming
' packet into it and passes a copy of the merged state on. SetActiveConnection then works out
' which connection is active, ringing, held or connected. Connection events pass through fifoQueue
' and reach listeners from fifoQueue_NextEvent, while meeting, peer and pending events are raised
' directly under syncDeviceEvent. Every post method takes its EventNo from the same counter, which
' wraps to 1 after 100000.
Imports ElviTor.Interfaces
Imports System.Drawing

Partial Public Class Device
    Inherits MarshalByRefObject
    Implements IDevice, IDeviceCalendar, IDeviceContacts, IDeviceMessaging, IDeviceChat, IDeviceTasks, IDeviceTelephony, IDevicePeers, IDeviceMeeting, IDeviceVideo

    'Call

    Private Sub PostConnectionEvent(ByVal HostId As String, ByVal sState As String, Optional ByVal Vars As dbPacket = Nothing)
        ' Merges one connection notification into its slot in Connections and raises the merged
        ' result. The result goes through fifoQueue, so it reaches listeners in order with queued
        ' commands. The On Error handler logs the error and resumes at the next statement, so a
        ' failing step does not stop the event from being raised.
        Dim i As Integer
        Dim NewCaller As Boolean, NewCalled As Boolean
        Dim PreviousHostId As String
        Dim sNumber As String
        On Error GoTo PostConnectionEventError

        ' An empty HostId cannot be matched to a slot, so nothing is recorded or raised.
        If Len(HostId) = 0 Then Exit Sub
        If Vars Is Nothing Then Vars = New dbPacket
        sState = UCase(sState)
        PreviousHostId = Vars.Value("PreviousConnection")

        ' CLEARED, UPDATE and ordinary states pick the event type. REFRESH takes its state from
        ' the packet and forces both contact lookups, but leaves Event as the caller set it.
        ' States that start with "_" become Private events and blank sState so the stored State
        ' stays unchanged.
        If sState = "CLEARED" Then
            Vars.Value("Event") = "CONNECTIONREMOVE"
        ElseIf sState = "REFRESH" Then
            sState = Vars.Value("State")
            NewCaller = True
            NewCalled = True
        ElseIf sState = "UPDATE" Then
            Vars.Value("Event") = "CONNECTIONUPDATE"
        ElseIf Left(sState, 1) = "_" Then
            Vars.Value("Event") = "Private"
            Vars.Value("Private\State") = sState
            sState = ""
        Else
            Vars.Value("Event") = "CONNECTIONUPDATE"
            Vars.Value("State") = sState
        End If


        ' A bare Number is filed by direction: on Ringing or Queued it is the caller's number,
        ' otherwise the called number. It is then blanked.
        sNumber = Vars.Value("Number")
        If Len(sNumber) > 0 Then
            If InStr(",Ringing,Queued,", "," & sState & ",", CompareMethod.Text) > 0 Then
                Vars.Value("Call\CallerTel") = sNumber
            Else
                Vars.Value("Call\CalledTel") = sNumber
            End If
            Vars.Value("Number") = ""
        End If
        SyncLock Connections.SyncRoot
            If Len(HostId) > 0 Then
                Dim NextFree As Integer = 0
                ' Slot 0 is never searched, so connections live at index 1 and above. NextFree
                ' remembers the first slot whose HostId is empty, so it can be reused.
                For i = 1 To UBound(Connections)
                    If Connections(i).HostId = HostId Then
' Reached either by a HostId match or by the GoTo after a transfer rename. UPDATE takes on the
' slot's stored state. DurationTotal is the number of seconds since _LocalStart, and is 0 when
' that value is missing.
SetState:
                        'found the connection
                        If sState = "UPDATE" Then sState = Connections(i).State
                        Connections(i).Value("Call\DurationTotal") = DateDiff(DateInterval.Second, CDate(Connections(i).Value("_LocalStart", Now)), Now)
                        Exit For
                    ElseIf Len(PreviousHostId) > 0 AndAlso Connections(i).HostId = PreviousHostId Then
                        'refer transfer transfer
                        Connections(i).HostId = HostId
                        ' A connection known under PreviousConnection takes the new HostId and is
                        ' then handled as a match.
                        GoTo SetState
                    ElseIf NextFree = 0 AndAlso Len(Connections(i).HostId) = 0 Then
                        NextFree = i
                    End If
                Next
                ' If sState is still UPDATE, no slot matched, so an update for an unknown
                ' connection is dropped rather than creating one.
                If sState = "UPDATE" Then Exit Sub
                'add a new connection
                If i > UBound(Connections) Then
                    If NextFree > 0 Then
                        i = NextFree
                    Else

                        ReDim Preserve Connections(i)
                        Connections(i) = New Connection
                    End If
                    ' A new connection starts as missed until it reaches CONNECTED. Start is
                    ' stored in UTC, while _LocalStart holds local time for the duration sums.
                    Connections(i).Value("Start") = Now.ToUniversalTime
                    Connections(i).Value("Missed") = "1"
                    If Len(Connections(i).Value("Id")) = 0 Then Connections(i).Value("Id") = GetGuid(False)

                    Connections(i).HostId = HostId
                    Connections(i).Value("_LocalStart") = Now
                    If Not Connections(i).HasValue("Direction") Then
                        ' Direction is guessed only once, from the first state seen: DIALTONE,
                        ' DIALING and RINGBACK mean outgoing ("O"), and RINGING means incoming
                        ' ("I").
                        Select Case sState
                            Case "DIALTONE", "DIALING", "RINGBACK"
                                Connections(i).Value("Direction") = "O"
                            Case "RINGING"
                                Connections(i).Value("Direction") = "I"
                        End Select
                    End If
                End If
            End If
            If Vars.Value("Event") = "CONNECTIONUPDATE" Then
                If Vars.HasSubPacket("Call\CallerContact") Then
                    sNumber = Vars.Value("Call\CallerContact\Tel")
                    ' The caller contact counts as changed when a non-empty Tel differs, the
                    ' ForeignId differs, the Name differs (an absent incoming Name defaults to the
                    ' stored one, so it never counts as a change), or Refresh is set. "#" and
                    ' "@@@" defaults make a missing stored value differ from a supplied one.
                    If (Len(sNumber) > 0 AndAlso (Connections(i).Value("Call\CallerContact\Tel", "#") <> sNumber) OrElse
                       Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(i).Value("Call\CallerContact\ForeignId", "@@@") OrElse
                       Vars.Value("Call\CallerContact\Name", Connections(i).Value("Call\CallerContact\Name", "@@@")) <> Connections(i).Value("Call\CallerContact\Name", "@@@") OrElse
                       IsTrue(Vars.Value("Refresh"))) Then
                        ' The old contact subpacket is removed so the merge below replaces it
                        ' rather than mixing old and new fields. For class types CI and CU, a
                        ' lookup runs only when m_MinSearchLen is below 6.
                        Connections(i)("Call", False).Remove("CallerContact")
                        Select Case Vars.Value("Call\CallerContact\ClassType").ToString
                            Case "CI", "CU"
                                NewCaller = m_MinSearchLen < 6
                            Case Else
                                NewCaller = True
                        End Select
                    End If
                End If
                If Vars.HasSubPacket("Call\CalledContact") Then
                    sNumber = Vars.Value("Call\CalledContact\Tel")
                    ' Unlike the caller branch, every test here requires a non-empty Called Tel
                    ' first.
                    If Len(sNumber) > 0 AndAlso (Connections(i).Value("Call\CalledContact\Tel", "#") <> sNumber OrElse
                       Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(i).Value("Call\CalledContact\ForeignId", "@@@") OrElse
                       Vars.Value("Call\CalledContact\Name", Connections(i).Value("Call\CalledContact\Name", "@@@")) <> Connections(i).Value("Call\CalledContact\Name", "@@@") OrElse
                       IsTrue(Vars.Value("Refresh"))) Then
                        Connections(i)("Call", False).Remove("CalledContact")
                        Select Case Vars.Value("Call\CalledContact\ClassType").ToString
                            Case "CI", "CU"
                                NewCalled = m_MinSearchLen < 6
                            Case Else
                                NewCalled = True
                        End Select
                    End If
                End If
            End If

            ' sNumber now holds the last contact Tel read above, or the bare Number. If it equals
            ' the device's own Contact\Tel, it becomes LOCAL. For example, caller 555 ringing this
            ' device gives CallHash "RINGING:555:LOCAL".
            If sNumber = Vars.Value("Contact\Tel") Then sNumber = "LOCAL"    'prevent looking up the local number
            If sState = "RINGING" Then
                Vars.Value("CallHash") = sState & ":" & Vars.Value("Call\CallerContact\Tel") & ":" & sNumber
                ' Ringing data is keyed per DeviceId, and DialDevice is flagged when the account
                ' is the configured dial device. Any other state clears CallHash and drops the
                ' Ringing subtree.
                Vars.Value("Ringing\dev" & Vars.Value("DeviceId") & "\Connection") = HostId
                Vars.Value("Ringing\dev" & Vars.Value("DeviceId") & "\ShortName") = Vars.Value("Contact\Tel")
                If Vars.Value("AccountId") = Me.m_DialDeviceId Then
                    Vars.Value("Ringing\DialDevice") = "1"
                End If
            Else
                Vars.Value("CallHash") = ""
                Vars.Remove("Ringing")
            End If
            ' DisplayName is blanked when an icon is already stored for the contact. DisplayTel
            ' falls back to Tel.
            If Connections(i).HasValue("Call\CallerContact\Icon") Then Vars.Value("Call\CallerContact\DisplayName") = ""
            If Connections(i).HasValue("Call\CalledContact\Icon") Then Vars.Value("Call\CalledContact\DisplayName") = ""
            If Not Vars.HasValue("Call\CallerContact\DisplayTel") Then
                Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
            End If

            If Not Vars.HasValue("Call\CalledContact\DisplayTel") Then
                Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")
            End If
            ' The stored connection takes the new values, and Vars is swapped for a copy of the
            ' whole connection, so the event carries full state rather than only the delta. The
            ' contact lookups receive subpackets of that copy.
            Connections(i).Merge(Vars, False)
            Vars = Connections(i).Clone("")
            If NewCaller Then FindContactTel("CallerContact:" & HostId, Vars.Value("Call\CallerContact\Tel"), Vars("Call\CallerContact", False))
            If NewCalled Then FindContactTel("CalledContact:" & HostId, Vars.Value("Call\CalledContact\Tel"), Vars("Call\CalledContact", False))
            ' A blank sState (private events) leaves the stored State alone and reports it
            ' instead. CONNECTED clears both Missed flags.
            If Len(sState) Then
                Connections(i).Value("State") = sState
                If sState = "CONNECTED" Then
                    Connections(i).Value("Missed") = "0"
                    Connections(i).Value("Call\Missed") = "0"
                End If
            Else
                Vars.Value("State") = Connections(i).Value("State")
            End If
            Vars.Value("ConnectionId") = HostId
            ' The slot is replaced only after its final state has been copied into Vars, so the
            ' remove event still carries the call details.
            If UCase(sState) = "CLEARED" Then
                Connections(i) = New Connection
            End If
        End SyncLock
        ' This runs after the lock is released, so the active/held/ringing ids reflect this event
        ' before AddCallActions reads them. Reset tells listeners that the last call has ended.
        SetActiveConnection()
        AddCallActions(Vars)
        If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then Vars.Value("Reset") = "1"
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
        RaiseDeviceEvent(Vars)
        Exit Sub
PostConnectionEventError:
        Call DealError(Err.Description & " @ PostConnectionEvent") : Resume Next
    End Sub

    ''' <summary>
    ''' Keeps one current meeting in m_Meeting. When a different meeting id arrives, a MeetingRemove
    ''' is raised first for the previous one. Updates are merged into m_Meeting and raised as a
    ''' copy. CLEARED raises MEETINGREMOVE with only the supplied values.
    ''' </summary>
    Private Sub PostMeetingEvent(ByVal sMeetId As String, ByVal sState As String, Optional ByVal Vars As dbPacket = Nothing)
        On Error GoTo PostMeetingEventError

        If Len(sMeetId) = 0 Then Exit Sub
        If Len(sState) = 0 Then Exit Sub

        If Vars Is Nothing Then Vars = New dbPacket
        If Len(m_LastMeetingId) > 0 And sMeetId <> m_LastMeetingId Then
            SyncLock syncDeviceEvent
                RaiseEvent MeetingEvent(New dbPacket("Packet", "Event=MeetingRemove,MeetingId=" & m_LastMeetingId))
            End SyncLock
            m_LastMeetingId = ""
        End If
        SyncLock m_LastMeetingId
            If UCase(sState) = "CLEARED" Then
                Vars.Value("Event") = "MEETINGREMOVE"
            Else
                Vars.Value("Event") = "MEETINGUPDATE"
                Vars.Value("State") = sState
                ' A new m_Meeting with a Start time is created only when no meeting is current.
                If Len(m_LastMeetingId) = 0 Then
                    m_Meeting = New dbPacket("Meeting")
                    m_Meeting.Value("Start") = Now
                End If
                m_Meeting.Merge(Vars, False)
                Vars = m_Meeting.Clone("")
                m_LastMeetingId = sMeetId
            End If
        End SyncLock
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("MeetingId") = sMeetId

        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
        SyncLock syncDeviceEvent
            RaiseEvent MeetingEvent(Vars)
        End SyncLock
        Exit Sub
PostMeetingEventError:
        Call DealError(Err.Description & " @ PostMeetingEvent") : Resume Next
    End Sub


    ''' <summary>
    ''' Connection events are queued rather than raised here. Listeners receive them when fifoQueue
    ''' calls fifoQueue_NextEvent.
    ''' </summary>
    Sub RaiseDeviceEvent(ByVal Vars As dbPacket)
        On Error GoTo RaiseDeviceEventError

        fifoQueue.EnqueuePacket(Vars.Clone(""))

        Exit Sub
RaiseDeviceEventError:
        Call DealError(Err.Description & " @ RaiseDeviceEvent") : Resume Next

    End Sub

    ''' <summary>
    ''' Queued packets that carry a Command are run here in queue order rather than raised. BLOCK
    ''' holds this handler for Delay milliseconds (0 when absent), and any other packet is raised as
    ''' DeviceEvent.
    ''' </summary>
    Private Sub fifoQueue_NextEvent(pEvent As dbPacket) Handles fifoQueue.NextEvent
        On Error GoTo fifoQueue_NextEventError

        Select Case UCase(pEvent.Value("Command"))
            Case "MONITORPEER"
                DoMonitorPeer(pEvent.Value("Id"))
            Case "UNMONITORPEER"
                DoUnmonitorPeer(pEvent.Value("Id"))
            Case "BLOCK"
                Threading.Thread.Sleep(pEvent.Value("Delay", 0))
            Case "SETDIALDEVICE"
                Me.SetProperty("DialDeviceId", pEvent.Value("DialDeviceId"))
            Case Else
                RaiseEvent DeviceEvent(pEvent)
        End Select

        Exit Sub
fifoQueue_NextEventError:
        Call DealError(Err.Description & " @ Device.fifoQueue_NextEvent") : Resume Next
    End Sub


    ''' <summary>
    ''' Raised directly rather than through fifoQueue. "+" in the id becomes "_", so "+4412" is sent
    ''' as "_4412", and the state is upper-cased.
    ''' </summary>
    Private Sub PostPeerEvent(ByVal sId As String, ByVal sShortName As String, ByVal sName As String, ByVal sState As String, Optional ByVal Vars As dbPacket = Nothing)
        On Error GoTo PostPeerEventError

        If Vars Is Nothing Then Vars = New dbPacket("Packet")

        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = "PEERUPDATE"
        Vars.Value("Id") = Replace(sId, "+", "_")
        Vars.Value("ShortName") = sShortName
        Vars.Value("Name") = sName
        Vars.Value("State") = UCase(sState)
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
        SyncLock syncDeviceEvent
            RaiseEvent PeerEvent(Vars)
        End SyncLock
        Exit Sub
PostPeerEventError:
        Call DealError(Err.Description & " @ PostPeerEvent") : Resume Next
    End Sub

    ''' <summary>
    ''' Wraps a finished pending request. PendingId is set, RequestId is blanked, and AccountId
    ''' defaults to this device's id.
    ''' </summary>
    Private Sub PostPendingEvent(ByVal sPendingId As String, Optional ByVal Result As dbResult = Nothing)
        On Error GoTo PostPendingEventError

        If Result Is Nothing Then Result = New dbResult
        Result.Packet.Value("PendingId") = sPendingId
        Result.Packet.Value("RequestId") = ""  'should already be set
        If Len(Result.Packet.Value("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id
        SyncLock syncDeviceEvent
            RaiseEvent PendingEvent(Result)
        End SyncLock

        Exit Sub
PostPendingEventError:
        Call DealError(Err.Description & " @ PostPendingEvent") : Resume Next
    End Sub

    ''' <summary>
    ''' Scans Connections and stores their Id values, not HostId. The last CONNECTED and last
    ''' RINGING slots win, and HELDXFER wins over the first HELD. Active priority is RINGING, then
    ''' CONNECTED, then the first connection in any other state, then the held one. For example,
    ''' slots CONNECTED, HELD and RINGING make the ringing one active.
    ''' </summary>
    Private Sub SetActiveConnection()
        On Error GoTo SetActiveConnectionError
        Dim sHeldConnectionId As String = ""
        Dim sRingingConnectionId As String = ""
        Dim sActiveConnectionId As String = ""
        Dim sConnectedConnectionId As String = ""
        SyncLock Connections.SyncRoot
            For Each oConnection As Connection In Connections
                If oConnection IsNot Nothing Then
                    Select Case oConnection.State
                        Case "CONNECTED"
                            sConnectedConnectionId = oConnection.Id
                        Case "RINGING"
                            sRingingConnectionId = oConnection.Id
                        Case "HELDXFER"
                            sHeldConnectionId = oConnection.Id
                        Case "HELD"
                            If Len(sHeldConnectionId) = 0 Then
                                sHeldConnectionId = oConnection.Id
                            End If
                        Case Else
                            If Len(sActiveConnectionId) = 0 Then
                                sActiveConnectionId = oConnection.Id
                            End If
                    End Select
                End If
            Next
        End SyncLock
        If Len(sConnectedConnectionId) > 0 Then sActiveConnectionId = sConnectedConnectionId
        If Len(sRingingConnectionId) > 0 Then sActiveConnectionId = sRingingConnectionId
        m_RingingConnectionId = sRingingConnectionId
        m_HeldConnectionId = sHeldConnectionId
        m_ConnectedConnectionId = sConnectedConnectionId
        m_ActiveConnectionId = sActiveConnectionId
        If Len(m_ActiveConnectionId) = 0 Then m_ActiveConnectionId = m_HeldConnectionId

        Exit Sub
SetActiveConnectionError:
        Call DealError(Err.Description & "  @  Device.SetActiveConnection") : Resume Next
    End Sub

    ''' <summary>
    ''' Each log row carries the time to tenths of a second, the text and the device name. The text
    ''' is also sent to diagnostics output.
    ''' </summary>
    Protected Sub AppendLog(ByVal sText As String, Optional ByVal sName As String = "")
        On Error GoTo AppendLogError
        Dim oItem As New dbPacket("Row")

        oItem.Value("Time") = Format(Now, "HH:mm:ss.f")
        oItem.Value("Data") = sText
        oItem.Value("Device") = sName
        Call DiagnosticsOutput("Log: " & sText, "", "", "")
        m_Log.Append(oItem)

        Exit Sub
AppendLogError:
        Call DealError(Err.Description & "  @  Device.AppendLog") : Resume Next
    End Sub

    ''' <summary>
    ''' Keeps digits, * and #. With AllowSpace it also keeps one of ".()+;" when the next non-space
    ''' character within ten is a digit (the appended "x" rejects an empty rest), and collapses
    ''' spaces into one, never leading. For example, "Tel: +1 (555) 123" gives "+1 (555) 123", or
    ''' "1555123" without AllowSpace.
    ''' </summary>
    Protected Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        Dim sTmp As String = ""
        On Error GoTo DigitsOnlyError

        While Len(Txt)
            If InStr("0123456789*#", Left(Txt, 1)) Then sTmp = sTmp & Left(Txt, 1)
            If AllowSpace And InStr(".()+;", Left(Txt, 1)) And (InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0) Then sTmp = sTmp & Left(Txt, 1)
            If AllowSpace And Left(Txt, 1) = " " And Right(" " & sTmp, 1) <> " " Then sTmp = sTmp & " "
            Txt = Mid(Txt, 2)
        End While
        Return (sTmp)
DigitsOnlyError:
        Call DealError(Err.Description & "  @  Device.DigitsOnly") : Resume Next
    End Function

    ''' <summary>
    ''' Uses gAppDisplayName unless branding supplies ApplicationDisplayName.
    ''' </summary>
    Friend Function ApplicationName() As String
        On Error GoTo ApplicationNameError
        ApplicationName = gAppDisplayName
        If m_Branding2 IsNot Nothing Then
            ApplicationName = m_Branding2.GetText("ApplicationDisplayName", ApplicationName)
        End If

        Exit Function
ApplicationNameError:
        Call DealError(Err.Description & " @ Device.ApplicationName") : Resume Next
    End Function


End Class
