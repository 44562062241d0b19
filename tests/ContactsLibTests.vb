Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices

''' <summary>
''' The library as a host uses it, connected once to the contacts service it starts. Only one
''' connection is possible per process, since the service's URL is registered once.
''' </summary>
Public Class ContactsService
    Implements IDisposable

    ''' <summary>
    ''' Signature the native library calls back with: an event type, the async reference it answers,
    ''' and the reply XML marshalled as a wide string.
    ''' </summary>
    Public Delegate Sub Callback(ByVal iEvent As Integer, ByVal iRef As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal sXml As String)

    Public ReadOnly Contacts As New ContactsLib.Contacts
    Public ReadOnly Heard As New ConcurrentQueue(Of String)
    Public ReadOnly SetCallbackResult As Integer
    Public LoginRef As Integer
    ''' <summary>
    ''' The delegate is held in a field so it stays reachable as long as the fixture does; the
    ''' native side keeps only the raw pointer from GetFunctionPointerForDelegate. Each callback is
    ''' queued as "event ref xml", the form that Connect and Reply search by prefix.
    ''' </summary>
    Private ReadOnly m_Callback As Callback = Sub(iEvent, iRef, sXml) Heard.Enqueue(iEvent & " " & iRef & " " & sXml)

    Public Sub New()
        ' The callback is registered before connecting, so the reply to ConnectAsync cannot arrive
        ' unheard.
        SetCallbackResult = Contacts.SetCallback(Marshal.GetFunctionPointerForDelegate(m_Callback).ToInt64)
        Connect()
    End Sub

    Public Sub Connect()
        LoginRef = Contacts.ConnectAsync("44", "EnglishUK", "TEST-SERIAL")
        ' Waits for a type-1 event that carries this login reference, allowing 120 where Reply
        ' allows 30.
        WaitFor(Function() Heard.Any(Function(x) x.StartsWith("1 " & LoginRef & " ")), 120)
    End Sub

    ''' <summary>
    ''' The callback of one type for one async reference, once it has come.
    ''' </summary>
    Public Function Reply(ByVal iEvent As Integer, ByVal iRef As Integer) As String
        ' The trailing space keeps reference 1 from matching reference 12. For event 3 with
        ' reference 7, the prefix is "3 7 ", four characters long.
        Dim sPrefix As String = iEvent & " " & iRef & " "
        WaitFor(Function() Heard.Any(Function(x) x.StartsWith(sPrefix)), 30)
        ' Mid starts after the prefix, at character 5 in the example, so only the XML is returned.
        ' Heard is never drained, so the oldest matching entry is the one read.
        Return Mid(Heard.FirstOrDefault(Function(x) x.StartsWith(sPrefix)), Len(sPrefix) + 1)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Contacts.Disconnect()
    End Sub
End Class

''' <summary>
''' xUnit builds one ContactsService for every test in this class and disposes it afterwards, so all
''' the tests share one connection.
''' </summary>
Public Class ContactsLibTests
    Implements IClassFixture(Of ContactsService)
    Private ReadOnly m_Service As ContactsService

    Public Sub New(ByVal oService As ContactsService)
        m_Service = oService
    End Sub

    Private Function Buffer(ByVal iChars As Integer) As IntPtr
        ' The result is unmanaged memory holding iChars spaces and a terminating null, and it must
        ' be freed with FreeHGlobal.
        Return Marshal.StringToHGlobalUni(New String(" "c, iChars))
    End Function

    <Fact>
    Public Sub ConnectStartsTheServiceAndLogsInThroughTheNativeCallback()
        Assert.Equal(0, m_Service.SetCallbackResult)
        Assert.Equal("<Event><Result>Success</Result></Event>", m_Service.Reply(1, m_Service.LoginRef))
    End Sub

    <Fact>
    Public Sub AddressBooksAndActionsAreCopiedIntoTheCallersBuffer()
        Dim pBuffer As IntPtr = Buffer(4096)
        ' The return value is the count of characters written, so exactly that many are read back.
        Dim iLength As Integer = m_Service.Contacts.GetAddressBooks(pBuffer.ToInt64)
        Dim xBooks As dbPacket = UCDatabase.StringToPacket(Marshal.PtrToStringUni(pBuffer, iLength))
        Assert.Equal({"PhoneA", "PhoneB", "Directory"}, xBooks.SubPacket("AddressBooks").SubPackets.Cast(Of dbPacket).Select(Function(x) x.Id).ToArray)
        ' A buffer too small for the reply is refused and left as it was.
        Dim pSmall As IntPtr = Buffer(16)
        Assert.Equal(CInt(Connect.Contacts.ErrorCode.InvalidArgument), m_Service.Contacts.GetAddressBooks(pSmall.ToInt64))
        ' Reading without a length stops at the terminating null, so getting back 16 spaces shows
        ' nothing was written.
        Assert.Equal(New String(" "c, 16), Marshal.PtrToStringUni(pSmall))
        iLength = m_Service.Contacts.GetActions("Directory:d3", pBuffer.ToInt64)
        Assert.Contains("<Destination>07700 900003</Destination>", Marshal.PtrToStringUni(pBuffer, iLength))
        Assert.Equal(CInt(Connect.Contacts.ErrorCode.Failure), m_Service.Contacts.GetActions("Nowhere:1", pBuffer.ToInt64))
        Marshal.FreeHGlobal(pBuffer)
        Marshal.FreeHGlobal(pSmall)
    End Sub

    <Fact>
    Public Sub SearchAndActionsAnswerThroughTheCallback()
        ' An empty book name searches every book. The answer comes as event type 3 under the
        ' returned reference.
        Dim iSearch As Integer = m_Service.Contacts.SearchAsync("", "<Filter><Who>dan</Who></Filter>")
        Dim xFound As dbPacket = UCDatabase.StringToPacket(m_Service.Reply(3, iSearch))
        Assert.Equal("Directory:d3", xFound.Value("Entities\#1\Id"))
        ' An address book keeps only its own contacts.
        Dim iOwn As Integer = m_Service.Contacts.SearchAsync("PhoneA", "<Filter><Who>dan</Who></Filter>")
        Assert.Equal(0, UCDatabase.StringToPacket(m_Service.Reply(3, iOwn)).SubPacket("Entities").Count)
        Dim iAction As Integer = m_Service.Contacts.DoActionAsync("ShowContact", "Directory:d3", "")
        Assert.Contains("<Name>Dan Dobbs</Name>", m_Service.Reply(4, iAction))
        ' An unknown action is still accepted with a reference, and its error comes back inside
        ' the event-4 XML.
        Dim iUnknown As Integer = m_Service.Contacts.DoActionAsync("Fly", "Directory:d3", "")
        Assert.Contains("<ErrorCode>UNKNOWNCOMMAND</ErrorCode>", m_Service.Reply(4, iUnknown))
    End Sub

    <Fact>
    Public Sub StateAndPictures()
        Assert.Equal(0, m_Service.Contacts.SetState(1, 1, 0))
        Dim hPhoto As Long = m_Service.Contacts.GetPicture(48, "Directory:d1")
        Assert.NotEqual(0L, hPhoto)
        ' The handle is a GDI bitmap whose height matches the requested size of 48.
        Assert.Equal(48, Drawing.Image.FromHbitmap(New IntPtr(hPhoto)).Height)
        ' A contact without a photo gives no handle.
        Assert.Equal(0L, m_Service.Contacts.GetPicture(48, "Directory:d2"))
    End Sub

    <Fact>
    Public Sub DisconnectLeavesNothingToCallUntilConnectedAgain()
        ' After Disconnect, each entry point below returns -2, including the Long from GetPicture.
        Assert.Equal(0, m_Service.Contacts.Disconnect())
        Assert.Equal(-2, m_Service.Contacts.GetAddressBooks(Buffer(16).ToInt64))
        Assert.Equal(-2, m_Service.Contacts.SearchAsync("", "<Filter/>"))
        Assert.Equal(-2, m_Service.Contacts.Configure("Contacts"))
        Assert.Equal(-2, m_Service.Contacts.AddressBook("Contacts", "<Filter/>"))
        Assert.Equal(-2L, m_Service.Contacts.GetPicture(48, "Directory:d1"))
        ' Reconnecting keeps the shared fixture usable for any tests that run after this one.
        m_Service.Connect()
        Assert.True(m_Service.Contacts.GetAddressBooks(Buffer(4096).ToInt64) > 0)
    End Sub
End Class
