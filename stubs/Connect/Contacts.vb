Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' STAND-IN for the contacts service that ContactsLib starts (Connect.exe -id=...) and reaches as
''' Connect.Contacts at ipc://C-&lt;id&gt;. It hands its work on to this project's common device,
''' set up from ElviTor's settings file beside it: the address books are the configured contact
''' accounts. Every reply is result XML, whose ErrorCode on failure is one of ErrorCode's numbers;
''' the device's events wait in a queue for GetEvent, and the event S-&lt;id&gt; stays set while
''' any wait.
''' </summary>
Public Class Contacts
    Inherits MarshalByRefObject

    Public Delegate Sub Callback_Delegate(ByVal iEvent As Integer, ByVal iRef As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal sXml As String)

    Public Enum ErrorCode
        OK = 0
        Failure = -1
        InvalidArgument = -3
        NotReady = -4
    End Enum

    Public Enum EventType
        Login = 1
        Disconnect = 2
        Search = 3
        ActionStatus = 4
        Update = 5
    End Enum

    Private Shared m_Device As Device = Device.GetInstance
    Private Shared m_Loaded As Boolean = False
    Private Shared qEvents As New Queue(Of String)
    Private Shared ewEvent As EventWaitHandle = Nothing

    Public Shared Sub Main()
        On Error GoTo [Catch]

        Dim sId As String = Regex.Match(Command(), "-id=(\S*)", RegexOptions.IgnoreCase).Groups(1).Value
        ' Listening starts at once; GetAddressBooks answers NotReady until the accounts are loaded.
        ' ManualReset keeps the event set until GetEvent takes the last event.
        ewEvent = New EventWaitHandle(False, EventResetMode.ManualReset, "S-" & sId)
        ChannelServices.RegisterChannel(New IpcChannel("C-" & sId), False)
        RemotingConfiguration.RegisterActivatedServiceType(GetType(Contacts))

        AddHandler m_Device.DeviceEvent, AddressOf Device_Event
        m_Device.SetProperty("Translation", New Translation(gAppDisplayName, Regex.Match(Command(), "-language=(\S*)", RegexOptions.IgnoreCase).Groups(1).Value))
        m_Device.Initialize(Common.Settings.SubPacket("Configuration"))
        m_Device.Load()
        m_Loaded = True
        Application.Run()

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.Main")
        Resume Next
    End Sub

    Private Shared Sub Device_Event(ByVal Packet As dbPacket)
        On Error GoTo [Catch]

        Dim xEvent As dbPacket = Packet.Clone("Packet")
        xEvent.Value("Type") = Packet.Value("Event")
        xEvent.Value("Event") = CInt(EventType.Update)
        xEvent.Value("Result") = "Success"
        SyncLock qEvents
            qEvents.Enqueue(xEvent.OuterXml)
            ewEvent.Set()
        End SyncLock

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.Device_Event")
        Resume Next
    End Sub

    Public Function GetEvent() As String
        On Error GoTo [Catch]

        SyncLock qEvents
            ' The event is reset only as the last event is taken, so a waiter keeps reading.
            If qEvents.Count <= 1 Then ewEvent.Reset()
            If qEvents.Count = 0 Then Return New dbResult("FAILURE", "NODATA").OuterXml
            Return qEvents.Dequeue()
        End SyncLock

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.GetEvent")
        Resume Next
    End Function

    Public Function GetAddressBooks() As String
        On Error GoTo [Catch]

        If Not m_Loaded Then Return New dbResult("FAILURE", CStr(ErrorCode.NotReady)).OuterXml
        Dim xBooks As New dbPacket("Packet")
        For Each oAccount As IDevice In New AccountManagement("IDeviceContacts")
            xBooks("AddressBooks", True).Append(New dbPacket("AddressBook", "Id=" & oAccount.Id & ",Name=" & oAccount.GetProperty("Name")))
        Next
        Return New dbResult("SUCCESS", xBooks).OuterXml

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.GetAddressBooks")
        Resume Next
    End Function

    ''' <summary>
    ''' Searches the contact accounts; an address book id keeps only that account's contacts.
    ''' </summary>
    Public Function Search(ByVal sAddressBookId As String, ByVal xFilter As String) As String
        On Error GoTo [Catch]

        Dim rResult As dbResult = m_Device.Search("Contact", UCDatabase.StringToPacket(xFilter))
        Dim xEntities As dbPacket
        Dim i As Integer
        If rResult.Success AndAlso Len(sAddressBookId) > 0 Then
            xEntities = rResult.Packet("Entities")
            For i = xEntities.Count To 1 Step -1
                If xEntities(i).Value("DeviceId") <> sAddressBookId Then xEntities.Remove(xEntities(i))
            Next
        End If
        Return rResult.OuterXml

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.Search")
        Resume Next
    End Function

    ''' <summary>
    ''' The contact's photo, iType pixels high, as base64 PNG; "" when there is none.
    ''' </summary>
    Public Function GetPicture(ByVal iType As Integer, ByVal sId As String) As String
        On Error GoTo [Catch]

        Dim oPicture As Image = m_Device.GetPicture("Photo." & iType, sId)
        Dim oStream As New MemoryStream
        If oPicture Is Nothing Then Return ""
        oPicture.Save(oStream, ImageFormat.Png)
        Return Convert.ToBase64String(oStream.ToArray)

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.GetPicture")
        Resume Next
    End Function

    Public Function GetActions(ByVal sContactId As String) As String
        On Error GoTo [Catch]

        Dim xActions As dbPacket = m_Device.GetActions(New dbPacket("Contact", "Id=" & sContactId), "Contact")
        If Not xActions.Valid Then Return New dbResult("FAILURE", CStr(ErrorCode.Failure)).OuterXml
        Return New dbResult("SUCCESS", xActions).OuterXml

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.GetActions")
        Resume Next
    End Function

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xOptionalValues As String) As String
        On Error GoTo [Catch]

        Return m_Device.DoAction(sAction, sContactId, UCDatabase.StringToPacket(xOptionalValues)).OuterXml

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.DoAction")
        Resume Next
    End Function

    ''' <summary>
    ''' The device's configuration screen. What it returns on OK becomes the service's
    ''' configuration: the accounts are set up from it and loaded. Cancel hands back the
    ''' configuration it was given, and nothing changes.
    ''' </summary>
    Public Function Configure(ByVal sCaption As String) As String
        On Error GoTo [Catch]

        Dim xConfig As dbPacket = m_Device.GetProperty("Configuration")
        Dim rResult As dbResult = m_Device.Configure(xConfig)
        If rResult.Packet IsNot xConfig Then
            m_Device.Initialize(rResult.Packet)
            m_Device.Load()
        End If
        Return rResult.OuterXml

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.Configure")
        Resume Next
    End Function

    ''' <summary>
    ''' A plain address book screen: the contacts that match the filter, until it is closed.
    ''' </summary>
    Public Function AddressBook(ByVal sCaption As String, ByVal xFilter As String) As String
        On Error GoTo [Catch]

        Dim rResult As dbResult = m_Device.Search("Contact", UCDatabase.StringToPacket(xFilter))
        Dim frm As New Form
        Dim lstContacts As New ListBox
        frm.Text = sCaption
        lstContacts.Dock = DockStyle.Fill
        If rResult.Success Then
            For Each xContact As dbPacket In rResult.Entities
                lstContacts.Items.Add(xContact.Value("DisplayName"))
            Next
        End If
        frm.Controls.Add(lstContacts)
        frm.ShowDialog()
        frm.Dispose()
        Return New dbResult("SUCCESS").OuterXml

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.AddressBook")
        Resume Next
    End Function

    ''' <summary>
    ''' The host's own state, handed to the accounts as UserState, DndState and MessageState.
    ''' </summary>
    Public Function SetState(ByVal bOnCall As Integer, ByVal bDnd As Integer, ByVal bVM As Integer) As String
        On Error GoTo [Catch]

        m_Device.SetProperty("UserState", IIf(bOnCall <> 0, "ONTHEPHONE", "ONLINE"))
        m_Device.SetProperty("DndState", IIf(bDnd <> 0, "ON", "OFF"))
        m_Device.SetProperty("MessageState", IIf(bVM <> 0, "ON", "OFF"))
        Return New dbResult("SUCCESS").OuterXml

        Exit Function
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.SetState")
        Resume Next
    End Function

    ''' <summary>
    ''' Ends the service once this call has returned.
    ''' </summary>
    Public Sub Quit()
        ThreadPool.QueueUserWorkItem(AddressOf QuitLater)
    End Sub

    Private Shared Sub QuitLater(ByVal state As Object)
        On Error GoTo [Catch]

        Thread.Sleep(500)
        m_Device.Unload()
        Environment.Exit(0)

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & "  @  Connect.Quit")
        Resume Next
    End Sub

End Class
