Option Strict Off
Option Explicit On

Imports System.Drawing

''' <summary>
''' The contracts between the common device and the account plug-ins that AccountManagement loads.
''' Every account is an IDevice; the other interfaces say which jobs it can do.
''' </summary>
Namespace Interfaces

    ''' <summary>
    ''' How well an account can reach a destination. Invalid is the lowest, and GetDevice keeps the
    ''' account with the highest value.
    ''' </summary>
    Public Enum ValidationResult
        ''' <summary>
        ''' The numbers matter: comparing two results as integers ranks them, so Valid (2) beats
        ''' Possible (1), which beats Invalid (0). Invalid is also what an unassigned variable of
        ''' this type holds.
        ''' </summary>
        Invalid = 0
        Possible = 1
        Valid = 2
    End Enum

    Public Interface IBranding
        Function GetText(ByVal sName As String, ByVal sDefault As String) As String
    End Interface

    Public Interface IDevice
        Event DeviceEvent(ByVal Packet As dbPacket)
        ''' <summary>
        ''' PendingEvent hands over a whole dbResult, so a handler can read its Pending, RequestId
        ''' and Success; Pending and Success compare the Result field upper-cased, so "pending"
        ''' counts the same as "PENDING".
        ''' </summary>
        Event PendingEvent(ByVal Result As dbResult)

        Property Id As String
        Property Disabled As Boolean
        Property State As String
        ''' <summary>
        ''' These four connection ids are read-only to callers, unlike Id, Disabled and State above,
        ''' so only the implementing account can change them.
        ''' </summary>
        ReadOnly Property ActiveConnectionId As String
        ReadOnly Property RingingConnectionId As String
        ReadOnly Property HeldConnectionId As String
        ReadOnly Property ConnectedConnectionId As String

        ''' <summary>
        ''' Program.Main drives Device through members of these names in a fixed order: SetProperty
        ''' with "Translation", then Initialize with the settings' Configuration subpacket, then
        ''' Load, whose ErrorText is reported when Success is False.
        ''' </summary>
        Function Initialize(ByVal Config As dbPacket) As dbResult
        Function Configure(ByVal Config As dbPacket) As dbResult
        Function Load() As dbResult
        ''' <summary>
        ''' Unlike Load, this gives plain text rather than a dbResult, so there is no Success or
        ''' ErrorText to check.
        ''' </summary>
        Function LoadRemote() As String
        Function Unload() As dbResult
        Function GetProperty(ByVal sProperty As String) As Object
        Sub SetProperty(ByVal sProperty As String, ByVal oValue As Object)
        Function GetPicture(ByVal sPicture As String, ByVal sRef As String) As Image
        Function GetConnection(ByVal ConnectionId As String) As Connection
        ''' <summary>
        ''' Both arguments are ByRef, so an implementation can write a connection id and state back
        ''' into the caller's variables. The two overloads are told apart by their argument count,
        ''' since ByRef alone cannot distinguish them.
        ''' </summary>
        Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection
        ''' <summary>
        ''' The result is typed only as IDevice, so a caller must cast it, for example with TryCast
        ''' to IDeviceTelephony, before using the job-specific methods. A failed cast gives Nothing.
        ''' </summary>
        Function GetDevice(ByVal sCommand As String, ByVal sDestination As String) As IDevice
        Function GetActions(ByVal oEntity As dbPacket, ByVal sEntityType As String) As dbPacket
        ''' <summary>
        ''' In the returned dbResult, FirstEntity and Entities look for records under an Entities
        ''' element. When the packet itself is named Entities, FirstEntity takes its first child
        ''' directly.
        ''' </summary>
        Function Search(ByVal sType As String, ByVal Filter As dbPacket) As dbResult
        Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket) As dbResult
        Function Delete(ByVal sType As String, ByVal sEntityId As String) As dbResult
        Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As ValidationResult
    End Interface

    Public Interface IDeviceCalendar
        Inherits IDevice
        Function GetAppointments(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult
    End Interface

    Public Interface IDeviceContacts
        Inherits IDevice
        Function SearchCache(ByVal sAccountId As String, ByVal sType As String, ByVal xFilter As dbPacket) As dbResult
        Function CacheStart(ByVal sType As String) As dbResult
        Function CacheRecord() As dbResult
        Function CacheStop() As dbResult
        Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
        Function GetContactData(ByVal sType As String, ByVal sContactId As String) As dbResult
    End Interface

    Public Interface IDeviceMessaging
        Inherits IDevice
        Function SendMessage(ByVal Destination As String, ByVal Packet As dbPacket) As dbResult
        Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
        Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
        Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As dbResult
    End Interface

    ''' <summary>
    ''' Adds no members of its own, so it only marks an account that a TypeOf test can pick out.
    ''' </summary>
    Public Interface IDeviceChat
        Inherits IDevice
    End Interface

    Public Interface IDeviceTasks
        Inherits IDevice
        Function GetTasks(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult
    End Interface

    Public Interface IDeviceTelephony
        Inherits IDevice
        ''' <summary>
        ''' Callers may leave out sCustom and get "". An implementing method must declare it
        ''' Optional as well to match this signature.
        ''' </summary>
        Function MakeCall(ByVal Number As String, Optional ByVal sCustom As String = "") As dbResult
        Function Answer(ByVal ConnectionId As String) As dbResult
        Function Hangup(ByVal ConnectionId As String) As dbResult
        Function Hold(ByVal ConnectionId As String) As dbResult
        Function Unhold(ByVal ConnectionId As String) As dbResult
        Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function Pickup(ByVal Number As String) As dbResult
        Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        Function SetupConference(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        Function SendDTMF(ByVal ConnectionId As String, ByVal DTMF As String) As dbResult
        Function RecordStart(ByVal ConnectionId As String, ByVal Filename As String) As dbResult
        Function RecordStop(ByVal ConnectionId As String) As dbResult
        Function RecordSuspend(ByVal ConnectionId As String) As dbResult
        Function RecordResume(ByVal ConnectionId As String) As dbResult
        Function Feature(ByVal Code As String, ByVal sState As String) As dbResult
        Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As dbResult
        Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As dbResult
        Function AgentChangeState(ByVal sAgent As String, ByVal sState As String) As dbResult
        Function GetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
        Function GetConnectionId(ByVal sState As String) As String
        Function GetHeldConnectionId(ByVal sConsultId As String) As String
    End Interface

    Public Interface IDevicePeers
        Inherits IDevice
        ''' <summary>
        ''' Handlers of the inherited DeviceEvent do not receive this event, so peer notifications
        ''' need their own subscription. MeetingEvent below works the same way.
        ''' </summary>
        Event PeerEvent(ByVal Packet As dbPacket)
        Function GetPeer(ByVal sId As String) As dbPacket
        Function MonitorPeer(ByVal sId As String) As dbResult
        Function UnmonitorPeer(ByVal sId As String) As dbResult
    End Interface

    Public Interface IDeviceMeeting
        Inherits IDevice
        Event MeetingEvent(ByVal Packet As dbPacket)
        ReadOnly Property MeetingState As String
        Function StartMeeting(ByVal sAddress As String) As dbResult
        Function JoinMeeting(ByVal sMeetingId As String) As dbResult
        Function StopMeeting() As dbResult
        Function InviteAttendee(ByVal sAddress As String) As dbResult
        Function GetInvitationUrl(ByVal sAddress As String) As String
    End Interface

    ''' <summary>
    ''' Like IDeviceChat, this has no members and only marks an account for TypeOf tests.
    ''' </summary>
    Public Interface IDeviceVideo
        Inherits IDevice
    End Interface

    Public Interface IDeviceSocial
        Inherits IDevice
        Function GetSocialData(ByVal sEmail As String) As dbResult
    End Interface

    ''' <summary>
    ''' Combines nine job interfaces, not IDeviceSocial. Because each inherits IDevice, an
    ''' implementer writes the shared IDevice members only once.
    ''' </summary>
    Public Interface IDeviceAll
        Inherits IDeviceCalendar, IDeviceContacts, IDeviceMessaging, IDeviceChat, IDeviceTasks, IDeviceTelephony, IDevicePeers, IDeviceMeeting, IDeviceVideo
    End Interface

End Namespace
