' Turns events raised by the underlying accounts into the events this device publishes, and reads
' and writes values on its tracked connections. Account_DeviceEvent dispatches on the upper-cased
' Event value, usually cloning the packet and prefixing ids with the AccountId before calling
' PostEvent, PostConnectionEvent or PostPrivateEvent. It reads and updates shared fields such as
' m_CurrentTel, m_DialDeviceId and m_Location. Connection lookups hold the lock on
' Connections.SyncRoot while walking the list. Each routine jumps over its eh block on entry, so
' DealError only runs after an error, and Resume Next then carries on with the following
' statement.
Partial Public Class Device
    Inherits MarshalByRefObject
    Implements Interfaces.IDevice, Interfaces.IDeviceCalendar, Interfaces.IDeviceContacts, Interfaces.IDeviceMessaging, Interfaces.IDeviceChat, Interfaces.IDeviceTasks, Interfaces.IDeviceTelephony, Interfaces.IDevicePeers, Interfaces.IDeviceMeeting, Interfaces.IDeviceVideo

#Region "Private member"

#End Region

#Region "Common Device Private variables and functions"

#End Region

#Region "Connection"
    ''' <summary>
    ''' Builds the contact label from the name and the company. Each inner lookup is passed as the
    ''' second argument of the outer one, so ContactName is tried first, then Contact, then Name.
    ''' For example, Ann and Acme give "Ann, Acme"; with no name the result is the company alone,
    ''' which may be empty.
    ''' </summary>
    Private Function GetDisplayName(Contact As dbPacket) As String
        On Error GoTo eh


GoTo done
eh:
DealError(Err.Description & "  @  Device.GetDisplayName")
Resume Next
done:

        Dim sName As String
        Dim sCompany As String
        Dim sDisplayName As String

        sName = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name")))
        sCompany = Contact.Value("CompanyName", Contact.Value("Company"))
        If Len(sName) > 0 And Len(sCompany) > 0 Then
            sDisplayName = sName & ", " & sCompany
        ElseIf Len(sName) > 0 Then
            sDisplayName = sName
        Else
            sDisplayName = sCompany
        End If

        Return sDisplayName
    End Function

    ''' <summary>
    ''' Returns the named value of the first connection whose Id matches. If no connection matches,
    ''' the function reaches its end without a Return and gives Nothing. Returning inside the
    ''' SyncLock still releases the lock.
    ''' </summary>
    Public Function GetConnectionValue(ConnId As String, sValueName As String) As String
        On Error GoTo eh


GoTo done
eh:
DealError(Err.Description & " @ GetConnectionValue")
Resume Next
done:

        SyncLock Connections.SyncRoot
            For Each oConnection In Connections
                If oConnection IsNot Nothing AndAlso oConnection.Id = ConnId Then
                    Return oConnection.Value(sValueName)
                End If
            Next
        End SyncLock

    End Function

    ''' <summary>
    ''' Only the first connection whose Id matches is updated. An unknown ConnId changes nothing and
    ''' raises no error.
    ''' </summary>
    Public Sub SetConnectionValue(ConnId As String, sValueName As String, sValue As String)
        On Error GoTo eh


GoTo done
eh:
    DealError(Err.Description & " @ SetConnectionValue")
    Resume Next
done:

        SyncLock Connections.SyncRoot
            For Each oConnection In Connections
                If oConnection IsNot Nothing AndAlso oConnection.Id = ConnId Then
                    oConnection.Value(sValueName) = sValue
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

#End Region
#Region "Private Events"

    Private Sub Account_DeviceEvent(Packet As dbPacket)
        On Error GoTo eh

        Dim oConnection As Connection

GoTo done
eh:
    DealError(Err.Description & " @ Account_DeviceEvent")
    Resume Next
done:

        ' Matching is done on the upper-cased name, but most branches pass Packet.Value("Event")
        ' on unchanged, so the posted name keeps the casing it arrived with.
        Select Case UCase(Packet.Value("Event"))
            Case "READY"

                ' The event is posted before m_Location is refreshed, so handlers of READY still
                ' see the old location.
                PostEvent(UCase(Packet.Value("Event")), Packet)

                m_Location = GetProperty("Location")

            Case "NOTREADY"

                PostEvent(UCase(Packet.Value("Event")))

            Case "MESSAGEUPDATE", "MESSAGEREMOVE"

                Packet = Packet.Clone

                ' Prefixing with the account id and a colon: for account A1 and message 42 the Id
                ' becomes "A1:42".
                Packet.Value("Id") = Packet.Value("AccountId") & ":" & Packet.Id
                Packet.Value("ThreadMessageId") = Packet.Value("AccountId") & ":" & Packet.Value("ThreadMessageId")

                PostEvent(Packet.Value("Event"), Packet)

            Case "CHATNEW", "CHATUPDATE"

                Packet = Packet.Clone

                Packet.Value("ThreadChatId") = Packet.Value("AccountId") & ":" & Packet.Value("ThreadChatId")

                PostEvent(Packet.Value("Event"), Packet)

            Case "PEERREQUEST", "PEERACCEPT", "PEERREJECT"

                Packet = Packet.Clone

                Packet.Value("ReplyAddress") = Packet.Value("AccountId") & ":" & Packet.Value("ReplyAddress")

                PostEvent(Packet.Value("Event"), Packet)

            Case "CONNECTIONCOMPLETE"

                Packet = Packet.Clone

                PostEvent("CONNECTIONCOMPLETE", Packet)

            Case "CONNECTIONUPDATE"

                Packet = Packet.Clone

                Packet.Value("_Time") = Now

                ' Connection updates go through PostConnectionEvent, keyed by ConnectionId and
                ' State, not through PostEvent.
                PostConnectionEvent(Packet.Value("ConnectionId"), Packet.Value("State"), Packet)

            Case "VIDEOSTART", "VIDEOSTOP"

                Packet = Packet.Clone

                Packet.Value("_Time") = Now

                PostEvent(Packet.Value("Event"), Packet)

            Case "CONNECTIONREMOVE"

                Packet = Packet.Clone

                ' The connection is looked up by the packet's Id and passed to WriteActivity
                ' before the CLEARED event is posted.
                oConnection = GetConnection(Packet.Id)

                WriteActivity(oConnection)


                PostConnectionEvent(Packet.Value("ConnectionId"), "CLEARED", Packet)

                ' After the removal, the active connection's state is posted again, or, if there
                ' is no active id, the held connection's state. Each is keyed by its HostId.
                If Len(m_ActiveConnectionId) > 0 Then
                    oConnection = GetConnection(m_ActiveConnectionId)
                    If oConnection IsNot Nothing Then
                        PostConnectionEvent(oConnection.Value("HostId"), oConnection.Value("State"), oConnection)
                    End If
                ElseIf Len(m_HeldConnectionId) > 0 Then
                    oConnection = GetConnection(m_HeldConnectionId)
                    If oConnection IsNot Nothing Then
                        PostConnectionEvent(oConnection.Value("HostId"), oConnection.Value("State"), oConnection)
                    End If
                End If

            Case "CONTACTUPDATE", "CONTACTREMOVE"

                Packet = Packet.Clone

                Dim sName As String
                Dim sActionPicture As String
                sName = ""
                sActionPicture = ""
                ' Picks the text for the show action. The configuration Name is used first, the
                ' device's type name DEVUC.DEVICE replaces it with a translated "Show contact",
                ' and AbName and then Name fill in when the text is still empty.
                With Me.GetDevice(Packet.Value("AccountId"))
                    Dim oConfig As dbPacket
                    oConfig = .GetProperty("Configuration")
                    If oConfig IsNot Nothing Then
                        sName = oConfig.Value("Name")
                    End If
                    If UCase(.GetType().FullName) = "DEVUC.DEVICE" Then
                        sName = QT("Show contact", False)
                    End If
                    If Len(sName) = 0 Then
                        sName = .GetProperty("AbName")
                    End If
                    If Len(sName) = 0 Then
                        sName = .GetProperty("Name")
                    End If
                    sActionPicture = .GetProperty("ActionPicture")
                    If Len(sActionPicture) = 0 Then
                        ' With no ActionPicture, the packet's Icon is used, or Contact16 when Icon
                        ' is missing.
                        sActionPicture = Packet.Value("Icon", "Contact16")
                    End If
                End With

                Packet.Value("Actions\ShowAction\Text") = sName
                Packet.Value("Actions\ShowAction\Picture") = sActionPicture
                ' For account A1 and contact 7 this gives
                ' "DeviceAction(DeviceId=A1,Action=ShowContact,ContactId=7)". Packet.Id is read
                ' here, before Id is rewritten on the next lines.
                Packet.Value("Actions\ShowAction\Action") = "DeviceAction(DeviceId=" & Packet.Value("AccountId") & ",Action=ShowContact,ContactId=" & Packet.Id & ")"

                Packet.Value("DeviceId") = Packet.Value("AccountId")
                Packet.Value("Id") = Packet.Value("AccountId") & ":" & Packet.Id
                ' DisplayName is computed last, from the cloned packet's contact and company
                ' fields.
                Packet.Value("DisplayName") = GetDisplayName(Packet)
                PostEvent(Packet.Value("Event"), Packet)

            Case "STATEUPDATE"
                RecalcState()

            Case "AGENTSTATEUPDATE", "AGENTGROUPUPDATE"

                Packet = Packet.Clone
                Packet.Value("DeviceId") = Packet.Value("AccountId")
                Packet.Value("Id") = Packet.Value("AccountId") & ":" & Packet.Id

                PostEvent(Packet.Value("Event"), Packet)

            Case "ACCOUNTUPDATE", "UPDATE", "USERCHANGE"

                ' This branch posts the incoming packet itself, not a clone, and always under the
                ' name ACCOUNTUPDATE.
                PostEvent("ACCOUNTUPDATE", Packet)

                ' The Changes text is searched without regard to case. An unchanged number leaves
                ' the handler at once. Otherwise the first telephony account whose Device equals
                ' the number is queued as the dial device.
                If InStr(Packet.Value("Changes"), "CurrentTel", CompareMethod.Text) > 0 Then
                    Dim sTel As String
                    sTel = Packet.Value("CurrentTel")
                    If m_CurrentTel = sTel Then Exit Sub
                    m_CurrentTel = sTel
                    For Each oAccount As Interfaces.IDeviceTelephony In Accounts("IDeviceTelephony")
                        If (oAccount.GetProperty("Device") = sTel) Then
                            fifoQueue.EnqueuePacket(New dbPacket("Packet", "Command=SetDialDevice,DialDeviceId=" & oAccount.Id))
                            Exit Sub
                        End If
                    Next
                End If

            Case "INFO", "ERROR"

                PostEvent(UCase(Packet.Value("Event")), Packet)

            Case "PAIREDEVENT"

                ' The dial device id is stored before PAIREDEVENT is posted.
                m_DialDeviceId = Packet.Value("DialDeviceId")
                PostEvent("PAIREDEVENT", Packet)

            Case "OUTGOINGASCHANGE"
                PostEvent(Packet.Value("Event"), Packet)

            Case "RECORDINGPAUSED", "RECORDINGRESUMED"
                PostEvent(Packet.Value("Event"), Packet)

            Case Else
                ' Unknown events are posted privately under Private\Event, or under Event when
                ' that is missing.
                PostPrivateEvent(Packet.Value("Private\Event", Packet.Value("Event")), Packet)

        End Select
    End Sub

    ''' <summary>
    ''' Reads one key=value item from an action string, ignoring case. For sAction
    ''' "DeviceAction(...,ContactId=7)" and sName ContactId, Mid gives "7)", Left cuts at the next
    ''' comma, and Replace strips the ")" to leave "7".
    ''' </summary>
    Public Function GetParam(sAction As String, sName As String) As String
        On Error GoTo eh


GoTo done
eh:
DealError(Err.Description & "  @  CommonDevice.GetParam")
Resume Next
done:

        Dim sValue As String

        ' Appending sName & "=" to the searched text guarantees a match. A missing key is
        ' therefore found past the end of sAction, and Mid returns an empty string.
        sValue = Mid(sAction, InStr(sAction & sName & "=", sName & "=", CompareMethod.Text) _
            + Len(sName) + 1)

        GetParam = Replace(Left(sValue, _
            InStr(sValue & ",", ",") - 1), ")", "")
    End Function
    Private Sub Account_PeerEvent(Packet As dbPacket)
        On Error GoTo eh


GoTo done
eh:
DealError(Err.Description & " @ Account_PeerEvent")
Resume Next
done:

        ' Peers are keyed as AccountId:Id. PeerGlobal is given a clone, while PostPeerEvent gets
        ' the original packet.
        PeerGlobal.ProcessPeerEvent(Packet.Value("AccountId") & ":" & Packet.Value("Id"), Packet.Clone)
        PostPeerEvent(Packet.Value("AccountId") & ":" & Packet.Value("Id"), Packet.Value("ShortName"), Packet.Value("Name"), Packet.Value("State"), Packet)
    End Sub
    Private Sub Account_PendingEvent(Result As dbResult)
        On Error GoTo eh


GoTo done
eh:
DealError(Err.Description & " @ Account_Pending")
Resume Next
done:

        ' Pending results are forwarded under the PendingId carried in the result's packet.
        PostPendingEvent(Result.Packet.Value("PendingId"), Result)
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' This event satisfies IDevicePeers.PeerEvent.
    ''' </summary>
    Public Event PeerEvent As Interfaces.IDevicePeers.PeerEventEventHandler Implements Interfaces.IDevicePeers.PeerEvent

#End Region

End Class
