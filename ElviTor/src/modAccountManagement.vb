' Lets remote clients reach one shared telephony device and manages the process-wide list of
' loaded account devices. DeviceSrv exposes the shared Device across a remoting boundary and turns
' most results into XML text. Device events reach each client through that instance's own queue
' and a named wait handle. The module holds the global m_Accounts array and the lookup helpers.
' AccountManagement loads device assemblies into that array and gives filtered views of it, with
' every change made under one shared lock.
Option Strict Off
Option Explicit On

Imports UCBase
Imports UCEntity
Imports UCInterfaces
Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Runtime.Remoting
Imports UCInterfaces.Interfaces

''' <summary>
''' Forwards calls to the shared Device and returns packet results as OuterXml strings. Each
''' instance keeps its own event queue, so several clients can read the same device's events
''' independently. The expected order is SetEventId first, then repeated GetEvent calls, then
''' Unload.
''' </summary>
Public Class DeviceSrv
    Inherits MarshalByRefObject


    ''' <summary>
    ''' Every DeviceSrv instance refers to the same Device from GetInstance, so device state is
    ''' shared and only the queues are per instance.
    ''' </summary>
    Private m_Device As Device = Device.GetInstance

    Public Event DeviceEvent(ByVal Packet As String)
    Public Event PendingEvent(ByVal Result As String)


    ''' <summary>
    ''' Holds the XML text of each pending event in arrival order. It is also the lock object that
    ''' ties the queue and the handle together.
    ''' </summary>
    Private qEvents As New Queue(Of String)
    Private gwhEvent As EventWaitHandle = Nothing

    ''' <summary>
    ''' Detaches both handlers before anything else, so repeated calls never subscribe twice. An
    ''' empty id leaves the instance detached, which is how Unload stops delivery. Any error is
    ''' logged, and execution resumes at the next statement.
    ''' </summary>
    Public Sub SetEventId(ByVal sId As Object)
        On Error GoTo ErrorHandler

        RemoveHandler m_Device.DeviceEvent, AddressOf Account_DeviceEvent
        RemoveHandler m_Device.PendingEvent, AddressOf Account_PendingEvent

        ' Len of Nothing is 0, so a null id also takes this early exit.
        If Len(sId) = 0 Then Exit Sub

        Dim sLicense = m_Device.GetProperty("License")

        ' The handle is named so another process can open it by the same id. Each instance keeps
        ' its own, beside its own queue, and closes the one it had before. ManualReset keeps it
        ' signalled until GetEvent drains the queue.
        If gwhEvent IsNot Nothing Then gwhEvent.Close()
        gwhEvent = New EventWaitHandle(False, EventResetMode.ManualReset, sId)

        ' Both sides are wrapped in commas so only a whole entry matches. "CRM" becomes ",CRM,"
        ' and is found, while "CR" becomes ",CR," and is not.
        If InStr(",CRM,OPERATOR,", "," & sLicense & ",") = 0 Then

            ' Without a licence, no handlers are attached. Instead, a single ABORTED packet is
            ' queued, and the handle is set, so the client learns the reason through its normal
            ' GetEvent path.
            Account_DeviceEvent(UCDatabase.StringToPacket("<Packet><Event>ABORTED</Event><Description>This feature requires the 'CRM' license</Description></Packet>"))

        Else

            AddHandler m_Device.DeviceEvent, AddressOf Account_DeviceEvent
            AddHandler m_Device.PendingEvent, AddressOf Account_PendingEvent

        End If

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "ElviTor.DeviceSrv.SetEventId")
        Resume Next
    End Sub

    Public Function IsReady() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Receives device events, and also pending results forwarded by Account_PendingEvent. It
    ''' stores each one as XML text so GetEvent can hand it out as a plain string. A null packet is
    ''' ignored and leaves the handle unchanged.
    ''' </summary>
    Private Sub Account_DeviceEvent(ByVal xEvent As UCEntity.dbPacket)
        On Error GoTo ErrorHandler

        If xEvent Is Nothing Then Exit Sub

        ' Enqueue before Set, so a waiter woken by the handle always finds at least this event. The
        ' queue's lock keeps GetEvent from resetting the handle in between.
        SyncLock qEvents
            qEvents.Enqueue(xEvent.OuterXml)
            If gwhEvent IsNot Nothing Then gwhEvent.Set()
        End SyncLock

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "ElviTor.DeviceSrv.Account_DeviceEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sends a pending result's packet into the same queue as device events, so the client sees
    ''' both kinds in the order they arrived.
    ''' </summary>
    Private Sub Account_PendingEvent(ByVal Result As UCEntity.dbResult)
        On Error GoTo ErrorHandler

        Account_DeviceEvent(Result.Packet)

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "ElviTor.DeviceSrv.Account_PendingEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the oldest queued event, or Nothing when the queue is empty. A client typically
    ''' waits on the named handle and then calls this until it gets Nothing.
    ''' </summary>
    Public Function GetEvent() As String
        On Error GoTo ErrorHandler

        SyncLock qEvents
            If qEvents.Count = 0 Then Return Nothing

            Dim sEvent = qEvents.Dequeue

            ' The handle is cleared only when the last item is removed. With three events queued,
            ' the first two calls leave it signalled and the third resets it.
            If qEvents.Count = 0 Then
                gwhEvent.Reset()
            End If

            Return sEvent
        End SyncLock

        Exit Function
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "ElviTor.DeviceSrv.GetEvent")
        Resume Next
    End Function

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Public Function GetPicture(ByVal sPicture As String) As Drawing.Image
        Return m_Device.GetPicture(sPicture)
    End Function
    '________________________________________________________________________________________
    Public Function GetPicture(ByVal sPicture As String, ByVal sState As String) As Drawing.Image
        Return m_Device.GetPicture(sPicture, sState)
    End Function

    ''' <summary>
    ''' Five property names return their packet as XML text instead of an object. The name is
    ''' compared upper-cased, so "log" and "Log" both match. Every other name returns the device's
    ''' raw value.
    ''' </summary>
    Public Function GetProperty(ByVal sProperty As String) As Object
        Select Case UCase(sProperty)
            Case "LOCALINFORMATION", "FEATURES", "CAPABILITIES", "PEERTYPES", "LOG"
                Return CType(m_Device.GetProperty(sProperty), UCEntity.dbPacket).OuterXml
            Case Else
                Return m_Device.GetProperty(sProperty)
        End Select
    End Function

    ''' <summary>
    ''' Does nothing and reports SUCCESS, since the device is shared and already exists.
    ''' </summary>
    Public Function Load() As String
        Return New dbResult("SUCCESS").OuterXml
    End Function

    Public Function Unload() As String
        ' An empty id detaches both event handlers, so this instance's queue receives nothing
        ' after unloading.
        SetEventId("")
        Return New dbResult("SUCCESS").OuterXml
    End Function

    Public Function Delete(ByVal sType As String, ByVal sEntityId As String) As String
        Return m_Device.Delete(sType, sEntityId).OuterXml
    End Function

    Public Function GetActions(ByVal oEntity As dbPacket, ByVal sEntityType As String) As String
        Return m_Device.GetActions(oEntity, sEntityType).OuterXml
    End Function

    Public Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As String) As String
        ' Parses the values text into a packet for the device, then converts the device's packet
        ' result back to text.
        Return m_Device.Save(sType, sEntityId, UCDatabase.StringToPacket(xValues)).OuterXml
    End Function

    Public Function Search(ByVal sType As String, ByVal Filter As String) As String
        ' Parses the filter text into a packet, in the same way as Save.
        Return m_Device.Search(sType, UCDatabase.StringToPacket(Filter)).OuterXml
    End Function


    '++++++++++++++++++++++++++++++++++++++ IDevice ++++++++++++++++++++++++++++++++++++++++++

    Public Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As Integer
        ' Returns the device's integer result unchanged, with no XML conversion.
        Return m_Device.ValidateDestination(sDestination, bStyleOnly)
    End Function

    '++++++++++++++++++++++++++++++++++++++ IDeviceTelephony ++++++++++++++++++++++++++++++++++++++++++
    Public Function AgentChangeState(ByVal sAgent As String, ByVal sState As String) As String
        Return m_Device.AgentChangeState(sAgent, sState).OuterXml
    End Function

    Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As String
        Return m_Device.AgentLogin(sAgent, sGroup, sPassword).OuterXml
    End Function

    Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As String
        Return m_Device.AgentLogout(sAgent, sGroup).OuterXml
    End Function

    Public Function Answer(ByVal ConnectionId As String) As String
        Return m_Device.Answer(ConnectionId).OuterXml
    End Function

    Public Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As String
        Return m_Device.ConferenceComplete(ConnectionId, ConsultId).OuterXml
    End Function

    Public Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As String
        Return m_Device.Deflect(ConnectionId, Number).OuterXml
    End Function

    Public Function Feature(ByVal Code As String, ByVal sState As String) As String
        Return m_Device.Feature(Code, sState).OuterXml
    End Function

    Public Function GetCalls(ByVal Filter As UCEntity.dbPacket,
                                 ByVal iMaxRows As Integer,
                                 ByVal iPageNo As Integer) As String
        Return m_Device.GetCalls(Filter, iMaxRows, iPageNo).OuterXml
    End Function

    Public Function GetConnectionId(ByVal sState As String) As String
        ' Returns the device's string directly. The connection lookups below are the only
        ' telephony calls here not wrapped in OuterXml.
        Return m_Device.GetConnectionId(sState)
    End Function

    Public Function GetHeldConnectionId(ByVal sConsultId As String) As String
        Return m_Device.GetHeldConnectionId(sConsultId)
    End Function

    Public Function Hangup(ByVal ConnectionId As String) As String
        Return m_Device.Hangup(ConnectionId).OuterXml
    End Function

    Public Function Hold(ByVal ConnectionId As String) As String
        Return m_Device.Hold(ConnectionId).OuterXml
    End Function

    Public Function MakeCall(ByVal Number As String, Optional ByVal sCustom As String = "") As String
        Return m_Device.MakeCall(Number, sCustom).OuterXml
    End Function

    Public Function Pickup(ByVal Number As String) As String
        Return m_Device.Pickup(Number).OuterXml
    End Function

    Public Function RecordResume(ByVal ConnectionId As String) As String
        Return m_Device.RecordResume(ConnectionId).OuterXml
    End Function

    Public Function RecordStart(ByVal ConnectionId As String, ByVal Filename As String) As String
        Return m_Device.RecordStart(ConnectionId, Filename).OuterXml
    End Function

    Public Function RecordStop(ByVal ConnectionId As String) As String
        Return m_Device.RecordStop(ConnectionId).OuterXml
    End Function

    Public Function RecordSuspend(ByVal ConnectionId As String) As String
        Return m_Device.RecordSuspend(ConnectionId).OuterXml
    End Function

    Public Function SendDTMF(ByVal ConnectionId As String, ByVal DTMF As String) As String
        Return m_Device.SendDTMF(ConnectionId, DTMF).OuterXml
    End Function

    Public Function SetupConference(ByVal ConnectionId As String, ByVal Number As String) As String
        Return m_Device.SetupConference(ConnectionId, Number).OuterXml
    End Function

    Public Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As String
        Return m_Device.SetupTransfer(ConnectionId, Number).OuterXml
    End Function

    Public Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As String
        Return m_Device.TransferBlind(ConnectionId, Number).OuterXml
    End Function

    Public Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As String
        Return m_Device.TransferCancel(ConnectionId, ConsultId).OuterXml
    End Function

    Public Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As String
        Return m_Device.TransferComplete(ConnectionId, ConsultId).OuterXml
    End Function

    Public Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As String
        Return m_Device.TransferVM(ConnectionId, Number).OuterXml
    End Function

    Public Function Unhold(ByVal ConnectionId As String) As String
        Return m_Device.Unhold(ConnectionId).OuterXml
    End Function


End Class

Public Module AccountManagementGlobal
    ''' <summary>
    ''' Starts with a single empty slot at index 0. Add appends real accounts from index 1 onward,
    ''' and Remove leaves Nothing in a slot instead of shrinking the array, so every reader must
    ''' skip null entries.
    ''' </summary>
    Public m_Accounts(0) As IDevice

    ''' <summary>
    ''' Resolves a library name to a file path and creates the named class from it. It falls back to
    ''' the built-in Device for the shared library or a blank name. If an error occurs, it is logged
    ''' and Nothing is returned.
    ''' </summary>
    Public Function CreateDevice(ByVal sLibrary As String, ByVal sClassName As String) As IDevice
        On Error GoTo ErrorHandler

        ' Asterisks are removed before the length check, so a name of only asterisks also selects
        ' the built-in Device.
        If InStr(sLibrary, "Common", CompareMethod.Text) > 0 _
        Or Len(Replace(sLibrary, "*", "")) = 0 Then
            Return New Device
        End If

        ' The -devicesource switch points at a build tree. Mid drops the first three characters of
        ' the library name. For example, "devUC.dll" gives "UC", and the path becomes
        ' ...\devices\UC\bin\devUC.dll.
        If InStr(Command(), "-devicesource", CompareMethod.Text) Then
            sLibrary = "c:\source\suite.30\devices\" _
                            & Replace(Mid(sLibrary, 4), ".dll", "") _
                            & "\bin\" & sLibrary
            ' If the build-tree file is missing, the path falls back to the executable's folder,
            ' joined with the file-name part of that build path.
            If Not System.IO.File.Exists(sLibrary) Then
                sLibrary = My.Application.Info.DirectoryPath & "\" & Common.FileEnd(sLibrary)
            End If
        Else
            ' Force devices to be loaded ONLY from the ElviTor.exe directory
            If InStr(sLibrary, "\") = 0 Then
                sLibrary = My.Application.Info.DirectoryPath & "\" & sLibrary
            End If
        End If

        Return Common.CreateNetObjectFrom(sLibrary, sClassName)

        Exit Function
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "Accounts.CreateDevice")
        Resume Next
    End Function
    Public Function GetDevice(ByVal sDeviceId As String) As IDevice
        On Error GoTo ErrorHandler

        ' Test with things of the form "AccountId" or "AccountId:Call"
        ' Connection Values take over account Value, so you could have ProviderName:UC whereas
        ' concatenating "UC:ProviderName" would not work
        sDeviceId = Left(sDeviceId, InStr(sDeviceId & ":", ":") - 1)

        ' Scans the array in order, and the first match wins. An Id match is tried before the "!"
        ' form on each entry.
        For Each acct In m_Accounts
            If acct IsNot Nothing Then
                If acct.Id = sDeviceId Then Return acct
                ' A leading "!" selects by type name, ignoring case. For example, "!Device"
                ' matches an account whose class is named Device.
                If Left(sDeviceId, 1) = "!" AndAlso UCase("!" & acct.GetType.Name) = UCase(sDeviceId) Then Return acct
            End If
        Next acct
        Return Nothing

        Exit Function
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "Accounts.GetDevice")
        Resume Next
    End Function
    ''' <summary>
    ''' Looks up the account named by the connection's AccountId value. Unlike GetDevice, it neither
    ''' strips a colon suffix nor accepts the "!" type form.
    ''' </summary>
    Public Function GetDeviceFromConnection(ByVal Conn As Connection) As IDevice
        On Error GoTo ErrorHandler

        Dim sDeviceId As String = Conn.Value("AccountId")

        For Each acct In m_Accounts
            If (acct IsNot Nothing) AndAlso (acct.Id = sDeviceId) Then Return acct
        Next acct
        Return Nothing

        Exit Function
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "Accounts.GetDeviceFromConnection")
        Resume Next
    End Function

    ''' <summary>
    ''' Reports whether an object supports the named device interface. A null or empty name means
    ''' any non-null object passes. The names must already be upper-case, and an unknown name
    ''' returns False.
    ''' </summary>
    Public Function IsInterface(ByVal oObject As Object, ByVal sInterface As String) As Boolean
        On Error GoTo ErrorHandler

        If sInterface Is Nothing _
        OrElse Len(sInterface) = 0 Then
            If (oObject IsNot Nothing) Then Return True
            Return False
        End If

        Select Case sInterface
            Case "IDEVICE" : Return TypeOf oObject Is IDevice
            Case "IDEVICECALENDAR" : Return TypeOf oObject Is IDeviceCalendar
            Case "IDEVICECONTACTS" : Return TypeOf oObject Is IDeviceContacts
            Case "IDEVICEMESSAGING" : Return TypeOf oObject Is IDeviceMessaging
            Case "IDEVICEMEETING" : Return TypeOf oObject Is IDeviceMeeting
            Case "IDEVICECHAT" : Return TypeOf oObject Is IDeviceChat
            Case "IDEVICEPEERS" : Return TypeOf oObject Is IDevicePeers
            Case "IDEVICESOCIAL" : Return TypeOf oObject Is IDeviceSocial
            Case "IDEVICETASKS" : Return TypeOf oObject Is IDeviceTasks
            Case "IDEVICETELEPHONY" : Return TypeOf oObject Is IDeviceTelephony
        End Select

        Return False

        Exit Function
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "Accounts.IsInterface")
        Resume Next
    End Function
End Module

''' <summary>
''' Gives a view over the global m_Accounts array, optionally restricted to one device interface.
''' Every instance shares the same array and lock, so an account added through one view appears in
''' all of them.
''' </summary>
Public Class AccountManagement
    Implements IEnumerable
    ''' <summary>
    ''' Holds the upper-cased interface name used as the filter. Nothing means no filter, because
    ''' IsInterface then accepts any non-null entry.
    ''' </summary>
    Dim m_Interface As String = Nothing
    Private Shared m_SyncRoot As New Object

    Public Sub New()
    End Sub
    Public Sub New(ByVal sInterface As String)
        m_Interface = UCase(sInterface)
    End Sub

    Public ReadOnly Property SyncRoot() As Object
        Get
            ' One object for every collection, which stays while ReDim Preserve in Add replaces
            ' the array.
            Return m_SyncRoot
        End Get
    End Property


    Public ReadOnly Property InstalledAccounts() As dbPacket
        Get
            On Error GoTo ErrorHandler

            ' Keys with a backslash, such as "Account1\Name", nest values under one element per
            ' account in the packet.
            Dim pResult As New dbPacket("InstalledAccounts")

            pResult.Value("Account1\ShortName") = "devUC.Device"
            pResult.Value("Account1\Name") = "Telephone handset"
            pResult.Value("Account2\ShortName") = "devMessenger.Device"
            pResult.Value("Account2\Name") = "Windows Live Messenger"
            pResult.Value("Account3\ShortName") = "devWebEx.Device"
            pResult.Value("Account3\Name") = "WebEx Meeting Service"
            pResult.Value("Account4\ShortName") = "devOutlook.Device"
            pResult.Value("Account4\Name") = "Microsoft Outlook"
            pResult.Value("Account5\ShortName") = "devLync.Device"
            pResult.Value("Account5\Name") = "Microsoft Lync"

            Return pResult

            Exit Property
ErrorHandler:
            Common.DealError(Err.Description & "  @  " & "Accounts.InstalledAccounts")
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' Loads a device assembly, creates the class named by sShortName, and configures it. Only then
    ''' does it append the device to the global array. If creation fails, Nothing is returned and
    ''' nothing is added. Ids are not checked for duplicates.
    ''' </summary>
    Public Function Add(ByVal sShortName As String, ByVal pConfig As dbPacket) As IDevice
        On Error GoTo ErrorHandler

        If pConfig Is Nothing Then pConfig = New dbPacket

        Dim acct As IDevice
        Dim sAssembly As String

        If InStr(Command(), "-devicesource", CompareMethod.Text) Then
            ' In build-tree mode, ".device" is removed, ignoring case, and then the first three
            ' characters are dropped. For example, "devUC.Device" gives the folder "UC", and the
            ' file defaults to "devUC.dll" unless the config supplies Filename.
            sAssembly = Replace(sShortName, ".device", "", , , CompareMethod.Text)
            sAssembly = "c:\source\suite.30\devices\" _
                            & Replace(Mid(sAssembly, 4), ".dll", "") _
                            & "\bin\" & pConfig.Value("Filename", sAssembly & ".dll")

            If Not System.IO.File.Exists(sAssembly) Then
                ' Both fallback paths use the text before the first dot plus ".dll" as the default
                ' file name, so "devUC.Device" becomes "devUC.dll".
                sAssembly = My.Application.Info.DirectoryPath _
                                & "\" & pConfig.Value("Filename", Left(sShortName, InStr(sShortName & ".", ".") - 1) & ".dll")
            End If
        Else
            sAssembly = My.Application.Info.DirectoryPath _
                            & "\" & pConfig.Value("Filename", Left(sShortName, InStr(sShortName & ".", ".") - 1) & ".dll")
        End If

        acct = Common.CreateNetObjectFrom(sAssembly, sShortName)

        If acct Is Nothing Then Return Nothing

        ' Id and Disabled are set before Initialize, so the device already knows both while it
        ' reads its configuration. Load is not called here.
        acct.Id = pConfig.Value("Id")
        acct.Disabled = IsTrue(pConfig.Value("Disabled"))

        acct.Initialize(pConfig)

        Dim iIndex As Integer
        SyncLock m_SyncRoot
            ' ReDim Preserve allocates a new array and copies the old entries. The lock keeps two
            ' concurrent Adds from writing into the same new index.
            iIndex = UBound(m_Accounts) + 1
            ReDim Preserve m_Accounts(iIndex)
            m_Accounts(iIndex) = acct
        End SyncLock

        Return acct

        Exit Function
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "Accounts.Add")
        Resume Next
    End Function

    ''' <summary>
    ''' Counts the entries the filtered enumerator yields and applies IsInterface to each again. The
    ''' property is untyped, so callers receive the count as an Object.
    ''' </summary>
    Public ReadOnly Property Count()
        Get
            On Error GoTo ErrorHandler

            Dim iCount = 0
            For Each obj As Object In Me
                If IsInterface(obj, m_Interface) Then iCount += 1
            Next obj
            Return iCount

            Exit Property
ErrorHandler:
            Common.DealError(Err.Description & "  @  " & "Accounts.Count")
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' Matches Id ignoring case and returns the first hit in array order. This lookup scans the raw
    ''' array, so it ignores this view's interface filter. An empty id returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal sId As String) As IDevice
        Get
            On Error GoTo ErrorHandler

            If Len(sId) = 0 Then Exit Property

            sId = LCase(sId)
            For Each acct In m_Accounts
                If acct IsNot Nothing _
                        AndAlso LCase(acct.Id) = sId Then
                    Return acct
                End If
            Next acct
            Return Nothing

            Exit Property
ErrorHandler:
            Common.DealError(Err.Description & "  @  " & "Accounts.Item")
            Resume Next
        End Get
    End Property
    ''' <summary>
    ''' Uses a zero-based position among the non-null entries the enumerator yields. An index of 0
    ''' returns the first one, and an index past the end returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal iNo As Integer) As IDevice
        Get
            On Error GoTo ErrorHandler

            Dim i = -1
            For Each acct As IDevice In Me
                If acct IsNot Nothing Then
                    i += 1
                    If i = iNo Then Return acct
                End If
            Next acct
            Return Nothing

            Exit Property
ErrorHandler:
            Common.DealError(Err.Description & "  @  " & "Accounts.Item")
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' Matches Id ignoring case and acts on every matching entry, so duplicate ids are all
    ''' switched. Disabled is updated before Load or Unload runs, and both calls happen while the
    ''' shared lock is held.
    ''' </summary>
    Public Sub Enable(ByVal sId As String, ByVal bEnable As Boolean)
        On Error GoTo ErrorHandler

        sId = UCase(sId)
        SyncLock m_SyncRoot
            ' The loop starts at 1 because index 0 is the permanent empty slot.
            For i = 1 To UBound(m_Accounts)
                If Not m_Accounts(i) Is Nothing _
                AndAlso UCase(m_Accounts(i).Id) = sId Then
                    m_Accounts(i).Disabled = Not bEnable

                    If bEnable Then
                        m_Accounts(i).Load()
                    Else
                        m_Accounts(i).Unload()
                    End If
                End If
            Next i
        End SyncLock

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "Accounts.Enable")
        Resume Next
    End Sub

    ''' <summary>
    ''' Unloads every account whose Id matches, ignoring case, and then clears its slot. Positions
    ''' stay fixed, so later indexes do not shift.
    ''' </summary>
    Public Sub Remove(ByVal sId As String)
        On Error GoTo ErrorHandler

        sId = UCase(sId)
        SyncLock m_SyncRoot
            For i = 1 To UBound(m_Accounts)
                If Not m_Accounts(i) Is Nothing _
                        AndAlso UCase(m_Accounts(i).Id) = sId Then
                    Dim acct = m_Accounts(i)

                    acct.Unload()
                    m_Accounts(i) = Nothing
                End If
            Next i
        End SyncLock

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  " & "Accounts.Remove")
        Resume Next
    End Sub

    ''' <summary>
    ''' Passes the array as it is at this moment. A later Add replaces m_Accounts with a new array,
    ''' so an enumeration already under way keeps walking the old one.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New AccountEnumerator(m_Accounts, m_Interface)
    End Function
End Class
