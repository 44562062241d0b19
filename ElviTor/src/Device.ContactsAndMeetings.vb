Imports System.Reflection

Partial Public Class Device
    Inherits MarshalByRefObject
    Implements Interfaces.IDevice
    Implements Interfaces.IDeviceMessaging
    Implements Interfaces.IDeviceChat
    Implements Interfaces.IDeviceTelephony
    Implements Interfaces.IDevicePeers
    Implements Interfaces.IDeviceCalendar
    Implements Interfaces.IDeviceContacts
    Implements Interfaces.IDeviceTasks
    Implements Interfaces.IDeviceMeeting
    Implements Interfaces.IDeviceVideo

    ' Calls

    '------------------------------------------------------------------------------------
    Private Sub FindContactTel_Async(ByVal state As Object)
        ' Runs on a worker thread with state as an Object array of three items: "tag:hostId", the
        ' number, and the call's contact packet. Under syncSearch it asks each contact account
        ' about the number, builds the Actions for each match and hands every match to
        ' PostContactEvent. It then asks each social account about the email addresses gathered
        ' from those matches.
        On Error GoTo ErrorHandler
        '--
        Dim xData As dbPacket
        ' The party tag of the call, such as CallerContact; PostContactEvent files the match under
        ' Call\<tag>.
        Dim sContactId As String
        ' Compared with the call's own Tel before and while posting, so a match is dropped if the
        ' party's number has changed meanwhile.
        Dim sTel As String

        ' Used to find the call's Connection, both for ConnectionId in call actions and inside
        ' PostContactEvent.
        Dim sHostId As String
        Dim xCallContact As dbPacket
        Dim xContact As dbPacket
        ' Reset to Nothing for each account before its branch runs.
        Dim xResult As dbResult

        ' Collects the Email values of successful matches for the social lookup that follows the
        ' account loop.
        Dim sSocialEmails As String
        Dim xEntity As dbPacket

        ' Counts the accounts that produced a successful match.
        Dim lCount As Integer

        Dim xAction As dbPacket
        Dim xActions As dbPacket

        ' Starts False and is set by the first account of the three request-packet types.
        Dim bDone As Boolean

        ' This one search packet is reused for every account in the loop, so a value set for one
        ' account, such as NotUc, stays set for every later account.
        xData = New dbPacket
        '--
        sContactId = CType(CType(state, Object())(0), String)
        ' state(0) has the form "contactId:hostId" and is split at the first colon, so the host
        ' part may contain colons but the contact id may not.
        sHostId = Mid(sContactId, InStr(sContactId, ":") + 1)
        ' For "CallerContact:h7:2", InStr gives 14, so the tag is "CallerContact", the host is
        ' "h7:2", and Origin below becomes "Caller".
        sContactId = Left(sContactId, InStr(sContactId, ":") - 1)
        ' The number that is searched for and later matched against the call packet's Tel.
        sTel = CType(CType(state, Object())(1), String)
        ' Supplies ForeignId, Name, Email, Web and the Location\Country and Location\Area values
        ' used below.
        xCallContact = CType(CType(state, Object())(2), dbPacket)
        '--
        xData.Value("Origin") = Left(sContactId, 6)
        ' The number is passed to the account searches as Telephone.
        xData.Value("Telephone") = sTel
        ' MaxRows is passed to each account's search. The Count set below comes from the number of
        ' entities each account returns.
        xData.Value("MaxRows") = 10
        '--
        sSocialEmails = ""
        ' Remains Nothing until a branch builds or finds a contact, so the Count merge below is
        ' skipped.
        xContact = Nothing

        '--
        SyncLock syncSearch
            '--
            lCount = 0
            '--
            For Each xDevice As Interfaces.IDeviceContacts In Accounts("IDeviceContacts")
                ' A search that fails leaves no earlier account's result to be taken for this one.
                xResult = Nothing
                ' InStr looks for the account's full type name inside this comma list without
                ' regard to case. For example, "devNfon.Device" is found at position 31.
                If InStr("devUC.device,devItp.device,devNfon.device", xDevice.GetType.ToString, CompareMethod.Text) > 0 Then
                    '--
                    If bDone Then
                        ' Later accounts of the same types are skipped so the contact taken from
                        ' the request packet is posted only once.
                        Continue For
                    End If
                    '--
                    bDone = True
                    '--
                    If Len(xCallContact.Value("ForeignId")) > 0 Then
                        '--
                        xResult = New dbResult("SUCCESS")
                        ' When the call packet already carries a ForeignId, the contact is built
                        ' from that packet and no account is searched.
                        xContact = New dbPacket
                        '--
                        xContact.Value("Name") = xCallContact.Value("Name")
                        ' DisplayName falls back to Name when the call packet has none.
                        xContact.Value("DisplayName") = xCallContact.Value("DisplayName", xCallContact.Value("Name"))
                        ' The ForeignId becomes the contact's Id for the ShowContact action below.
                        xContact.Value("Id") = xCallContact.Value("ForeignId")
                        ' This text becomes the button label in place of the account name, because
                        ' the button reads ShowText before sName.
                        xContact.Value("ShowText") = "Show contact"
                        xContact.Value("Email") = xCallContact.Value("Email")
                        xContact.Value("Web") = xCallContact.Value("Web")
                        ' Count defaults to 1, so the MultiAction only appears when the call
                        ' packet itself says there are more matches.
                        xContact.Value("Count") = xCallContact.Value("Count", 1)
                        xResult = New dbResult("SUCCESS")
                        '--
                    Else
                        '--
                        xResult = New dbResult("FAILURE")
                        ' With FAILURE, lCount stays unchanged and nothing is posted for this
                        ' account.
                        xContact = Nothing
                        '--
                    End If
                    '--
                    '--
                ElseIf InStr("devEquipment.device,devSip.device", xDevice.GetType.ToString, CompareMethod.Text) > 0 Then
                    '--
                    xData.Value("NotUc") = "1"
                    ' These account types are searched live with the shared xData, whatever
                    ' location values an earlier account has placed in it.
                    xResult = xDevice.Search("Contact", xData)
                    ' A search that returns Nothing is turned into a NOTREADY failure, so
                    ' xResult.Success can still be read.
                    If xResult Is Nothing Then
                        '--
                        xResult = New dbResult("FAILURE", "NOTREADY")
                        '--
                    End If
                    '--
                    xContact = xResult.FirstEntity
                    ' Count is the number of entities the account returned. When it is above 1,
                    ' the name or company merge runs and a MultiAction is built.
                    xContact.Value("Count") = xResult.Entities.Count
                    '--
                ElseIf Len(sTel) <= 6 AndAlso gShortDdi = False Then
                    '--
                    xResult = New dbResult("FAILURE", "NODATA")
                    '--
                Else
                    '--
                    xData.Value("CountryCallingCode") = xCallContact.Value("Location\Country\Code")
                    ' The caller's country and area values from the call packet are passed along
                    ' with the number.
                    xData.Value("CountryCode") = xCallContact.Value("Location\Country\CountryCode")
                    xData.Value("LanguageCode") = xCallContact.Value("Location\Country\LanguageCode")
                    xData.Value("InternationalAccess") = xCallContact.Value("Location\Country\InternationalAccess")
                    xData.Value("StdAccess") = xCallContact.Value("Location\Country\StdAccess")
                    xData.Value("Latitude") = xCallContact.Value("Location\Area\Latitude")
                    xData.Value("Longitude") = xCallContact.Value("Location\Area\Longitude")
                    '--
                    If IsTrue(xDevice.GetProperty("Cached")) Then
                        ' Accounts flagged as Cached are searched through SearchCache under their
                        ' account id instead of through a live search.
                        xResult = SearchCache(xDevice.Id, "Contact", xData)
                    Else
                        ' Accounts not flagged Cached are searched live.
                        xResult = xDevice.Search("Contact", xData)
                    End If
                    ' As in the equipment branch, a Nothing result becomes a NOTREADY failure.
                    If xResult Is Nothing Then
                        '--
                        xResult = New dbResult("FAILURE", "NOTREADY")
                        '--
                    End If
                    '--
                    xContact = xResult.FirstEntity.Clone("")
                    ' This branch takes the first entity through Clone(""), while the equipment
                    ' branch uses FirstEntity directly.
                    xContact.Value("Count") = xResult.Entities.Count
                    '--
                End If
                '--
                If xContact IsNot Nothing Then
                    '--
                    If xContact.Value("Count", 1) > 1 Then
                        '--
                        For Each xEntity In xResult.Entities
                            '--
                            If UCase(xEntity.Value("Company")) <> UCase(xContact.Value("Company")) Then
                                ' The first entity is the one xContact came from, so it matches on
                                ' both company and name and is passed over. A second entity at
                                ' "Beta" turns company "Acme" into "Acme / Beta", and Name is
                                ' cleared.
                                xContact.Value("Company") = xContact.Value("Company") & " / " & xEntity.Value("Company")
                                xContact.Value("Name") = ""
                                ' Only one other entity is merged, so three companies still show
                                ' as two.
                                Exit For
                            ElseIf UCase(xEntity.Value("Name")) <> UCase(xContact.Value("Name")) Then
                                ' The companies agree but the names differ. For example, "Ann" and
                                ' "Bob" give the name "Ann / Bob".
                                xContact.Value("Name") = xContact.Value("Name") & " / " & xEntity.Value("Name")
                                Exit For
                            End If
                            '--
                        Next
                        '--
                    End If
                    '--
                End If
                '--
                If xResult.Success Then
                    '--
                    lCount = lCount + 1
                    ' DisplayName is worked out again after the merge, so it reflects the combined
                    ' Name and Company.
                    xContact.Value("DisplayName") = GetDisplayName(xContact)
                    ' Stores the account's full type name, for example devSip.device.
                    xContact.Value("DeviceType") = xDevice.GetType.ToString()
                    '--
                    If xContact.HasValue("Photo") Then
                        ' The account id is put in front of the photo reference, as
                        ' "deviceId:photo", so the reference names the account that holds it.
                        xContact.Value("Photo") = xDevice.Id & ":" & xContact.Value("Photo")
                    End If
                    '--
                    If xContact.HasValue("Email") Then
                        ' Each matched email is added with a trailing comma, for example
                        ' "a@x,b@y,". The empty last item is skipped after the split, and a
                        ' repeated address is not removed, so it is looked up twice.
                        sSocialEmails = sSocialEmails & xContact.Value("Email") & ","
                    End If
                    '--
                    xContact.Value("Icon") = "\Accounts\" & xDevice.Id & "\" & xContact.Value("Icon", "Icon16")
                    '--
                    Dim sName As String
                    '--
                    sName = Nothing
                    '--
                    Dim xConfiguration As dbPacket
                    '--
                    xConfiguration = CType(xDevice.GetProperty("Configuration"), dbPacket)
                    ' The account name, used as the default button text, is taken from
                    ' Configuration.Name, then AbName, then Name.
                    If xConfiguration IsNot Nothing Then
                        ' The account name from its Configuration packet is tried first.
                        sName = xConfiguration.Value("Name")
                    End If
                    If Len(sName) = 0 Then
                        ' Then the account's AbName property.
                        sName = xDevice.GetProperty("AbName")
                    End If
                    If Len(sName) = 0 Then
                        ' Finally the account's Name property.
                        sName = xDevice.GetProperty("Name")
                    End If
                    '--
                    Dim sPicture As String
                    ' The account's own ActionPicture is preferred as the button picture.
                    sPicture = xDevice.GetProperty("ActionPicture")
                    If Len(sPicture) = 0 Then
                        ' Without an ActionPicture, the button takes the Icon path set just above,
                        ' for example \Accounts\<id>\Icon16.
                        sPicture = xContact.Value("Icon", "Contact16")
                    End If
                    '--
                    If xContact.Value("Count", 0) > 1 Then
                        '--
                        xAction = New dbPacket("ShowAction", "Text=" & xContact.Value("ShowText", sName) & " (" & xContact.Value("Count", 0) & "+)" & ",Multi=1,Picture=" & sPicture)
                        ' With ShowText "Show contact" and Count 3, the text reads "Show contact
                        ' (3+)". The number goes into the MultiAction so the list of matches can
                        ' be looked up again by Tel.
                        xAction.Value("Action") = "MultiAction(DeviceId=" & xDevice.Id & ",Action=ShowContact,ContactId=" & xContact.Id & ",Tel=" & sTel & ")"
                        ' The contact's Actions packet is fetched with True, as AddCallActions
                        ' does for a connection.
                        xActions = xContact("Actions", True)
                        xActions.Append(xAction)
                        '--
                    ElseIf Len(xContact.Id) > 0 Then
                        '--
                        xAction = New dbPacket("ShowAction", "Text=" & xContact.Value("ShowText", sName) & ",Picture=" & sPicture)
                        ' With a single match, the button opens that contact directly through the
                        ' account.
                        xAction.Value("Action") = "DeviceAction(DeviceId=" & xDevice.Id & ",Action=ShowContact,ContactId=" & xContact.Id & ")"
                        ' Call actions gathered below are appended to this same Actions packet,
                        ' after the ShowAction button.
                        xActions = xContact("Actions", True)
                        xActions.Append(xAction)
                        '--
                        'show calls
                        Dim xCalls As dbPacket
                        Dim xCall As dbPacket
                        '--
                        xCalls = xDevice.GetActions(xContact, "Contact")
                        '--
                        Dim lSubPicture As Integer
                        ' Every call action that has no Picture of its own gets SubPicture 2.
                        lSubPicture = 2
                        '--
                        If IsTrue(xDevice.GetProperty("ActivityShow")) AndAlso xCalls IsNot Nothing Then
                            '--
                            Dim xLocalConnection As Connection
                            ' The call's Connection, found by host id, provides the ConnectionId
                            ' placed in each wrapped action.
                            xLocalConnection = GetConnectionFromHostId(sHostId)
                            '--
                            For Each xCall In xCalls.SubPackets
                                '--
                                Select Case UCase(xCall.Value("Action"))
                                    ' These actions are already covered by the ShowAction button
                                    ' above, so they are not added again.
                                    Case "CREATECONTACT", "SHOWCONTACT"
                                        '--
                                    Case Else
                                        '--
                                        If Len(xCall.Value("Action")) <> 0 Then
                                            '--
                                            xCall.Value("Action") = "DeviceAction(DeviceId=" & xDevice.Id & ",ConnectionId=" & xLocalConnection.Id & ",Action=" & xCall.Value("Action") & ",ContactId=" & xContact.Id & ")"
                                            '--
                                            If Len(xCall.Value("Text")) = 0 Then
                                                ' An action without its own text takes the text of
                                                ' the ShowAction button.
                                                xCall.Value("Text") = xAction.Value("Text")
                                            End If
                                            '--
                                            If Len(xCall.Value("Picture")) = 0 Then
                                                ' Only actions without a Picture get the SubPicture.
                                                xCall.Value("SubPicture") = lSubPicture
                                            End If
                                            '--
                                            xActions.Append(xCall)
                                            '--
                                        End If
                                        '--
                                End Select
                                '--
                            Next
                            '--
                        End If
                        '--
                    Else
                        '--
                        Continue For
                        '--
                    End If
                    '--
                    If xCallContact.Value("Tel", "#") = sTel Then
                        ' A call packet without Tel reads as "#", so it never equals an ordinary
                        ' number. PostContactEvent checks the number again under the connections'
                        ' lock. A match with no Id and a Count of 1 or less is counted but never
                        ' reaches this point, because it leaves through Continue For.
                        PostContactEvent(xDevice.Id, sHostId, sTel, sContactId, xContact)
                    End If
                    '--
                End If
                '--
            Next

            '--
            For Each sEmailAddress As String In sSocialEmails.Split(",")
                '--
                If Len(sEmailAddress) <> 0 Then
                    '--
                    For Each xDevice As Interfaces.IDeviceSocial In Accounts("IDeviceSocial")
                        '--
                        xResult = xDevice.GetSocialData(sEmailAddress)
                        ' Every social account is asked about every gathered address, and each
                        ' success is posted separately.
                        If xResult.Success Then
                            '--
                            xContact = xResult.Packet
                            ' The social packet gets a DisplayName, Photo prefix and Icon path in
                            ' the same way as a contact match.
                            xContact.Value("DisplayName") = GetDisplayName(xContact)
                            '--
                            If xContact.HasValue("Photo") Then
                                ' The social account id goes in front of the photo reference, as
                                ' in the contact branch.
                                xContact.Value("Photo") = xDevice.Id & ":" & xContact.Value("Photo")
                            End If
                            '--
                            xContact.Value("Icon") = "\Accounts\" & xDevice.Id & "\" & xContact.Value("Icon", "Icon16")
                            '--
                            Dim sName As String
                            '--
                            sName = Nothing
                            '--
                            Dim xConfiguration As dbPacket
                            '--
                            xConfiguration = CType(xDevice.GetProperty("Configuration"), dbPacket)
                            If xConfiguration IsNot Nothing Then
                                ' The social account's Configuration name is tried first.
                                sName = xConfiguration.Value("Name")
                            End If
                            ' Unlike the contact branch, there is no AbName fallback here.
                            If Len(sName) = 0 Then
                                sName = xDevice.GetProperty("Name")
                            End If
                            '--
                            Dim sPicture As String
                            ' The button picture is chosen as in the contact branch: ActionPicture
                            ' first, then the Icon path just set.
                            sPicture = xDevice.GetProperty("ActionPicture")
                            If Len(sPicture) = 0 Then
                                sPicture = xContact.Value("Icon", "Contact16")
                            End If
                            '--
                            If xContact.Value("Count", 0) > 1 Then
                                ' A social result whose Count is above 1 gets the "(n+)"
                                ' MultiAction button.
                                xAction = New dbPacket("ShowAction", "Text=" & xContact.Value("ShowText", sName) & " (" & xContact.Value("Count", 0) & "+)" & ",Multi=1,Picture=" & sPicture)
                                ' The MultiAction carries the email address instead of the number.
                                xAction.Value("Action") = "MultiAction(DeviceId=" & xDevice.Id & ",Action=ShowContact,ContactId=" & xContact.Id & ",Email=" & sEmailAddress & ")"
                            Else
                                xAction = New dbPacket("ShowAction", "Text=" & xContact.Value("ShowText", sName) & ",Picture=" & sPicture)
                                ' A single social match opens that contact through the social
                                ' account.
                                xAction.Value("Action") = "DeviceAction(DeviceId=" & xDevice.Id & ",Action=ShowContact,ContactId=" & xContact.Id & ")"
                            End If
                            xActions = xContact("Actions", True)
                            ' Social matches do not get the call actions that contact matches
                            ' receive.
                            xActions.Append(xAction)
                            '--
                            PostContactEvent(xDevice.Id, sHostId, sTel, sContactId, xContact)
                            '--
                        End If
                        '--
                    Next
                    '--
                End If
                '--
            Next
            '--
        End SyncLock
        '--
        Exit Sub
        '--
ErrorHandler:
        ' The error is logged and execution resumes at the statement after the failing one, so one
        ' failing account does not end the lookup. Later statements can then see values left over
        ' from before the failure.
        DealError(Err.Description & "  @  CommonDevice.FindContactTel_Async")
        ' Execution continues with the statement after the one that failed.
        Resume Next
        '--
    End Sub

    '-- meeting
    '------------------------------------------------------------------------------------------------
    Public Function StopMeeting() As dbResult Implements Interfaces.IDeviceMeeting.StopMeeting
        ' Every account whose MeetingState is not NONE is told to stop, and the result of the last
        ' one is returned. If no meeting is active, the preset FAILURE is returned.
        On Error GoTo ErrorHandler
        '--
        StopMeeting = New dbResult("FAILURE")
        '--
        For Each xDevice As Interfaces.IDeviceMeeting In Accounts("IDeviceMeeting")
            '--
            If Not xDevice.MeetingState = "NONE" Then
                ' The loop does not stop on failure, so an earlier result is overwritten by a
                ' later account's.
                StopMeeting = xDevice.StopMeeting
            End If
            '--
        Next
        '--
        Exit Function
        '--
ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.StopMeeting")
        ' After a failure the loop goes on with the next statement.
        Resume Next
        '--
    End Function

    '------------------------------------------------------------------------------------------------
    Public Function GetInvitationUrl(ByVal sAddress As String) As String Implements Interfaces.IDeviceMeeting.GetInvitationUrl
        ' The result is "" unless an active account supplies a URL.
        On Error GoTo ErrorHandler
        '--
        Dim sInvitationUrl As String
        '--
        For Each xDevice As Interfaces.IDeviceMeeting In Accounts("IDeviceMeeting")
            '--
            If Not xDevice.MeetingState = "NONE" Then
                ' The first active account that returns a non-empty URL wins. If there is none,
                ' the result is "".
                sInvitationUrl = xDevice.GetInvitationUrl(sAddress)
                If Len(sInvitationUrl) > 0 Then
                    ' Accounts are asked in the order Accounts("IDeviceMeeting") yields them, so
                    ' that order decides which account's URL is returned.
                    GetInvitationUrl = sInvitationUrl
                    Exit Function
                End If
            End If
            '--
        Next
        '--
        GetInvitationUrl = ""
        '--
        Exit Function
        '--
ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.GetInvitationUrl")
        Resume Next
        '--
    End Function

    '------------------------------------------------------------------------------------------------
    Public Function InviteAttendee(ByVal sAddress As String) As dbResult Implements Interfaces.IDeviceMeeting.InviteAttendee
        ' The result is preset to FAILURE and replaced by each active account's answer in turn.
        On Error GoTo ErrorHandler
        '--
        InviteAttendee = New dbResult("FAILURE")
        '--
        For Each xDevice As Interfaces.IDeviceMeeting In Accounts("IDeviceMeeting")
            '--
            If Not xDevice.MeetingState = "NONE" Then
                ' Active accounts are tried in turn until one succeeds. Otherwise the last failure
                ' is returned, or FAILURE when no meeting is active.
                InviteAttendee = xDevice.InviteAttendee(sAddress)
                If InviteAttendee.Success Then
                    ' Stops at the first account that accepts the invitation.
                    Exit For
                End If
            End If
            '--
        Next
        '--
        Exit Function
        '--
ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.InviteAttendee")
        Resume Next
        '--
    End Function
    '------------------------------------------------------------------------------------------------
    Public Function JoinMeeting(ByVal sMeetingId As String) As dbResult Implements Interfaces.IDeviceMeeting.JoinMeeting
        ' Unlike StopMeeting and InviteAttendee, every account is tried here whatever its
        ' MeetingState, until one succeeds.
        On Error GoTo ErrorHandler
        '----
        JoinMeeting = New dbResult("FAILURE")
        '--
        For Each xDevice As Interfaces.IDeviceMeeting In Accounts("IDeviceMeeting")
            '--
            JoinMeeting = xDevice.JoinMeeting(sMeetingId)
            ' If every account fails, the last account's failure is returned. With no accounts,
            ' the preset FAILURE is returned.
            If JoinMeeting.Success Then
                Exit For
            End If
            '--
        Next
        '--
        Exit Function
        '--
ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.JoinMeeting")
        Resume Next
        '--
    End Function

    '------------------------------------------------------------------------------------------------
    Public ReadOnly Property MeetingState As String Implements Interfaces.IDeviceMeeting.MeetingState
        Get
            ' Returns the state of the first account not in NONE, so when several meetings are
            ' active, the account order decides which state is shown.
            On Error GoTo ErrorHandler
            '--
            Dim sMeetingState As String
            '--
            For Each xDevice As Interfaces.IDeviceMeeting In Accounts("IDeviceMeeting")
                '--
                sMeetingState = xDevice.MeetingState
                If Not sMeetingState = "NONE" Then
                    ' Any state other than the exact text "NONE" counts as active here and in the
                    ' meeting methods above.
                    Return sMeetingState
                End If
                '--
            Next
            '--
            Return "NONE"
            '--
ErrorHandler:
            DealError(Err.Description & "  @  CommonDevice.MeetingState")
            Resume Next
            '--
        End Get
    End Property

    '------------------------------------------------------------------------------------------------
    Public Function StartMeeting(ByVal sAddress As String) As dbResult Implements Interfaces.IDeviceMeeting.StartMeeting
        ' Accounts are tried in order, and the first one that starts the meeting ends the loop.
        On Error GoTo ErrorHandler
        '----
        StartMeeting = New dbResult("FAILURE")
        '--
        For Each xDevice As Interfaces.IDeviceMeeting In Accounts("IDeviceMeeting")
            '--
            StartMeeting = xDevice.StartMeeting(sAddress)
            If StartMeeting.Success Then
                Exit For
            End If
            '--
        Next
        '--
        Exit Function
        '--
ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.StartMeeting")
        Resume Next
        '--
    End Function

    '-- contacts
    '------------------------------------------------------------------------------------------------
    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.DoAction
        ' Chooses the account for an action in one of four ways: by action name, by the
        ' connection, not at all for REFRESHCALLS, or by the account prefix of the id.
        On Error GoTo ErrorHandler
        '--
        DoAction = New dbResult("FAILURE")
        '--
        Dim xDevice As Interfaces.IDeviceContacts
        '--
        xDevice = Nothing
        '--
        Select Case UCase(sAction)
            ' These actions belong to no contact, so the account is chosen by the action name with
            ' an empty id.
            Case "CREATECONTACT", "CREATEAPPOINTMENT", "SHOWPHONE", "SHOWCONVERSATION"
                '--
                xDevice = GetDevice(sAction, "")
                '--
            Case "UPDATECONNECTION"
                '--
                If Len(sContactId) = 0 Then
                    ' UPDATECONNECTION needs the id of a connection.
                    Return New dbResult("FAILURE", "MISSINGPARAMETER")
                End If
                '--
                Dim oConnection As Connection = GetConnection(sContactId)
                ' Here the id names a connection, and the account that owns it handles the action.
                xDevice = GetDevice(oConnection)
                '--
                If xDevice Is Nothing Then
                    ' The action is then passed on with the id left whole, without the prefix
                    ' removal done further down.
                    Return New dbResult("FAILURE", "NOTAVAILABLE")
                End If
                '--
                Return xDevice.DoAction(sAction, sContactId, xValues)
                '--
            Case "REFRESHCALLS"
                ' REFRESHCALLS involves no account. It posts every known connection again under
                ' its current state, so listeners can rebuild their view of the calls.
                Dim xPacket As dbPacket
                For Each xConnection As Connection In Me.Connections
                    ' Empty slots and connections without an id are skipped.
                    If Not xConnection Is Nothing AndAlso Len(xConnection.Id) > 0 Then
                        ' Each connection is posted as a packet, using its own ConnectionId and
                        ' State as the event's id and type.
                        xPacket = xConnection.Clone("")
                        Call PostConnectionEvent(xPacket.Value("ConnectionId"), xPacket.Value("State"), xPacket)
                    End If
                Next
                ' The result is SUCCESS even when there are no connections to post.
                Return New dbResult("SUCCESS")
            ' Other actions take an "AccountId:ContactId" id and go to the account named by its
            ' prefix, as GetPeer does.
            Case Else
                '--
                xDevice = GetDevice(sContactId)
                '--
        End Select
        '--
        If xDevice Is Nothing Then
            ' No account owns the id or handles the action.
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        '--
        If InStr(sContactId, ":") > 0 Then
            ' For "acc1:42", the account receives the bare id "42". An id without a colon is
            ' passed on as it is.
            sContactId = Mid(sContactId, InStr(sContactId, ":") + 1)
        End If
        '--
        DoAction = xDevice.DoAction(sAction, sContactId, xValues)
        '--
        Exit Function
        '--
ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.DoAction")
        Resume Next
        '--
    End Function

    '------------------------------------------------------------------------------------------------
    Public Function GetContactData(ByVal sType As String, ByVal sContactId As String) As dbResult Implements Interfaces.IDeviceContacts.GetContactData
        ' The account is found from the prefix of the contact id, and its answer is returned.
        On Error GoTo ErrorHandler
        '--
        GetContactData = New dbResult("FAILURE")
        ' If no account owns the id, the call on xDevice fails, the error is logged, and the
        ' preset FAILURE is returned.
        Dim xDevice As Interfaces.IDeviceContacts
        '--
        xDevice = GetDevice(sContactId)
        ' The id is passed on unchanged, prefix included, unlike in DoAction.
        GetContactData = xDevice.GetContactData(sType, sContactId)
        '--
        Exit Function
        '--
ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.GetContactData")
        ' After logging, execution continues with the next statement.
        Resume Next
        '--
    End Function

End Class
