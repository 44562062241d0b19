' Imitates a telephone account plug-in entirely in memory, so its code shows nothing of how the
' real plug-in behaves. Handsets in one process find each other through the shared Lines
' dictionary, keyed by digit-only number: Load adds the handset there and Unload removes it. Line
' returns another handset only while the calling handset is itself registered, so Load must run
' before any call. A call is a pair of legs, one in each handset's m_Calls, pointing at each other
' through Tel and RemoteId. OnLeg locks Lines, finds a leg and its partner, and a leg's State is
' set only through SetLeg, which reports CONNECTIONUPDATE and recomputes the line state for
' watching handsets. SendMessage answers PENDING at once, then a pool thread stores a copy of the
' message in both handsets.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' STAND-IN for the account plug-ins that the common device loads by ShortName (devUC.Device is the
''' "Telephone handset" of InstalledAccounts). Real accounts drive telephone systems and servers that
''' this machine lacks; this one keeps everything in memory. Handsets loaded in one process reach
''' each other by the number in their Device setting, through a shared switchboard. Contacts,
''' appointments and tasks are the Contact, Appointment and Task packets of the account's
''' configuration plus what Save adds. It grants no licence.
''' </summary>
Public Class Device
    Implements IDeviceTelephony, IDeviceContacts, IDeviceMessaging, IDevicePeers, IDeviceMeeting, IDeviceCalendar, IDeviceTasks

    Public Event DeviceEvent(ByVal Packet As dbPacket) Implements IDevice.DeviceEvent
    Public Event PendingEvent(ByVal Result As dbResult) Implements IDevice.PendingEvent
    Public Event PeerEvent(ByVal Packet As dbPacket) Implements IDevicePeers.PeerEvent
    Public Event MeetingEvent(ByVal Packet As dbPacket) Implements IDeviceMeeting.MeetingEvent

    ''' <summary>
    ''' The loaded handsets by number, and the attendees of each meeting as a ","-led list.
    ''' </summary>
    Private Shared Lines As New Dictionary(Of String, Device)
    Private Shared Meetings As New Dictionary(Of String, String)

    Private m_Id As String = ""
    Private m_Disabled As Boolean = False
    Private m_State As String = "ONHOOK"
    Private m_Config As New dbPacket("Account")
    ''' <summary>
    ''' Call legs: Id, State, Direction (I or O), Tel (the other party) and RemoteId (the other
    ''' party's leg), Start, Answered.
    ''' </summary>
    Private m_Calls As New dbPacket("Calls")
    Private m_History As New dbPacket("Entities")
    Private m_Messages As New dbPacket("Entities")
    Private m_States As New dbPacket("Data")
    Private m_Log As New dbPacket("Log")
    Private m_Watched As String = ","
    Private m_MeetingId As String = ""
    Private m_Cache As Queue(Of dbPacket) = Nothing

#Region "Account"
    Public Property Id As String Implements IDevice.Id
        Get
            Return m_Id
        End Get
        Set(ByVal value As String)
            m_Id = value
        End Set
    End Property

    Public Property Disabled As Boolean Implements IDevice.Disabled
        Get
            Return m_Disabled
        End Get
        Set(ByVal value As Boolean)
            m_Disabled = value
        End Set
    End Property

    Public Property State As String Implements IDevice.State
        Get
            Return m_State
        End Get
        Set(ByVal value As String)
            m_State = value
        End Set
    End Property

    ''' <summary>
    ''' The handset's own number; empty for an account without a line, such as a directory.
    ''' </summary>
    Private ReadOnly Property Number As String
        Get
            Return DigitsOnly(m_Config.Value("Device"))
        End Get
    End Property

    Public Function Initialize(ByVal Config As dbPacket) As dbResult Implements IDevice.Initialize
        m_Config = Config.Clone("Account")
        If Len(m_Config.Value("Id")) > 0 Then m_Id = m_Config.Value("Id")
        Return New dbResult("SUCCESS")
    End Function

    Public Function Configure(ByVal Config As dbPacket) As dbResult Implements IDevice.Configure
        Return New dbResult("SUCCESS", Config)
    End Function

    ''' <summary>
    ''' A handset takes its number on the switchboard; a number already taken fails with DUPLICATE.
    ''' </summary>
    Public Function Load() As dbResult Implements IDevice.Load
        SyncLock Lines
            If Len(Number) > 0 Then
                If Lines.ContainsKey(Number) AndAlso Lines(Number) IsNot Me Then Return New dbResult("FAILURE", "DUPLICATE")
                Lines(Number) = Me
            End If
            AppendLog("Loaded " & Number)
            Raise("READY")
            m_State = ""
            UpdateState()
        End SyncLock
        Return New dbResult("SUCCESS")
    End Function

    Public Function LoadRemote() As String Implements IDevice.LoadRemote
        Return Load().OuterXml
    End Function

    Public Function Unload() As dbResult Implements IDevice.Unload
        SyncLock Lines
            For Each xLeg As dbPacket In m_Calls.SubPackets.Cast(Of dbPacket).ToList
                Hangup(xLeg.Id)
            Next
            If Lines.ContainsKey(Number) AndAlso Lines(Number) Is Me Then Lines.Remove(Number)
            AppendLog("Unloaded " & Number)
            Raise("NOTREADY")
        End SyncLock
        Return New dbResult("SUCCESS")
    End Function

    Public Function GetProperty(ByVal sProperty As String) As Object Implements IDevice.GetProperty
        Select Case UCase(sProperty)
            Case "CONFIGURATION" : Return m_Config.Clone("")
            Case "LOCATION" : If m_Config.HasSubPacket("Location") Then Return m_Config("Location").Clone("")
            Case "CAPABILITIES"
                Dim sLine As String = IIf(Len(Number) > 0, "Yes", "No")
                Return New dbPacket("Capabilities", "MakeCall=" & sLine & ",Transfer=" & sLine & ",Conference=" & sLine & ",Messaging=" & sLine & ",Presence=" & sLine & ",Meeting=" & sLine & ",Contacts=Yes")
            Case "PEERTYPES"
                Dim xTypes As New dbPacket("PeerTypes")
                If Len(Number) > 0 Then xTypes.Append(New dbPacket("PeerType", "ShortName=Extension,Name=Handset"))
                Return xTypes
            Case "LOG" : Return m_Log.Clone("")
            Case "DATA" : Return m_States.Clone("")
            Case "DEVICE" : Return Number
            Case Else
                If m_States.HasValue(sProperty) Then Return m_States.Value(sProperty)
                If m_Config.HasValue(sProperty) Then Return m_Config.Value(sProperty)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps the value as account data and reports the change, e.g. DndState, or CurrentTel when
    ''' the user moves to another handset.
    ''' </summary>
    Public Sub SetProperty(ByVal sProperty As String, ByVal oValue As Object) Implements IDevice.SetProperty
        If TypeOf oValue Is String OrElse IsNumeric(oValue) Then
            m_States.Value(sProperty, True) = oValue & ""
            Dim Vars As New dbPacket("Packet")
            Vars.Value("Changes") = sProperty
            Vars.Value(sProperty, True) = oValue & ""
            Raise("ACCOUNTUPDATE", Vars)
            NotifyWatchers()
        End If
    End Sub

    Public Function GetDevice(ByVal sCommand As String, ByVal sDestination As String) As IDevice Implements IDevice.GetDevice
        Return Me
    End Function

    ''' <summary>
    ''' Another loaded handset is Valid, other numbers of three digits or more Possible; the own
    ''' number, and everything for an account without a line, Invalid.
    ''' </summary>
    Public Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As ValidationResult Implements IDevice.ValidateDestination
        Dim sNumber As String = DigitsOnly(sDestination)
        If Len(Number) = 0 OrElse sNumber = Number Then Return ValidationResult.Invalid
        SyncLock Lines
            If Lines.ContainsKey(sNumber) Then Return ValidationResult.Valid
        End SyncLock
        If Len(sNumber) >= 3 Then Return ValidationResult.Possible
        Return ValidationResult.Invalid
    End Function

    ''' <summary>
    ''' Icons are blank; a photo is the picture file that a contact's or handset's Photo names (or
    ''' the reference names itself), beside this plug-in.
    ''' </summary>
    Public Function GetPicture(ByVal sPicture As String, ByVal sRef As String) As Image Implements IDevice.GetPicture
        Select Case UCase(Left(sPicture, InStr(sPicture & ".", ".") - 1))
            Case "PEER", "PHOTO"
                Dim oLine As Device = Nothing
                Dim xRecord As dbPacket = Record("Contact", sRef)
                SyncLock Lines
                    If xRecord IsNot Nothing Then
                        sRef = xRecord.Value("Photo")
                    ElseIf Lines.TryGetValue(DigitsOnly(sRef), oLine) Then
                        sRef = oLine.m_Config.Value("Photo")
                    End If
                End SyncLock
                Dim sFile As String = Path.Combine(Path.GetDirectoryName(GetType(Device).Assembly.Location), Path.GetFileName(sRef))
                If Len(sRef) = 0 OrElse Not File.Exists(sFile) Then Return Nothing
                Dim oPhoto As New Bitmap(New MemoryStream(File.ReadAllBytes(sFile)))
                ' "Photo.24" asks for the photo 24 pixels high.
                Dim iHeight As Integer = Val(Mid(sPicture, InStr(sPicture & ".", ".") + 1))
                If iHeight = 0 Then Return oPhoto
                Return New Bitmap(oPhoto, Math.Max(1, oPhoto.Width * iHeight \ oPhoto.Height), iHeight)
            Case "ICON32" : Return New Bitmap(32, 32)
            Case Else : Return New Bitmap(16, 16)
        End Select
    End Function

    Private Sub Raise(ByVal sEvent As String, Optional ByVal Vars As dbPacket = Nothing)
        If Vars Is Nothing Then Vars = New dbPacket("Packet")
        Vars.Value("Event") = sEvent
        Vars.Value("AccountId") = m_Id
        RaiseEvent DeviceEvent(Vars)
    End Sub

    Private Sub AppendLog(ByVal sText As String)
        m_Log.Append(New dbPacket("Row", "Time=" & Format(Now, "HH:mm:ss.f") & ",Data=" & sText))
    End Sub

    Private Shared Function DigitsOnly(ByVal sText As String) As String
        Return Regex.Replace(sText & "", "[^0-9*#]", "")
    End Function

    ''' <summary>
    ''' A result holding the records as Entities, or NOROWS when there are none.
    ''' </summary>
    Private Shared Function Rows(ByVal xEntities As dbPacket) As dbResult
        If xEntities.Count = 0 Then Return New dbResult("FAILURE", "NOROWS")
        Dim xResult As New dbPacket("Packet")
        xResult.Append(xEntities)
        Return New dbResult("SUCCESS", xResult)
    End Function
#End Region

#Region "Records"
    ''' <summary>
    ''' Messages are kept apart; contacts, appointments and tasks are packets of the configuration.
    ''' </summary>
    Private Function Records(ByVal sType As String) As dbPacket
        If UCase(sType) = "MESSAGE" Then Return m_Messages
        Return m_Config
    End Function

    Private Function Record(ByVal sType As String, ByVal sId As String) As dbPacket
        ' An id may still carry its "AccountId:" prefix.
        sId = Mid(sId, InStrRev(sId, ":") + 1)
        For Each xRecord As dbPacket In Records(sType).SubPackets(sType)
            If Len(sId) > 0 AndAlso xRecord.Id = sId Then Return xRecord
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a record of sType, or merges the values into the one with that id; reported as an
    ''' UPDATE event of the type, e.g. CONTACTUPDATE.
    ''' </summary>
    Public Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket) As dbResult Implements IDevice.Save
        Dim xRecord As dbPacket = Record(sType, sEntityId)
        If xRecord Is Nothing Then
            Dim sId As String = Guid.NewGuid.ToString
            Records(sType).Append(New dbPacket(sType, "Id=" & sId))
            xRecord = Record(sType, sId)
        End If
        xValues = xValues.Clone("")
        xValues.Remove("Id")
        xRecord.Merge(xValues, False)
        Raise(UCase(sType) & "UPDATE", xRecord.Clone("Packet"))
        Return New dbResult("SUCCESS", New dbPacket("Packet", "Id=" & xRecord.Id))
    End Function

    Public Function Delete(ByVal sType As String, ByVal sEntityId As String) As dbResult Implements IDevice.Delete
        Dim xRecord As dbPacket = Record(sType, sEntityId)
        If xRecord Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Records(sType).Remove(xRecord)
        Raise(UCase(sType) & "REMOVE", New dbPacket("Packet", "Id=" & xRecord.Id))
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Every word of Who, What, Where and Email must start a word of the record, and the
    ''' Telephone digits, without the access prefixes, must stand in its Tel or Mobile.
    ''' </summary>
    Public Function Search(ByVal sType As String, ByVal Filter As dbPacket) As dbResult Implements IDevice.Search
        Dim xEntities As New dbPacket("Entities")
        Dim iMaxRows As Integer = Filter.Value("MaxRows", 100)
        Dim sTel As String = DigitsOnly(Filter.Value("Telephone"))
        For Each sAccess As String In {Filter.Value("InternationalAccess", m_Config.Value("Location\Country\InternationalAccess")), Filter.Value("StdAccess", m_Config.Value("Location\Country\StdAccess"))}
            If Len(sAccess) > 0 AndAlso Left(sTel, Len(sAccess)) = sAccess Then sTel = Mid(sTel, Len(sAccess) + 1) : Exit For
        Next
        For Each xRecord As dbPacket In Records(sType).SubPackets(sType)
            Dim sWords As String = "," & Common.WordsOnly(String.Join(" ", xRecord.SubPackets.Cast(Of dbPacket).Select(Function(x) x.InnerText)), True)
            Dim bMatch As Boolean = Len(sTel) = 0 OrElse InStr("," & DigitsOnly(xRecord.Value("Tel")) & "," & DigitsOnly(xRecord.Value("Mobile")), sTel) > 0
            For Each sWord As String In Common.WordsOnly(Filter.Value("Who") & " " & Filter.Value("What") & " " & Filter.Value("Where") & " " & Filter.Value("Email"), True).Split(",")
                If Len(sWord) > 0 AndAlso InStr(sWords, "," & sWord) = 0 Then bMatch = False
            Next
            If bMatch AndAlso xEntities.Count < iMaxRows Then xEntities.Append(xRecord)
        Next
        Return Rows(xEntities)
    End Function

    Public Function GetContactData(ByVal sType As String, ByVal sContactId As String) As dbResult Implements IDeviceContacts.GetContactData
        Dim xRecord As dbPacket = Record("Contact", sContactId)
        If xRecord Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Return New dbResult("SUCCESS", xRecord.Clone("Packet"))
    End Function

    ''' <summary>
    ''' A contact offers ShowContact and a Dial for each of its numbers.
    ''' </summary>
    Public Function GetActions(ByVal oEntity As dbPacket, ByVal sEntityType As String) As dbPacket Implements IDevice.GetActions
        Dim xActions As New dbPacket("Actions")
        Dim xRecord As dbPacket = Record("Contact", oEntity.Id)
        If xRecord Is Nothing Then Return xActions
        xActions.Append(New dbPacket("Action", "Text=Show contact,Action=ShowContact"))
        For Each sField As String In {"Tel", "Mobile"}
            If xRecord.HasValue(sField) Then xActions.Append(New dbPacket("Action", "Text=" & sField & " " & xRecord.Value(sField) & ",Action=Dial,Destination=" & xRecord.Value(sField)))
        Next
        Return xActions
    End Function

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult Implements IDeviceContacts.DoAction
        Select Case UCase(sAction)
            Case "CREATECONTACT"
                Return Save("Contact", "", xValues)
            Case "SHOWCONTACT"
                Return GetContactData("Contact", sContactId)
            Case "DIAL"
                Return MakeCall(xValues.Value("Destination"))
            Case "UPDATECONNECTION"
                ' The values are added to the call and reported with it.
                SyncLock Lines
                    Dim xLeg As dbPacket = Leg(sContactId)
                    If Not xLeg.Valid Then Return New dbResult("FAILURE", "NOENTITY")
                    xLeg("Values", True).Merge(xValues, False)
                    SetLeg(xLeg, xLeg.Value("State"))
                End SyncLock
                Return New dbResult("SUCCESS")
        End Select
        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")
    End Function

    Public Function SearchCache(ByVal sAccountId As String, ByVal sType As String, ByVal xFilter As dbPacket) As dbResult Implements IDeviceContacts.SearchCache
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function CacheStart(ByVal sType As String) As dbResult Implements IDeviceContacts.CacheStart
        m_Cache = New Queue(Of dbPacket)(Records(sType).SubPackets(sType).Cast(Of dbPacket))
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' The next records, up to 50 at a time, until NODATA.
    ''' </summary>
    Public Function CacheRecord() As dbResult Implements IDeviceContacts.CacheRecord
        Dim xEntities As New dbPacket("Entities")
        Do While m_Cache IsNot Nothing AndAlso m_Cache.Count > 0 AndAlso xEntities.Count < 50
            xEntities.Append(m_Cache.Dequeue)
        Loop
        If xEntities.Count = 0 Then Return New dbResult("FAILURE", "NODATA")
        Return Rows(xEntities)
    End Function

    Public Function CacheStop() As dbResult Implements IDeviceContacts.CacheStop
        m_Cache = Nothing
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Records of sType whose sField date lies between dFrom and dTo.
    ''' </summary>
    Private Function Dated(ByVal sType As String, ByVal sField As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult
        Dim xEntities As New dbPacket("Entities")
        For Each xRecord As dbPacket In m_Config.SubPackets(sType)
            If IsDate(xRecord.Value(sField)) AndAlso CDate(xRecord.Value(sField)) >= dFrom AndAlso CDate(xRecord.Value(sField)) <= dTo AndAlso (iMaxRows <= 0 OrElse xEntities.Count < iMaxRows) Then xEntities.Append(xRecord)
        Next
        Return Rows(xEntities)
    End Function

    Public Function GetAppointments(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult Implements IDeviceCalendar.GetAppointments
        Return Dated("Appointment", "Start", dFrom, dTo, iMaxRows)
    End Function

    Public Function GetTasks(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult Implements IDeviceTasks.GetTasks
        Return Dated("Task", "Due", dFrom, dTo, iMaxRows)
    End Function
#End Region

#Region "Messages"
    ''' <summary>
    ''' Accepts a message for the handset with that number as PENDING; once it is delivered, and
    ''' both handsets keep it in its thread, a PendingEvent with the same PendingId tells so.
    ''' </summary>
    Public Function SendMessage(ByVal Destination As String, ByVal Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage
        Dim oLine As Device = Nothing
        SyncLock Lines
            If Not Lines.TryGetValue(DigitsOnly(Destination), oLine) OrElse oLine Is Me Then Return New dbResult("FAILURE", "NODESTINATION")
        End SyncLock
        Dim xMessage As dbPacket = Packet.Clone("Message")
        xMessage.Value("Id") = Guid.NewGuid.ToString
        xMessage.Value("From") = Number
        xMessage.Value("To") = oLine.Number
        xMessage.Value("Sent") = Now
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   SyncLock Lines
                                                       AddMessage(xMessage, "1")
                                                       oLine.AddMessage(xMessage, "0")
                                                   End SyncLock
                                                   RaiseEvent PendingEvent(New dbResult("SUCCESS", New dbPacket("Packet", "PendingId=" & xMessage.Id & ",Id=" & xMessage.Id)))
                                               End Sub)
        Return New dbResult("PENDING", New dbPacket("Packet", "PendingId=" & xMessage.Id & ",Id=" & xMessage.Id))
    End Function

    Private Sub AddMessage(ByVal xMessage As dbPacket, ByVal sRead As String)
        Dim sThread As String = xMessage.Value("ThreadMessageId")
        Dim bNew As Boolean = m_Messages.SubPackets.Cast(Of dbPacket).All(Function(x) x.Value("ThreadMessageId") <> sThread)
        xMessage = xMessage.Clone("")
        xMessage.Value("Read") = sRead
        m_Messages.Append(xMessage)
        Raise("MESSAGEUPDATE", xMessage.Clone("Packet"))
        Raise(IIf(bNew, "CHATNEW", "CHATUPDATE"), New dbPacket("Packet", "ThreadChatId=" & sThread & ",From=" & xMessage.Value("From")))
    End Sub

    Public Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceMessaging.GetMessages
        Dim xEntities As New dbPacket("Entities")
        For Each xMessage As dbPacket In m_Messages.SubPackets
            If Len(Filter.Value("ThreadMessageId")) = 0 OrElse xMessage.Value("ThreadMessageId") = Filter.Value("ThreadMessageId") Then xEntities.Append(xMessage)
        Next
        Return Rows(xEntities)
    End Function

    ''' <summary>
    ''' A thread is shown by its newest message, with Id the thread's id.
    ''' </summary>
    Public Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceMessaging.GetThreads
        Dim xEntities As New dbPacket("Entities")
        For Each xMessage As dbPacket In m_Messages.SubPackets.Cast(Of dbPacket).Reverse
            Dim sThread As String = xMessage.Value("ThreadMessageId")
            If Not xEntities.HasSubPacket("!" & sThread) Then
                Dim xThread As dbPacket = xMessage.Clone("Thread")
                xThread.Value("Id") = sThread
                xEntities.Append(xThread)
            End If
        Next
        Return Rows(xEntities)
    End Function

    Public Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As dbResult Implements IDeviceMessaging.SetRead
        Dim xMessage As dbPacket = Record("Message", sMessageId)
        If xMessage Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        xMessage.Value("Read") = IIf(bRead, "1", "0")
        Raise("MESSAGEUPDATE", xMessage.Clone("Packet"))
        Return New dbResult("SUCCESS")
    End Function
#End Region

#Region "Peers"
    Private Function Presence() As dbPacket
        Return New dbPacket("Peer", "Id=" & Number & ",ShortName=" & Number & ",Name=" & m_Config.Value("Name") & ",State=" & m_State & ",Availability=" & IIf(m_States.Value("DndState") = "ON", "BUSY", "AVAILABLE"))
    End Function

    ''' <summary>
    ''' The peers are the loaded handsets, by number.
    ''' </summary>
    Public Function GetPeer(ByVal sId As String) As dbPacket Implements IDevicePeers.GetPeer
        Dim oLine As Device = Nothing
        SyncLock Lines
            If Not Lines.TryGetValue(DigitsOnly(sId), oLine) Then Return Nothing
            Return oLine.Presence()
        End SyncLock
    End Function

    Public Function MonitorPeer(ByVal sId As String) As dbResult Implements IDevicePeers.MonitorPeer
        Dim xPeer As dbPacket = GetPeer(sId)
        If xPeer Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        If InStr(m_Watched, "," & xPeer.Id & ",") = 0 Then m_Watched &= xPeer.Id & ","
        RaisePeer(xPeer)
        Return New dbResult("SUCCESS")
    End Function

    Public Function UnmonitorPeer(ByVal sId As String) As dbResult Implements IDevicePeers.UnmonitorPeer
        m_Watched = Replace(m_Watched, "," & DigitsOnly(sId) & ",", ",")
        Return New dbResult("SUCCESS")
    End Function

    Private Sub NotifyWatchers()
        SyncLock Lines
            For Each oLine As Device In Lines.Values
                If Len(Number) > 0 AndAlso InStr(oLine.m_Watched, "," & Number & ",") > 0 Then oLine.RaisePeer(Presence)
            Next
        End SyncLock
    End Sub

    Private Sub RaisePeer(ByVal xPeer As dbPacket)
        xPeer.Value("AccountId") = m_Id
        RaiseEvent PeerEvent(xPeer)
    End Sub
#End Region

#Region "Meetings"
    Public ReadOnly Property MeetingState As String Implements IDeviceMeeting.MeetingState
        Get
            Return IIf(Len(m_MeetingId) = 0, "NONE", "ACTIVE")
        End Get
    End Property

    Public Function StartMeeting(ByVal sAddress As String) As dbResult Implements IDeviceMeeting.StartMeeting
        If Len(m_MeetingId) > 0 Then Return New dbResult("FAILURE", "WRONGSTATE")
        SyncLock Meetings
            m_MeetingId = Guid.NewGuid.ToString
            Meetings(m_MeetingId) = "," & Number
        End SyncLock
        If Len(sAddress) > 0 Then Return InviteAttendee(sAddress)
        RaiseMeeting("ACTIVE")
        Return New dbResult("SUCCESS", New dbPacket("Packet", "MeetingId=" & m_MeetingId))
    End Function

    Public Function JoinMeeting(ByVal sMeetingId As String) As dbResult Implements IDeviceMeeting.JoinMeeting
        SyncLock Meetings
            If m_MeetingId = sMeetingId Then Return New dbResult("SUCCESS")
            If Len(m_MeetingId) > 0 Then Return New dbResult("FAILURE", "WRONGSTATE")
            If Not Meetings.ContainsKey(sMeetingId) Then Return New dbResult("FAILURE", "NOENTITY")
            m_MeetingId = sMeetingId
            Meetings(m_MeetingId) &= "," & Number
        End SyncLock
        RaiseMeeting("ACTIVE")
        Return New dbResult("SUCCESS")
    End Function

    Public Function InviteAttendee(ByVal sAddress As String) As dbResult Implements IDeviceMeeting.InviteAttendee
        If Len(m_MeetingId) = 0 Then Return New dbResult("FAILURE", "WRONGSTATE")
        SyncLock Meetings
            Meetings(m_MeetingId) &= "," & sAddress
        End SyncLock
        RaiseMeeting("ACTIVE")
        Return New dbResult("SUCCESS", New dbPacket("Packet", "MeetingId=" & m_MeetingId))
    End Function

    Public Function GetInvitationUrl(ByVal sAddress As String) As String Implements IDeviceMeeting.GetInvitationUrl
        If Len(m_MeetingId) = 0 Then Return ""
        Return "meeting:" & m_MeetingId & "?attendee=" & Uri.EscapeDataString(sAddress)
    End Function

    Public Function StopMeeting() As dbResult Implements IDeviceMeeting.StopMeeting
        If Len(m_MeetingId) = 0 Then Return New dbResult("FAILURE", "WRONGSTATE")
        SyncLock Meetings
            Meetings(m_MeetingId) = Replace(Meetings(m_MeetingId), "," & Number, "", , 1)
            If Len(Meetings(m_MeetingId)) = 0 Then Meetings.Remove(m_MeetingId)
        End SyncLock
        RaiseMeeting("CLEARED")
        m_MeetingId = ""
        Return New dbResult("SUCCESS")
    End Function

    Private Sub RaiseMeeting(ByVal sState As String)
        Dim Vars As New dbPacket("Packet", "MeetingId=" & m_MeetingId & ",State=" & sState & ",AccountId=" & m_Id)
        Vars.Value("Event") = IIf(sState = "CLEARED", "MEETINGREMOVE", "MEETINGUPDATE")
        SyncLock Meetings
            If Meetings.ContainsKey(m_MeetingId) Then Vars.Value("Attendees") = Mid(Meetings(m_MeetingId), 2)
        End SyncLock
        RaiseEvent MeetingEvent(Vars)
    End Sub
#End Region

#Region "Calls"
    Private Function Leg(ByVal sId As String) As dbPacket
        Return m_Calls("!" & sId)
    End Function

    ''' <summary>
    ''' The other party's handset and leg of a call, or Nothing for a party without a leg.
    ''' </summary>
    Private Function Remote(ByVal xLeg As dbPacket, ByRef oLine As Device) As dbPacket
        If Not Lines.TryGetValue(xLeg.Value("Tel"), oLine) Then Return Nothing
        Dim xRemote As dbPacket = oLine.Leg(xLeg.Value("RemoteId"))
        If xRemote.Valid Then Return xRemote
        Return Nothing
    End Function

    Private Function NewLeg(ByVal sDirection As String, ByVal sTel As String, ByVal sRemoteId As String, ByVal sState As String) As dbPacket
        Dim sId As String = Guid.NewGuid.ToString
        m_Calls.Append(New dbPacket("Call", "Id=" & sId & ",Direction=" & sDirection & ",Tel=" & sTel & ",RemoteId=" & sRemoteId))
        Dim xLeg As dbPacket = Leg(sId)
        xLeg.Value("Start") = Now.ToUniversalTime
        SetLeg(xLeg, sState)
        Return xLeg
    End Function

    ''' <summary>
    ''' Sets a leg's state and reports the call as the common device reads it.
    ''' </summary>
    Private Sub SetLeg(ByVal xLeg As dbPacket, ByVal sState As String)
        Dim bOut As Boolean = xLeg.Value("Direction") = "O"
        xLeg.Value("State") = sState
        If sState = "CONNECTED" Then xLeg.Value("Answered") = "1"
        Dim Vars As dbPacket = xLeg("Values").Clone("Packet")
        Vars.Value("Id") = xLeg.Id
        Vars.Value("ConnectionId") = xLeg.Id
        Vars.Value("State") = sState
        Vars.Value("Direction") = xLeg.Value("Direction")
        Vars.Value("Call\CallerContact\Tel") = IIf(bOut, Number, xLeg.Value("Tel"))
        Vars.Value("Call\CalledContact\Tel") = IIf(bOut, xLeg.Value("Tel"), Number)
        Vars.Value("Contact\Tel") = Number
        Vars.Value("DeviceId") = Number
        Vars.Value("Digits") = xLeg.Value("Digits")
        Vars.Value("Conference") = xLeg.Value("Conference")
        Raise("CONNECTIONUPDATE", Vars)
        UpdateState()
    End Sub

    ''' <summary>
    ''' Ends this handset's leg of a call and keeps it in the call history.
    ''' </summary>
    Private Sub DropLeg(ByVal xLeg As dbPacket)
        Dim xCall As dbPacket = xLeg.Clone("Call")
        xCall.Value("Duration") = DateDiff(DateInterval.Second, xLeg.Value("Start"), Now.ToUniversalTime)
        xCall.Value("Missed") = IIf(xLeg.Value("Direction") = "I" AndAlso Not IsTrue(xLeg.Value("Answered")), "1", "0")
        m_History.Append(xCall)
        m_Calls.Remove(xLeg)
        AppendLog("Call " & xLeg.Value("Direction") & " " & xLeg.Value("Tel") & " " & xCall.Value("Duration") & " s")
        Raise("CONNECTIONREMOVE", New dbPacket("Packet", "Id=" & xLeg.Id & ",ConnectionId=" & xLeg.Id))
        UpdateState()
    End Sub

    ''' <summary>
    ''' Moves the other party of a call to a leg on another handset.
    ''' </summary>
    Private Sub Relink(ByVal oLine As Device, ByVal xRemote As dbPacket, ByVal oTarget As Device, ByVal sTargetId As String, ByVal sState As String)
        xRemote.Value("Tel") = oTarget.Number
        xRemote.Value("RemoteId") = sTargetId
        oLine.SetLeg(xRemote, sState)
    End Sub

    ''' <summary>
    ''' The line state: RINGING over OFFHOOK over HELD over ONHOOK. A change is reported, to the
    ''' account's listeners and to the handsets that watch this one.
    ''' </summary>
    Private Sub UpdateState()
        Dim sState As String = "ONHOOK"
        For Each xLeg As dbPacket In m_Calls.SubPackets
            Select Case xLeg.Value("State")
                Case "RINGING" : sState = "RINGING"
                Case "HELD", "HELDXFER" : If sState = "ONHOOK" Then sState = "HELD"
                Case Else : If sState <> "RINGING" Then sState = "OFFHOOK"
            End Select
        Next
        If sState = m_State Then Exit Sub
        m_State = sState
        Raise("STATEUPDATE", New dbPacket("Packet", "State=" & sState))
        NotifyWatchers()
    End Sub

    Private Function Line(ByVal sNumber As String) As Device
        Dim oLine As Device = Nothing
        If Lines.TryGetValue(DigitsOnly(sNumber), oLine) AndAlso oLine IsNot Me AndAlso Lines.ContainsValue(Me) Then Return oLine
        Return Nothing
    End Function

    Private Function Unreachable(ByVal sNumber As String) As dbResult
        Raise("ERROR", New dbPacket("Packet", "Text=Cannot reach " & DigitsOnly(sNumber)))
        Return New dbResult("FAILURE", "NODESTINATION")
    End Function

    Private Function Connected(ByVal xLeg As dbPacket) As dbResult
        Return New dbResult("SUCCESS", New dbPacket("Packet", "ConnectionId=" & xLeg.Id))
    End Function

    Public Function MakeCall(ByVal Number As String, Optional ByVal sCustom As String = "") As dbResult Implements IDeviceTelephony.MakeCall
        SyncLock Lines
            Dim oLine As Device = Line(Number)
            If oLine Is Nothing Then Return Unreachable(Number)
            Dim xLeg As dbPacket = NewLeg("O", oLine.Number, "", "DIALING")
            Dim xRemote As dbPacket = oLine.NewLeg("I", Me.Number, xLeg.Id, "RINGING")
            xLeg.Value("RemoteId") = xRemote.Id
            SetLeg(xLeg, "RINGBACK")
            Return Connected(xLeg)
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs a command on one of this handset's legs when it is in one of the states (any state
    ''' when sStates is empty); the leg and the other party's handset and leg are handed on.
    ''' </summary>
    Private Function OnLeg(ByVal ConnectionId As String, ByVal sStates As String, ByVal Command As Func(Of dbPacket, Device, dbPacket, dbResult)) As dbResult
        SyncLock Lines
            Dim xLeg As dbPacket = Leg(ConnectionId)
            If Not xLeg.Valid Then Return New dbResult("FAILURE", "NOENTITY")
            If Len(sStates) > 0 AndAlso InStr("," & sStates & ",", "," & xLeg.Value("State") & ",") = 0 Then Return New dbResult("FAILURE", "WRONGSTATE")
            Dim oLine As Device = Nothing
            Dim xRemote As dbPacket = Remote(xLeg, oLine)
            Return Command(xLeg, oLine, xRemote)
        End SyncLock
    End Function

    Public Function Answer(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Answer
        Return OnLeg(ConnectionId, "RINGING", Function(xLeg, oLine, xRemote)
                                                  SetLeg(xLeg, "CONNECTED")
                                                  If xRemote IsNot Nothing Then oLine.SetLeg(xRemote, "CONNECTED")
                                                  Return Connected(xLeg)
                                              End Function)
    End Function

    Public Function Hangup(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Hangup
        Return OnLeg(ConnectionId, "", Function(xLeg, oLine, xRemote)
                                           If xRemote IsNot Nothing Then oLine.DropLeg(xRemote)
                                           DropLeg(xLeg)
                                           Return New dbResult("SUCCESS")
                                       End Function)
    End Function

    Public Function Hold(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Hold
        Return OnLeg(ConnectionId, "CONNECTED", Function(xLeg, oLine, xRemote)
                                                    SetLeg(xLeg, "HELD")
                                                    Return Connected(xLeg)
                                                End Function)
    End Function

    Public Function Unhold(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Unhold
        Return OnLeg(ConnectionId, "HELD,HELDXFER", Function(xLeg, oLine, xRemote)
                                                        SetLeg(xLeg, "CONNECTED")
                                                        Return Connected(xLeg)
                                                    End Function)
    End Function

    ''' <summary>
    ''' Sends a ringing call on to another handset.
    ''' </summary>
    Public Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.Deflect
        Return SendOn(ConnectionId, "RINGING", Number)
    End Function

    ''' <summary>
    ''' Sends the other party on to a number without consulting, and leaves the call.
    ''' </summary>
    Public Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.TransferBlind
        Return SendOn(ConnectionId, "CONNECTED", Number)
    End Function

    Private Function SendOn(ByVal ConnectionId As String, ByVal sState As String, ByVal Number As String) As dbResult
        Return OnLeg(ConnectionId, sState, Function(xLeg, oLine, xRemote)
                                               Dim oTarget As Device = Line(Number)
                                               If oTarget Is Nothing OrElse xRemote Is Nothing Then Return Unreachable(Number)
                                               Relink(oLine, xRemote, oTarget, oTarget.NewLeg("I", oLine.Number, xRemote.Id, "RINGING").Id, "RINGBACK")
                                               DropLeg(xLeg)
                                               Return New dbResult("SUCCESS")
                                           End Function)
    End Function

    ''' <summary>
    ''' Takes over a call that rings at another handset.
    ''' </summary>
    Public Function Pickup(ByVal Number As String) As dbResult Implements IDeviceTelephony.Pickup
        SyncLock Lines
            Dim oRinging As Device = Line(Number)
            If oRinging Is Nothing Then Return Unreachable(Number)
            Dim xRinging As dbPacket = oRinging.m_Calls.SubPackets.Cast(Of dbPacket).FirstOrDefault(Function(x) x.Value("State") = "RINGING")
            If xRinging Is Nothing Then Return New dbResult("FAILURE", "WRONGSTATE")
            Dim oLine As Device = Nothing
            Dim xRemote As dbPacket = oRinging.Remote(xRinging, oLine)
            If xRemote Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
            Dim xLeg As dbPacket = NewLeg("I", oLine.Number, xRemote.Id, "CONNECTED")
            Relink(oLine, xRemote, Me, xLeg.Id, "CONNECTED")
            oRinging.DropLeg(xRinging)
            Return Connected(xLeg)
        End SyncLock
    End Function

    Public Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.SetupTransfer
        Return Consult(ConnectionId, Number, "HELDXFER")
    End Function

    Public Function SetupConference(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.SetupConference
        Return Consult(ConnectionId, Number, "HELD")
    End Function

    ''' <summary>
    ''' Holds the call and calls the number; the result's ConnectionId is the consultation call.
    ''' </summary>
    Private Function Consult(ByVal ConnectionId As String, ByVal Number As String, ByVal sHeldState As String) As dbResult
        Return OnLeg(ConnectionId, "CONNECTED", Function(xLeg, oLine, xRemote)
                                                    If Line(Number) Is Nothing Then Return Unreachable(Number)
                                                    SetLeg(xLeg, sHeldState)
                                                    Return MakeCall(Number)
                                                End Function)
    End Function

    ''' <summary>
    ''' Joins the held party to the consulted one and leaves both calls.
    ''' </summary>
    Public Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.TransferComplete
        Return OnLeg(ConnectionId, "HELD,HELDXFER", Function(xLeg, oLine, xRemote)
                                                        Dim xConsult As dbPacket = Leg(ConsultId)
                                                        Dim oTarget As Device = Nothing
                                                        Dim xTarget As dbPacket = If(xConsult.Valid, Remote(xConsult, oTarget), Nothing)
                                                        If xRemote Is Nothing OrElse xTarget Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
                                                        Relink(oLine, xRemote, oTarget, xTarget.Id, xTarget.Value("State").Replace("RINGING", "RINGBACK"))
                                                        Relink(oTarget, xTarget, oLine, xRemote.Id, xTarget.Value("State"))
                                                        Raise("CONNECTIONCOMPLETE", New dbPacket("Packet", "Id=" & xLeg.Id & ",ConsultId=" & ConsultId))
                                                        DropLeg(xConsult)
                                                        DropLeg(xLeg)
                                                        Return New dbResult("SUCCESS")
                                                    End Function)
    End Function

    Public Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.TransferCancel
        Return OnLeg(ConnectionId, "HELD,HELDXFER", Function(xLeg, oLine, xRemote)
                                                        If Leg(ConsultId).Valid Then Hangup(ConsultId)
                                                        SetLeg(xLeg, "CONNECTED")
                                                        Return Connected(xLeg)
                                                    End Function)
    End Function

    ''' <summary>
    ''' Takes the held call back into a conference with the consultation call.
    ''' </summary>
    Public Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.ConferenceComplete
        Return OnLeg(ConnectionId, "HELD,HELDXFER", Function(xLeg, oLine, xRemote)
                                                        Dim xConsult As dbPacket = Leg(ConsultId)
                                                        If Not xConsult.Valid Then Return New dbResult("FAILURE", "NOENTITY")
                                                        xConsult.Value("Conference") = xLeg.Id
                                                        xLeg.Value("Conference") = ConsultId
                                                        SetLeg(xConsult, xConsult.Value("State"))
                                                        SetLeg(xLeg, "CONNECTED")
                                                        Raise("CONNECTIONCOMPLETE", New dbPacket("Packet", "Id=" & xLeg.Id & ",ConsultId=" & ConsultId))
                                                        Return Connected(xLeg)
                                                    End Function)
    End Function

    ''' <summary>
    ''' Sends the other party to the voice mailbox of a number, and leaves the call.
    ''' </summary>
    Public Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.TransferVM
        Return OnLeg(ConnectionId, "RINGING,CONNECTED", Function(xLeg, oLine, xRemote)
                                                            If xRemote Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
                                                            xRemote.Value("Tel") = DigitsOnly(Number)
                                                            xRemote.Value("RemoteId") = ""
                                                            xRemote.Value("Mailbox") = "1"
                                                            oLine.SetLeg(xRemote, "CONNECTED")
                                                            DropLeg(xLeg)
                                                            Return New dbResult("SUCCESS")
                                                        End Function)
    End Function

    Public Function SendDTMF(ByVal ConnectionId As String, ByVal DTMF As String) As dbResult Implements IDeviceTelephony.SendDTMF
        Return OnLeg(ConnectionId, "CONNECTED", Function(xLeg, oLine, xRemote)
                                                    xLeg.Value("Digits") = xLeg.Value("Digits") & DTMF
                                                    SetLeg(xLeg, "CONNECTED")
                                                    Return Connected(xLeg)
                                                End Function)
    End Function

    Public Function RecordStart(ByVal ConnectionId As String, ByVal Filename As String) As dbResult Implements IDeviceTelephony.RecordStart
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordStop(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordStop
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordSuspend(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordSuspend
        Return Recording(ConnectionId, "RECORDINGPAUSED")
    End Function

    Public Function RecordResume(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordResume
        Return Recording(ConnectionId, "RECORDINGRESUMED")
    End Function

    Private Function Recording(ByVal ConnectionId As String, ByVal sEvent As String) As dbResult
        Return OnLeg(ConnectionId, "CONNECTED", Function(xLeg, oLine, xRemote)
                                                    Raise(sEvent, New dbPacket("Packet", "ConnectionId=" & xLeg.Id))
                                                    Return Connected(xLeg)
                                                End Function)
    End Function

    ''' <summary>
    ''' Keeps the feature code last dialled, e.g. "*78", and its state as account data.
    ''' </summary>
    Public Function Feature(ByVal Code As String, ByVal sState As String) As dbResult Implements IDeviceTelephony.Feature
        SetProperty("Feature", Code)
        SetProperty("FeatureState", UCase(sState))
        Return New dbResult("SUCCESS")
    End Function

    Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As dbResult Implements IDeviceTelephony.AgentLogin
        Return SetAgent(sAgent, "READY", sGroup)
    End Function

    Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As dbResult Implements IDeviceTelephony.AgentLogout
        Return SetAgent(sAgent, "LOGGEDOUT", sGroup)
    End Function

    ''' <summary>
    ''' A logged-out agent must log in before changing state.
    ''' </summary>
    Public Function AgentChangeState(ByVal sAgent As String, ByVal sState As String) As dbResult Implements IDeviceTelephony.AgentChangeState
        If m_States.Value("AgentState", "LOGGEDOUT") = "LOGGEDOUT" Then Return New dbResult("FAILURE", "WRONGSTATE")
        Return SetAgent(sAgent, UCase(sState), m_States.Value("AgentGroup"))
    End Function

    Private Function SetAgent(ByVal sAgent As String, ByVal sState As String, ByVal sGroup As String) As dbResult
        m_States.Value("AgentState") = sState
        m_States.Value("AgentGroup") = sGroup
        Raise("AGENTSTATEUPDATE", New dbPacket("Packet", "Id=" & sAgent & ",AgentState=" & sState & ",Group=" & sGroup))
        Return New dbResult("SUCCESS")
    End Function

    Public Function GetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        Dim xResult As New dbPacket("Packet")
        xResult.Append(m_History)
        Return New dbResult("SUCCESS", xResult)
    End Function

    Public Function GetConnectionId(ByVal sState As String) As String Implements IDeviceTelephony.GetConnectionId
        Dim xLeg As Connection = GetConnection("", sState)
        If xLeg Is Nothing Then Return ""
        Return xLeg.Id
    End Function

    Public Function GetHeldConnectionId(ByVal sConsultId As String) As String Implements IDeviceTelephony.GetHeldConnectionId
        For Each xLeg As dbPacket In m_Calls.SubPackets
            If xLeg.Id <> sConsultId AndAlso xLeg.Value("State").StartsWith("HELD") Then Return xLeg.Id
        Next
        Return ""
    End Function

    Public Function GetConnection(ByVal ConnectionId As String) As Connection Implements IDevice.GetConnection
        Return GetConnection(ConnectionId, "")
    End Function

    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDevice.GetConnection
        For Each xLeg As dbPacket In m_Calls.SubPackets
            If xLeg.Id = ConnectionId OrElse (Len(ConnectionId) = 0 AndAlso InStr("," & State & ",", "," & xLeg.Value("State") & ",", CompareMethod.Text) > 0) Then
                ConnectionId = xLeg.Id
                State = xLeg.Value("State")
                Return New Connection(xLeg.Clone(""))
            End If
        Next
        Return Nothing
    End Function

    Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
        Get
            Return GetConnectionId("RINGING,CONNECTED,DIALING,RINGBACK,HELD,HELDXFER")
        End Get
    End Property

    Public ReadOnly Property RingingConnectionId As String Implements IDevice.RingingConnectionId
        Get
            Return GetConnectionId("RINGING")
        End Get
    End Property

    Public ReadOnly Property HeldConnectionId As String Implements IDevice.HeldConnectionId
        Get
            Return GetConnectionId("HELD,HELDXFER")
        End Get
    End Property

    Public ReadOnly Property ConnectedConnectionId As String Implements IDevice.ConnectedConnectionId
        Get
            Return GetConnectionId("CONNECTED")
        End Get
    End Property
#End Region

End Class

''' <summary>
''' STAND-IN as well: the same account without a line, loaded as "devUC.Directory" (Filename
''' devUC.dll), a company directory that the common device searches by number for callers.
''' </summary>
Public Class Directory
    Inherits Device
End Class
