' Runs a separate Connect.exe process and talks to it through .NET remoting over IPC, passing its
' address-book, search, picture, action and state calls on to a caller that works with raw
' pointers. ConnectAsync queues ConnectAsync2 on the thread pool. ConnectAsync2 starts the
' process, polls until the remote Contacts object answers, and then queues KeepAlive to relay the
' process's events. SetCallback should run before the asynchronous calls, because their results
' arrive only through the stored callback, tagged with the reference number the starting call
' returned. The callback, the reference counter and the named event are Shared, so every instance
' of the class uses the same ones.
Option Explicit On

Imports System
Imports System.Text
Imports System.Threading
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Drawing

Public Class Contacts

    ''' <summary>
    ''' Returns 0 on success, and on success writes the first product code related to the given
    ''' upgrade code into the buffer. ConnectAsync2 uses that code as the Uninstall registry subkey
    ''' when it looks up the install folder.
    ''' </summary>
    Public Declare Function MsiEnumRelatedProducts Lib "msi.dll" Alias "MsiEnumRelatedProductsA" _
                                                           (ByVal StrUpgradeCode As String, _
                                                            ByVal dwReserved As Integer, _
                                                            ByVal iProductIndex As Integer, _
                                                            ByVal lpProductCode As StringBuilder) As UInt32
    ''' <summary>
    ''' Named, manual-reset event whose name is "T-" plus the session id. It is created unsignaled
    ''' in ConnectAsync2 and closed in Disconnect, but never set back to Nothing.
    ''' </summary>
    Public Shared gwtEvent As EventWaitHandle
    Private m_Process As System.Diagnostics.Process = Nothing
    ''' <summary>
    ''' Remote proxy for the Contacts object in the child process. Every synchronous method returns
    ''' -2 while it is Nothing.
    ''' </summary>
    Private WithEvents m_Contacts As Connect.Contacts = Nothing
    ''' <summary>
    ''' Session key in the form "id:ref", written only after a successful connect. KeepAlive keeps
    ''' looping only while its own key still equals this value.
    ''' </summary>
    Private gId As String = ""
    ''' <summary>
    ''' Callback that receives every asynchronous result and event as (event type, reference, XML).
    ''' </summary>
    Public Shared gEventProc As Connect.Contacts.Callback_Delegate = Nothing
    ''' <summary>
    ''' Shared counter that numbers asynchronous requests. For example, ConnectAsync followed by
    ''' SearchAsync returns 1 and then 2, and the callback reports each result under that number.
    ''' </summary>
    Private Shared iAsyncRef As Integer = 0

#Region "Front Methods"

    ''' <summary>
    ''' Returns at once with the new reference number. The Login event for it arrives later, through
    ''' the callback, from ConnectAsync2.
    ''' </summary>
    Public Function ConnectAsync(ByVal sCountryCode As String, _
                                 ByVal sLanguage As String, _
                                 ByVal sSerial As String) As Integer

        On Error GoTo ERROR_LABEL

        Common.DiagnosticsOutput(">::ConnectAsync", "", "", "")

        iAsyncRef += 1

        ThreadPool.QueueUserWorkItem(AddressOf ConnectAsync2, New Object() {iAsyncRef, sCountryCode, sLanguage, sSerial})
        Return iAsyncRef

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.ConnectAsync")
        Return Connect.Contacts.ErrorCode.Failure
    End Function

    ''' <summary>
    ''' The state array holds, in order, the reference number, the country code, the language and
    ''' the serial. Errors are logged and execution resumes at the next statement, so the method
    ''' always tries to reach the callback at the end.
    ''' </summary>
    Public Sub ConnectAsync2(ByVal state As Object)

        On Error GoTo ERROR_LABEL

        Dim iAsyncRef As Integer = state(0)
        Dim sCountryCode As String = state(1)
        Dim sLanguage As String = state(2)
        Dim sSerial As String = state(3)
        Dim sLocationPath As String
        Dim xEvent As String = "<Event><Result>Success</Result></Event>"
        Dim xRes As ElviTor.dbResult = Nothing

        Common.DiagnosticsOutput(">::ConnectAsync2", "", "", "")

        ' Tears down any earlier session first. Disconnect leaves gwtEvent closed but not Nothing,
        ' so any reconnect on this path calls Disconnect again, and Disconnect ignores its own
        ' errors.
        If m_Process IsNot Nothing OrElse gwtEvent IsNot Nothing Then _
            Disconnect()

        ' A Static local in an instance method is computed once per instance, so every connect
        ' made from this object reuses the same id. That id names the IPC endpoint, the T- and S-
        ' events and the child's -id argument.
        Static sId As String = Common.GetGuid(False)

        '**Enable remoting Channel
        Dim ipcChannel As IpcChannel

        ' The activated client type can be registered only once per application domain, so the
        ' channel and URL are set up only on the first connect. Later connects reuse the "C-"
        ' endpoint built from the same id.
        If System.Runtime.Remoting.RemotingConfiguration.IsRemotelyActivatedClientType(GetType(Connect.Contacts)) Is Nothing Then
            ipcChannel = New IpcChannel()
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(ipcChannel, True)
            System.Runtime.Remoting.RemotingConfiguration.RegisterActivatedClientType(GetType(Connect.Contacts), "ipc://C-" & sId)
        End If

        Dim sb As New System.Text.StringBuilder(39)  '39 is the known buffersize needed. 

        sLocationPath = ""
        ' If the product lookup fails, the path stays empty. If the registry value is missing, the
        ' application's own folder plus "\" is used. Either way the path must end in a separator,
        ' because "Connect.exe" is appended directly.
        If MsiEnumRelatedProducts("{ACBE7CF9-1D7E-45AE-8D55-920B44C34D27}", _
                                  0, 0, sb) = 0 Then _
            sLocationPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & _
                                                           sb.ToString, "InstallLocation", My.Application.Info.DirectoryPath & "\")

        ' Passing the name makes this a system-wide event that another process can open under the
        ' same name.
        gwtEvent = New EventWaitHandle(False, EventResetMode.ManualReset, "T-" & sId)

        ' Command is this process's own command line and is passed on to the child unchanged. When
        ' it contains -DeviceSource (case-insensitive), the executable is started from a fixed
        ' build path instead of the installed location.
        If InStr(Command, "-DeviceSource", CompareMethod.Text) > 0 Then
            m_Process = System.Diagnostics.Process.Start("C:\Source\Suite.30\Connect\bin\debug\Connect.exe", _
                                                         "-id=" & sId & " -nosplash -Country=" & sCountryCode & " -language=" & _
                                                         sLanguage & " -serial=" & sSerial & " " & Command)
        Else
            m_Process = System.Diagnostics.Process.Start(sLocationPath & "Connect.exe", _
                                                         "-id=" & sId & " -nosplash -Country=" & sCountryCode & " -language=" & _
                                                         sLanguage & " -serial=" & sSerial & " " & Command)
        End If

        If m_Process Is Nothing Then
            xEvent = "<Event><Result>Failure</Result><ErrorCode>" & CStr(Connect.Contacts.ErrorCode.Failure) & "</ErrorCode></Event>"
            GoTo COMPLETE
        End If

        ' Gives the child a fixed 5 seconds, then up to 4 more for it to become idle, before the
        ' first remoting attempt.
        Thread.Sleep(5000)
        m_Process.WaitForInputIdle(4000)

        ' Makes up to 60 attempts, one second apart, to create the remote object and get a
        ' parsable reply from GetEvent. The loop ends at the first reply that parses.
        For i As Integer = 1 To 60
            ' A failed call skipped by Resume Next leaves the earlier value in place. Resetting
            ' here stops an old result from counting as success. Xml2Res itself never returns
            ' Nothing.
            xRes = Nothing
            On Error Resume Next
            m_Contacts = New Connect.Contacts
            On Error GoTo ERROR_LABEL
            If m_Contacts IsNot Nothing Then
                On Error Resume Next
                xRes = Xml2Res(m_Contacts.GetEvent())
                On Error GoTo ERROR_LABEL
                If xRes IsNot Nothing Then _
                    Exit For
            End If
            Thread.Sleep(1000)
        Next


        ' Makes at most two address-book requests. It waits 4 seconds and retries only when the
        ' child reports NotReady. Any other reply, including another error code, ends the loop.
        For i As Integer = 1 To 2
            xRes = Nothing
            xRes = Xml2Res(m_Contacts.GetAddressBooks())
            If xRes IsNot Nothing AndAlso xRes("ErrorCode") <> CStr(Connect.Contacts.ErrorCode.NotReady) Then _
                Exit For
            Thread.Sleep(4000)
        Next


        ' -1 in the Login event means the process did not start; -2 means no address-book reply,
        ' or a failure in its place.
        If xRes Is Nothing OrElse Not xRes.Success Then
            xEvent = "<Event><Result>Failure</Result><ErrorCode>" & CStr(-2) & "</ErrorCode></Event>"
            GoTo COMPLETE
        End If

        ' Set only after a successful connect, new for each one, since sId stays the same; KeepAlive
        ' runs only while its id equals this value.
        gId = sId & ":" & iAsyncRef

        ' KeepAlive receives its own copy of the key, so the next successful connect makes it
        ' stop.
        ThreadPool.QueueUserWorkItem(AddressOf KeepAlive, gId)

COMPLETE:

        ' Without a registered callback, the Login result, success or failure, is dropped.
        If gEventProc Is Nothing Then _
            Exit Sub

        gEventProc.DynamicInvoke(Connect.Contacts.EventType.Login, iAsyncRef, xEvent)

        Exit Sub

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.ConnectAsync2")
        Resume Next
    End Sub

    ''' <summary>
    ''' Relays the child's events to the callback until gId changes or a poll fails. The state
    ''' argument is the "id:ref" key set by ConnectAsync2. The two labels sit before NoErr and are
    ''' reached only through On Error.
    ''' </summary>
    Public Sub KeepAlive(ByVal state As Object)
        Dim xRes As ElviTor.dbResult, iEvent As Integer
        Dim wtEvent As EventWaitHandle
        Dim sId As String

        On Error GoTo ERROR_LABEL
        GoTo NoErr

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.KeepAlive")
        Resume Next

IGNORE_ERROR:
        Resume Next

NoErr:
        sId = CStr(state)

        ' The "S-" event is opened here, but this class never creates it. If the event does not
        ' exist, OpenExisting raises an error, the handler resumes with wtEvent still Nothing, and
        ' the method exits.
        wtEvent = EventWaitHandle.OpenExisting("S-" & Split(sId, ":")(0))
        If wtEvent Is Nothing Then _
            Exit Sub

        GoTo LOOP_CHECK

LOOP_START:
        ' Waits until the event is signaled or 10 seconds pass, whichever comes first. Either way,
        ' one poll follows.
        wtEvent.WaitOne(10000)

        ' Errors from the remote call are ignored silently. The failed assignment leaves xRes as
        ' Nothing, which is treated as losing the child.
        On Error GoTo IGNORE_ERROR
        xRes = Nothing
        If m_Contacts IsNot Nothing Then
            xRes = Xml2Res(m_Contacts.GetEvent())
        End If

        On Error GoTo ERROR_LABEL

        ' This also covers m_Contacts being cleared by Disconnect. The host gets one Disconnect
        ' event, and then the handle is closed.
        If xRes Is Nothing Then
            gEventProc.DynamicInvoke(Connect.Contacts.EventType.Disconnect, 0, "<Event></Event>")

            GoTo COMPLETE
        End If

        If xRes.Success Then
            ' Reads the event number before the Result and Event fields are blanked. The callback
            ' then receives only the packet under Event, with reference 0.
            iEvent = CInt(xRes("Event", 0))
            xRes.Packet("Result") = ""
            xRes.Packet("Event") = ""
            Dim xPkt As ElviTor.dbPacket = xRes.Packet.Clone("Event")
            '**Send message
            gEventProc.DynamicInvoke(iEvent, 0, xPkt.OuterXml)
        End If

' The check runs before the first wait as well, so a key already replaced by a newer connect makes
' the method return at once.
LOOP_CHECK:
        If sId = gId Then _
            GoTo LOOP_START

COMPLETE:
        wtEvent.Close()

    End Sub

    ''' <summary>
    ''' Every step ignores its own errors, so this can be called when nothing is connected, and it
    ''' always returns 0.
    ''' </summary>
    Public Function Disconnect() As Integer

        On Error Resume Next

        Common.DiagnosticsOutput(">::Disconnect", "", "", "")


        If m_Contacts IsNot Nothing Then
            m_Contacts.Quit()
            m_Contacts = Nothing
            ' Pauses 1.5 seconds after asking the child to quit, before it is forcibly killed
            ' below.
            Thread.Sleep(1500)
        End If


        If m_Process IsNot Nothing Then
            m_Process.Kill()
            m_Process = Nothing
        End If

        ' If gwtEvent was never created, this call raises an error that Resume Next ignores.
        gwtEvent.Close()
        Return 0

    End Function
#End Region

#Region "Config/View Methods"
    ''' <summary>
    ''' Returns -2 when not connected, and otherwise OK or Failure. A reply that is missing or does
    ''' not parse counts as Failure.
    ''' </summary>
    Public Function Configure(ByVal sCaption As String) As Integer

        On Error GoTo ERROR_LABEL

        If m_Contacts Is Nothing Then _
            Return -2

        Dim xRes As ElviTor.dbResult = Xml2Res(m_Contacts.Configure(sCaption))

        If xRes IsNot Nothing AndAlso xRes.Success Then _
            Return Connect.Contacts.ErrorCode.OK

        Return Connect.Contacts.ErrorCode.Failure


ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.Configure")
        Resume Next
    End Function

    ''' <summary>
    ''' A failed reply returns the child's own ErrorCode, with Failure as the default when that
    ''' field is absent.
    ''' </summary>
    Public Function AddressBook(ByVal sCaption As String, ByVal xFilter As String) As Integer

        On Error GoTo ERROR_LABEL

        If m_Contacts Is Nothing Then _
            Return -2

        Dim xRes As ElviTor.dbResult = Xml2Res(m_Contacts.AddressBook(sCaption, xFilter))

        If xRes Is Nothing Then
            Return CInt(Connect.Contacts.ErrorCode.Failure)
        ElseIf xRes.Success = False Then
            Return CInt(xRes("ErrorCode", Connect.Contacts.ErrorCode.Failure))
        End If

        Return CInt(Connect.Contacts.ErrorCode.OK)

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.AddressBook")
        Resume Next

    End Function

    ''' <summary>
    ''' Builds a delegate of type T over the same target and method as src. The final True makes a
    ''' binding mismatch raise an error instead of returning Nothing.
    ''' </summary>
    Private Shared Function CastDelegate(Of T As Class) _
                            (ByVal src As [Delegate]) As T
        Return DirectCast(CObj([Delegate].CreateDelegate(GetType(T), src.Target, src.Method, True)), T)
    End Function
#End Region

#Region "Search/Display Methods"
    ''' <summary>
    ''' pEvent is an unmanaged function pointer. Long is 64-bit in VB.NET, so it holds pointers on
    ''' both 32-bit and 64-bit hosts.
    ''' </summary>
    Public Function SetCallback(ByVal pEvent As Long) As Integer

        On Error GoTo ERROR_LABEL

        On Error Resume Next
        gEventProc = CType(System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(New IntPtr(pEvent), _
                                                                                                GetType(Connect.Contacts.Callback_Delegate)), Connect.Contacts.Callback_Delegate)
        On Error GoTo ERROR_LABEL
        ' Errors from the first conversion are suppressed. If it did not set gEventProc, the
        ' conversion is repeated with errors reported, and a failure there returns Failure.
        If gEventProc Is Nothing Then
            Dim obj As [Delegate] = System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(New IntPtr(pEvent), _
                                                                                                         GetType(Connect.Contacts.Callback_Delegate))
            gEventProc = CastDelegate(Of Connect.Contacts.Callback_Delegate)(obj)
        End If

        Return Connect.Contacts.ErrorCode.OK

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.SetCallback")
        Return Connect.Contacts.ErrorCode.Failure

    End Function

    ''' <summary>
    ''' pResult is a caller-owned UTF-16 buffer. Its capacity is taken as the length of the
    ''' null-terminated text already in it, so the caller must fill it with non-null characters
    ''' first.
    ''' </summary>
    Public Function GetAddressBooks(ByVal pResult As Long) As Integer

        On Error GoTo ERROR_LABEL
        Dim sResult As String = System.Runtime.InteropServices.Marshal.PtrToStringUni(New IntPtr(pResult))

        If m_Contacts Is Nothing Then _
            Return -2

        Dim xRes As ElviTor.dbResult = Xml2Res(m_Contacts.GetAddressBooks())

        If xRes Is Nothing Then
            Return CInt(Connect.Contacts.ErrorCode.Failure)
        ElseIf xRes.Success = False Then
            Return CInt(xRes("ErrorCode", Connect.Contacts.ErrorCode.Failure))
        End If

        Dim xResult As String = xRes.OuterXml
        ' For example, with a buffer pre-filled with 1000 spaces, a 1200-character reply returns
        ' InvalidArgument. An 800-character reply is copied and 800 is returned, while characters
        ' 800 to 999 keep their spaces.
        If Len(xResult) > Len(sResult) Then
            Return Connect.Contacts.ErrorCode.InvalidArgument
        End If

        ' Copies only the characters, with no terminator, so the caller must use the returned
        ' length.
        System.Runtime.InteropServices.Marshal.Copy(xResult.ToCharArray, 0, New IntPtr(pResult), Len(xResult))

        Return Len(xResult)

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.GetAddressBooks")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns -2 at once when not connected. Otherwise it returns the reference number under which
    ''' the Search event will arrive.
    ''' </summary>
    Public Function SearchAsync(ByVal sAddressBookId As String, _
                                ByVal xFilter As String) As Integer


        On Error GoTo ERROR_LABEL

        If m_Contacts Is Nothing Then _
            Return -2

        iAsyncRef += 1

        ThreadPool.QueueUserWorkItem(AddressOf SearchAsync2, New Object() {iAsyncRef, sAddressBookId, xFilter})
        Return iAsyncRef
ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.SearchAsync")
        Resume Next

    End Function

    ''' <summary>
    ''' Runs on a pool thread with the reference number, address-book id and filter. It reads
    ''' m_Contacts again, so a Disconnect in between makes the call fail.
    ''' </summary>
    Public Sub SearchAsync2(ByVal state As Object)

        On Error GoTo ERROR_LABEL

        Dim iAsyncRef As Integer = state(0)
        Dim sAddressBookId As String = state(1)
        Dim xFilter As String = state(2)

        Dim xRes As ElviTor.dbResult = Xml2Res(m_Contacts.Search(sAddressBookId, xFilter))

        If gEventProc IsNot Nothing Then
            ' A missing or unparsable reply is replaced by a Failure result, so the callback still
            ' receives one Search event for each request.
            If xRes Is Nothing Then _
                xRes = New ElviTor.dbResult("FAILURE", CStr(Connect.Contacts.ErrorCode.Failure))

            gEventProc.DynamicInvoke(Connect.Contacts.EventType.Search, iAsyncRef, xRes.OuterXml)
        End If

        Exit Sub

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.SearchAsync2")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns a GDI bitmap handle as a Long, OK when the child sends no picture, or -2 when not
    ''' connected. A caller cannot tell these codes apart from handle values by type alone.
    ''' </summary>
    Public Function GetPicture(ByVal iType As Integer, ByVal sId As String) As Long
        Dim sResult As String
        On Error GoTo ERROR_LABEL

        If m_Contacts Is Nothing Then _
            Return -2

        sResult = m_Contacts.GetPicture(iType, sId)

        If Len(sResult) = 0 Then
            Return Connect.Contacts.ErrorCode.OK
        Else
            ' The child sends the image as Base64 text. Copying it into a new Bitmap gives an
            ' image that does not depend on the stream it was decoded from.
            Dim imageBytes() As Byte = Convert.FromBase64String(sResult)
            Dim img As Image = Image.FromStream(New System.IO.MemoryStream(imageBytes))

            Dim imgBitmap As New Bitmap(img)

            If imgBitmap Is Nothing Then
                Return Connect.Contacts.ErrorCode.Failure
            Else
                ' GetHbitmap creates a new GDI bitmap; the caller owns the handle and must delete
                ' it. The images it was made from are released here.
                Dim hBitmap As Long = CLng(imgBitmap.GetHbitmap)
                imgBitmap.Dispose()
                img.Dispose()
                Return hBitmap
            End If
        End If

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.GetPicture")
        Resume Next
    End Function
#End Region

#Region "Action Methods"
    ''' <summary>
    ''' Uses the same caller-buffer rule as GetAddressBooks: capacity is the length of the text
    ''' already in the buffer, and the return value is the number of characters copied.
    ''' </summary>
    Public Function GetActions(ByVal sContactId As String, ByVal pResult As Long) As Integer
        Dim sResult As String
        On Error GoTo ERROR_LABEL

        sResult = System.Runtime.InteropServices.Marshal.PtrToStringUni(New IntPtr(pResult))

        If m_Contacts Is Nothing Then _
            Return -2

        Dim xRes As ElviTor.dbResult = Xml2Res(m_Contacts.GetActions(sContactId))

        If xRes Is Nothing Then
            Return CInt(Connect.Contacts.ErrorCode.Failure)
        ElseIf xRes.Success = False Then
            Return CInt(xRes("ErrorCode", Connect.Contacts.ErrorCode.Failure))
        End If

        Dim xResult As String = xRes.OuterXml
        If Len(xResult) > Len(sResult) Then
            Return Connect.Contacts.ErrorCode.InvalidArgument
        End If

        System.Runtime.InteropServices.Marshal.Copy(xResult.ToCharArray, 0, New IntPtr(pResult), Len(xResult))

        Return Len(xResult)

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.GetActions")
        Resume Next
    End Function


    ''' <summary>
    ''' Returns -2 when not connected. Otherwise it returns the reference number under which the
    ''' ActionStatus event will arrive.
    ''' </summary>
    Public Function DoActionAsync(ByVal sAction As String, _
                                  ByVal sContactId As String, _
                                  ByVal xOptionalValues As String) As Integer


        On Error GoTo ERROR_LABEL

        If m_Contacts Is Nothing Then _
            Return -2

        iAsyncRef += 1

        ThreadPool.QueueUserWorkItem(AddressOf DoActionAsync2, New Object() {iAsyncRef, sAction, sContactId, xOptionalValues})
        Return iAsyncRef
ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.DoActionAsync")
        Resume Next
    End Function

    ''' <summary>
    ''' The state array holds the reference number, action, contact id and optional values. A
    ''' missing reply is reported to the callback as a Failure result.
    ''' </summary>
    Public Sub DoActionAsync2(ByVal state As Object)

        On Error GoTo ERROR_LABEL

        Dim iAsyncRef As Integer = state(0)
        Dim sAction As String = state(1)
        Dim sContactId As String = state(2)
        Dim xOptionalValues As String = state(3)

        Dim xRes As ElviTor.dbResult = Xml2Res(m_Contacts.DoAction(sAction, sContactId, xOptionalValues))

        If gEventProc IsNot Nothing Then
            If xRes Is Nothing Then _
                xRes = New ElviTor.dbResult("FAILURE", CStr(Connect.Contacts.ErrorCode.Failure))

            gEventProc.DynamicInvoke(Connect.Contacts.EventType.ActionStatus, iAsyncRef, xRes.OuterXml)
        End If
        Exit Sub

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.DoActionAsync2")
        Resume Next
    End Sub

    ''' <summary>
    ''' The three Integer flags are passed to the child unchanged. A failed reply returns its
    ''' ErrorCode, or Failure when that field is absent.
    ''' </summary>
    Function SetState(ByVal bOnCall As Integer, ByVal bDnd As Integer, ByVal bVM As Integer) As Integer
        On Error GoTo ERROR_LABEL

        If m_Contacts Is Nothing Then _
            Return -2

        Dim xRes As ElviTor.dbResult = Xml2Res(m_Contacts.SetState(bOnCall, bDnd, bVM))

        If xRes Is Nothing Then
            Return CInt(Connect.Contacts.ErrorCode.Failure)
        ElseIf xRes.Success = False Then
            Return CInt(xRes("ErrorCode", Connect.Contacts.ErrorCode.Failure))
        End If

        Return CInt(Connect.Contacts.ErrorCode.OK)

ERROR_LABEL:
        Common.DealError(Err.Description & " @ ContactsLib.SetState")
        Resume Next
    End Function
#End Region

#Region "Event Monitoring"

    ''' <summary>
    ''' Always returns a new object or raises an error. Callers see Nothing only when an error was
    ''' skipped and the assignment never happened.
    ''' </summary>
    Public Function Xml2Res(ByVal sXml As String) As ElviTor.dbResult
        Return New ElviTor.dbResult(ElviTor.UCDatabase.StringToPacket(sXml))
    End Function

#End Region


End Class
