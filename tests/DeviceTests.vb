Imports System.IO
Imports System.IO.Compression

Public Class DeviceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes each test class instance after its test, so every test ends with the device's
    ''' calls hung up and the next one starts with no connections.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        HangupAll()
    End Sub

    <Fact>
    Public Sub AccountsAreAddedLookedUpFilteredAndReplaced()
        ' Dev() runs the shared one-time setup (translation, Initialize, Load) under a lock.
        ' Calling it first keeps this test independent of which test ran before.
        Dev()
        Dim oAll As New AccountManagement
        Assert.Equal(3, oAll.Count)
        ' Lookup by id ignores case, and an integer index is zero-based in configured order, so 1
        ' is the second account, PhoneB.
        Assert.Equal("PhoneB", oAll("phoneb").Id)
        Assert.Equal("PhoneB", oAll(1).Id)
        Assert.Equal({"PhoneA", "PhoneB", "Directory"}, oAll.Cast(Of IDevice).Select(Function(x) x.Id).ToArray)
        Assert.Equal("Telephone handset", oAll.InstalledAccounts.Value("Account1\Name"))
        Assert.True(IsInterface(oAll("PhoneA"), "IDEVICEPEERS"))
        Assert.False(IsInterface(oAll("PhoneA"), "IDEVICESOCIAL"))
        ' The global lookup accepts an id with a leading "!" and ignores what follows a colon, as
        ' in "PhoneA:123".
        Assert.Equal("Directory", AccountManagementGlobal.GetDevice("!directory").Id)
        Assert.Equal("PhoneA", AccountManagementGlobal.GetDevice("PhoneA:123").Id)
        ' A connection is matched by its AccountId exactly, so the colon form that GetDevice
        ' accepts finds nothing here.
        Assert.Equal("PhoneB", GetDeviceFromConnection(New Connection(New dbPacket("Connection", "AccountId=PhoneB"))).Id)
        Assert.Null(GetDeviceFromConnection(New Connection(New dbPacket("Connection", "AccountId=PhoneB:1"))))
        ' Given only a short name, CreateDevice builds the device itself; a library that cannot be
        ' found yields Nothing instead of an exception.
        Assert.IsType(Of Device)(CreateDevice("ElviTor.CommonDevice", ""))
        Assert.Null(CreateDevice("devNone.dll", "devNone.Device"))

        ' A disabled account is left out of enumeration and counts.
        oAll.Enable("PhoneB", False)
        Assert.Equal(2, oAll.Count)
        ' With PhoneB disabled, NumberB is only a possible destination; re-enabling PhoneB makes
        ' it valid again.
        Assert.Equal(ValidationResult.Possible, Dev.ValidateDestination(NumberB, False))
        oAll.Enable("PhoneB", True)
        Assert.Equal(ValidationResult.Valid, Dev.ValidateDestination(NumberB, False))

        ' Initialize adds a new account, replaces one whose type changed and drops one no
        ' longer configured.
        Dim xConfig As dbPacket = Common.Settings.SubPacket("Configuration").Clone("")
        xConfig.Remove(xConfig.SubPacket("!Directory"))
        ' Changing PhoneB's ShortName and Filename changes its type, which is what makes
        ' Initialize build a new object for it.
        xConfig.SubPacket("!PhoneB").Value("ShortName") = "devUC.Directory"
        xConfig.SubPacket("!PhoneB").Value("Filename") = "devUC.dll"
        xConfig.Append(UCDatabase.StringToPacket(HandsetC))
        Try
            ' Both old objects are held before Initialize, so identity can be compared afterwards
            ' and the dropped directory can still be used.
            Dim oOldB As IDevice = oAll("PhoneB")
            Dim oOldDirectory As IDevice = oAll("Directory")
            Dev.Initialize(xConfig)
            ' A new AccountManagement reads the current set: the added PhoneC follows PhoneB, and
            ' the removed Directory is gone.
            Assert.Equal({"PhoneA", "PhoneB", "PhoneC"}, New AccountManagement().Cast(Of IDevice).Select(Function(x) x.Id).ToArray)
            Assert.NotSame(oOldB, oAll("PhoneB"))
            Assert.Equal("devUC.Directory", oAll("PhoneB").GetType.FullName)
            Assert.Null(oAll("Directory"))
            ' What a dropped account still raises no longer reaches the device.
            Using oEvents As New Events
                oOldDirectory.SetProperty("Farewell", "1")
                ' Absence can only be shown by waiting it out, so the wait is cut to one second.
                Assert.False(WaitFor(Function() oEvents.Items.Any(Function(x) x.Value("Changes") = "Farewell"), 1))
            End Using
        Finally
            ' This runs even when an assertion fails, so later tests get the three shipped
            ' accounts back; Load follows Initialize as in the harness setup.
            Dev.Initialize(Common.Settings.SubPacket("Configuration"))
            Dev.Load()
        End Try
        Assert.Equal({"PhoneA", "PhoneB", "Directory"}, New AccountManagement().Cast(Of IDevice).Select(Function(x) x.Id).ToArray)
        ' Removing takes the count to two; re-initializing from the configuration and loading
        ' brings PhoneB back.
        oAll.Remove("PhoneB")
        Assert.Equal(2, oAll.Count)
        Dev.Initialize(Common.Settings.SubPacket("Configuration"))
        Dev.Load()
        Assert.Equal(3, oAll.Count)
    End Sub

    <Fact>
    Public Sub LoadPicksTheDialDeviceReportsFailuresAndPrunesTheCache()
        ' A stored dial device wins when it is loaded; an unknown one falls back to the first
        ' telephony account.
        Dev.SetProperty("DialDeviceId", "PhoneB")
        Assert.True(Dev.Load().Success)
        Assert.Equal("PhoneB", Dev.GetProperty("DialDeviceId"))
        Dev.SetProperty("DialDeviceId", "Gone")
        Dev.Load()
        Assert.Equal("PhoneA", Dev.GetProperty("DialDeviceId"))

        ' The cache keeps only the accounts still cached.
        Dim sCache As String = Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)).FullName & "/ContactCache.zdb"
        ' cGone names no current account and cDirectory names one that exists; after Load only
        ' entries for current accounts should remain.
        Dim vBytes As Byte() = Text.Encoding.UTF8.GetBytes("<Cache><cGone><Contacts/></cGone><cDirectory><Contacts/></cDirectory></Cache>")
        ' The device may be writing the file itself at the same moment, so the file is put in
        ' place whole rather than opened where the device writes: under Mono an open refused for
        ' sharing can close another thread's file descriptor.
        Using oZip As New GZipStream(New FileStream(sCache & ".new", FileMode.Create), CompressionMode.Compress)
            oZip.Write(vBytes, 0, vBytes.Length)
        End Using
        ' The swap is retried until no IOException is thrown. Once the .new file has been moved,
        ' the lambda just returns True. File.Delete does not throw when the target is missing, so
        ' the first run works too.
        Assert.True(WaitFor(Function()
                                Try
                                    If File.Exists(sCache & ".new") Then
                                        File.Delete(sCache)
                                        File.Move(sCache & ".new", sCache)
                                    End If
                                    Return True
                                Catch ex As IOException
                                    Return False
                                End Try
                            End Function))
        ' This Load prunes the cache and rewrites it with the directory's contacts.
        Dev.Load()
        Dim sXml As String = ""
        ' The file is opened read-only with FileShare.ReadWrite so the device's writer is not
        ' blocked. A read that fails mid-write is ignored and retried for up to 30 seconds, until
        ' the rewritten file holds the directory's contacts. sXml keeps the last successful read
        ' for the check below.
        Assert.True(WaitFor(Function()
                                Try
                                    Using oZip As New StreamReader(New GZipStream(New FileStream(sCache, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), CompressionMode.Decompress))
                                        sXml = oZip.ReadToEnd
                                    End Using
                                Catch ex As IOException
                                End Try
                                Return sXml.Contains("ALICE")
                            End Function, 30))
        Assert.DoesNotContain("cGone", sXml)

        ' A failing account is reported with its name; the others are still loaded.
        WithAccount("<Account><Id>PhoneD</Id><ShortName>devUC.Device</ShortName><Name>Duplicate</Name><Device>" & NumberA & "</Device></Account>",
                    Sub()
                        Dim rLoad As dbResult = Dev.Load()
                        Assert.Equal("DUPLICATE", rLoad.ErrorCode)
                        Assert.Equal("Duplicate: The supplied value is already present.", rLoad.ErrorText)
                    End Sub)

        ' Unload drops the calls and the accounts' lines.
        Dev.MakeCall(NumberB)
        Assert.True(Dev.Unload().Success)
        Assert.Equal(0, Dev.ConnectionsCount)
        ' Not Valid after Unload, because the accounts' lines are gone until the next Load.
        Assert.Equal(ValidationResult.Possible, Dev.ValidateDestination(NumberB, False))
        Dev.Load()
        Assert.Equal(ValidationResult.Valid, Dev.ValidateDestination(NumberB, False))
    End Sub

    <Fact>
    Public Sub AccountEventsAreRepostedInOrder()
        Using oEvents As New Events
            Dim iPending As Integer = 0
            ' The lambda is kept in a variable because RemoveHandler needs the same delegate
            ' instance; writing out a second lambda would not detach it.
            Dim oPending As IDevice.PendingEventEventHandler = Sub(r) iPending += 1
            AddHandler Dev.PendingEvent, oPending
            Dev.MakeCall(NumberB)
            ' Events.Wait compares the upper-cased event name, so mixed-case events match too.
            ' AccountId tells which account placed the call.
            Dim xUpdate As dbPacket = oEvents.Wait("CONNECTIONUPDATE")
            Assert.Equal("PhoneA", xUpdate.Value("AccountId"))
            ' The line states are ranked into one device state.
            Assert.Equal("RINGING", oEvents.Wait("STATEUPDATE", Function(x) x.Value("State") = "RINGING").Value("State"))
            Assert.True(xUpdate.Value("EventNo") > 0)

            ' A saved contact comes back with its show action and a prefixed id.
            Dim rSave As dbResult = Dev.Save("Contact", "PhoneB:", New dbPacket("Contact", "Name=Fay Fox,Tel=0113 496 0999"))
            Dim xContact As dbPacket = oEvents.Wait("CONTACTUPDATE")
            Assert.Equal("PhoneB:" & rSave("Id"), xContact.Value("Id"))
            Assert.Equal("DeviceAction(DeviceId=PhoneB,Action=ShowContact,ContactId=" & rSave("Id") & ")", xContact.Value("Actions\ShowAction\Action"))
            ' An event the device does not know goes on as a private one.
            Dev.Save("Appointment", "PhoneB:", New dbPacket("Appointment", "Subject=Review"))
            Assert.Equal("APPOINTMENTUPDATE", oEvents.Wait("PRIVATE").Value("Private\Event"))

            ' A pending result arrives once the message is delivered.
            Assert.True(Dev.SendMessage(NumberB, New dbPacket("Message", "Text=Hi")).Success)
            Assert.True(WaitFor(Function() iPending = 1))
            Assert.NotNull(oEvents.Wait("CHATNEW"))
            RemoveHandler Dev.PendingEvent, oPending

            ' CurrentTel names the handset the user moved to, which becomes the dial device.
            Dev.SetProperty("CurrentTel", NumberB)
            Assert.True(WaitFor(Function() Dev.GetProperty("DialDeviceId") = "PhoneB"))
            Assert.NotNull(oEvents.Wait("DIALDEVICE", Function(x) x.Value("DialDeviceId") = "PhoneB"))
            ' Puts the dial device back to PhoneA, the account Load falls back to, so later tests
            ' start as after a fresh load.
            Dev.SetProperty("DialDeviceId", "PhoneA")
        End Using
    End Sub

    ''' <summary>
    ''' Builds a filter with all four search fields, empty ones included, and searches only the
    ''' Directory account's contact cache. Unlike Dev.Search, an empty result here comes back as
    ''' NOROWS.
    ''' </summary>
    Private Function SearchCache(Optional ByVal Tel As String = "", Optional ByVal Who As String = "", Optional ByVal What As String = "", Optional ByVal Where As String = "", Optional ByVal MaxRows As Integer = 100) As dbResult
        Dim xFilter As New dbFilter("Telephone=" & Tel & ",Who=" & Who & ",What=" & What & ",Where=" & Where & ",MaxRows=" & MaxRows)
        Return Dev.SearchCache("Directory", "Contact", xFilter)
    End Function

    <Fact>
    Public Sub ContactsAreSearchedSavedActedOnAndDeleted()
        Dev()
        ' The cache may still be filling after load, so the first search is retried until it
        ' succeeds.
        Assert.True(WaitFor(Function() Dev.Search("Contact", New dbFilter("Who", "alice")).Success))
        ' The cached directory answers from the cache, the handsets from their own contacts.
        Dim xFound As dbPacket = Dev.Search("Contact", New dbFilter("Who", "alice")).Packet("Entities\#1")
        Assert.Equal("Directory:d1", xFound.Id)
        Assert.Equal("Alice Archer, Acme Ltd", xFound.Value("DisplayName"))
        Assert.Equal("Directory:alice.png", xFound.Value("Photo"))
        Assert.Equal("PhoneA:p1", Dev.Search("Contact", New dbFilter("Who", "carol")).Packet("Entities\#1").Id)
        ' A number in international form, with spaces, still finds the directory entry.
        Assert.Equal("Directory:d2", Dev.Search("Contact", New dbFilter("Telephone", "0044 20 7123 4002")).Packet("Entities\#1").Id)
        ' Dev.Search reports an empty result as NODATA, whereas the cache search reports NOROWS.
        Assert.Equal("NODATA", Dev.Search("Contact", New dbFilter("Who", "nobody")).ErrorCode)
        ' An e-mail address is looked for among the cached directory's words too.
        Assert.Equal({"Directory:d1"}, Dev.Search("Contact", New dbFilter("Email", "alice@acme.example")).Entities.Cast(Of dbPacket).Select(Function(x) x.Id).ToArray)

        ' With no device given, CreateContact goes to PhoneA, the account GetDevice picks for it.
        ' The returned id is the account's own, so it is prefixed here for the device-wide calls.
        Dim rSave As dbResult = Dev.DoAction("CreateContact", "", New dbPacket("Contact", "Name=Gus Grey,Tel=0161 496 0555"))
        Assert.True(rSave.Success)
        Dim sId As String = "PhoneA:" & rSave("Id")
        Assert.Equal(sId, Dev.Search("Contact", New dbFilter("Who", "gus")).Packet("Entities\#1").Id)
        Assert.Equal("Gus Grey", Dev.GetContactData("Contact", sId)("Name"))
        ' A save holding only Company succeeds, and ShowContact then returns the stored data with
        ' the new field.
        Assert.True(Dev.Save("Contact", sId, New dbPacket("Contact", "Company=Grey Goods")).Success)
        Assert.Equal("Grey Goods", Dev.DoAction("ShowContact", sId, Nothing)("Company"))
        Dim xActions As dbPacket = Dev.GetActions(New dbPacket("Contact", "Id=" & sId), "Contact")
        Assert.Equal("Dial", xActions.SubPacket(2).Value("Action"))
        Assert.True(Dev.Delete("Contact", sId).Success)
        ' A second delete of the same id finds nothing, while an unknown account prefix gives
        ' NOTAVAILABLE instead.
        Assert.Equal("NOENTITY", Dev.Delete("Contact", sId).ErrorCode)
        Assert.Equal("NOTAVAILABLE", Dev.Delete("Contact", "Nowhere:1").ErrorCode)
        Assert.Equal("NOENTITY", Dev.DoAction("ShowPhone", "", Nothing).ErrorCode)
        ' GetParam reads one named value out of an action string of the form Name(Key=Value,...).
        Assert.Equal("7", Dev.GetParam("DeviceAction(DeviceId=5,Action=ShowContact,ContactId=7)", "ContactId"))
    End Sub

    <Fact>
    Public Sub SearchCache_MatchesNumbersWordsAndPrefixes()
        Assert.True(WaitFor(Function() SearchCache(Who:="Alice").Success))
        ' Words match from the start of a stored word, all of them.
        Assert.True(SearchCache(Who:="ali arch").Success)
        Assert.Equal("NOROWS", SearchCache(Who:="lice").ErrorCode)
        Assert.Equal("NOROWS", SearchCache(Who:="alice brown").ErrorCode)
        ' MaxRows caps the rows returned, so the narrower search gives at most one row.
        Assert.Equal(2, SearchCache(What:="acme").Entities.Count)
        Assert.Equal(1, SearchCache(What:="acme", Where:="london", MaxRows:=1).Entities.Count)
        Assert.Equal("d3", SearchCache(What:="dan@dobbs.example").FirstEntity.Id)
        ' Long numbers match anywhere, after the access prefixes are taken off; short ones
        ' only at the start of a number.
        Assert.Equal("d1", SearchCache(Tel:="00442071234001").FirstEntity.Id)
        Assert.Equal("d1", SearchCache(Tel:="02071234001").FirstEntity.Id)
        Assert.Equal("d3", SearchCache(Tel:="07700 900003").FirstEntity.Id)
        Assert.Equal(2, SearchCache(Tel:="4420").Entities.Count)
        Assert.Equal("NOROWS", SearchCache(Tel:="4960").ErrorCode)
    End Sub

    <Fact>
    Public Sub MessagesAreSentThreadedAndRead()
        Dim rSend As dbResult = Dev.SendMessage(NumberB & ";" & NumberA, New dbPacket("Message", "Text=Lunch?"))
        Assert.True(rSend.Success, rSend.OuterXml)
        ' Both recipients share one thread; the result names the last account.
        Dim sThread As String = rSend("ThreadMessageId")
        Assert.StartsWith("PhoneB:", sThread)
        ' Both accounts use the same thread id after their prefix. Mid from position 8 skips the
        ' seven characters of "PhoneB:", so "PhoneB:x" becomes "PhoneA:x".
        Dim sThreadA As String = "PhoneA:" & Mid(sThread, 8)
        ' The message reaches PhoneA's store asynchronously, so the query is retried until it
        ' succeeds.
        Assert.True(WaitFor(Function() Dev.GetMessages(New dbPacket("Filter", "ThreadMessageId=" & sThreadA), 10, 1).Success))
        Dim xMessage As dbPacket = Dev.GetMessages(New dbPacket("Filter", "ThreadMessageId=" & sThreadA), 10, 1).FirstEntity
        Assert.Equal("Lunch?", xMessage.Value("Text"))
        Assert.Contains(Dev.GetThreads(New dbPacket("Filter"), 10, 1).Entities.Cast(Of dbPacket), Function(x) x.Value("ThreadMessageId") = sThreadA)
        ' All accounts' messages come back newest first, with prefixed ids.
        Dim xAll As dbPacket() = Dev.GetMessages(New dbPacket("Filter"), 10, 1).Entities.Cast(Of dbPacket).ToArray
        Assert.True(xAll.First.Value("Sent") >= xAll.Last.Value("Sent"))
        ' SetRead takes the prefixed id exactly as GetMessages returned it.
        Assert.True(Dev.SetRead("Message", xAll.First.Id, True).Success)
        ' Only blank recipients: nothing is sent, and that is no failure.
        Assert.True(Dev.SendMessage(";", New dbPacket("Message", "Text=x")).Success)
        ' An empty destination is an error, unlike ";" above; a missing message packet gets its
        ' own code.
        Assert.Equal("NODESTINATION", Dev.SendMessage("", New dbPacket("Message", "Text=x")).ErrorCode)
        Assert.Equal("MISSINGPARAMETER", Dev.SendMessage(NumberB, Nothing).ErrorCode)
    End Sub

    <Fact>
    Public Sub AppointmentsAndTasksComeFromTheFirstAccountWithAny()
        Dev()
        Assert.Equal("Team meeting", Dev.GetAppointments(#12/1/2026#, #12/31/2026#, 10).FirstEntity.Value("Subject"))
        Assert.Equal("Call the caterers", Dev.GetTasks(#12/1/2026#, #12/31/2026#, 10).FirstEntity.Value("Subject"))
        ' A range with no items in any account gives NOROWS.
        Assert.Equal("NOROWS", Dev.GetAppointments(#1/1/2020#, #1/2/2020#, 10).ErrorCode)
    End Sub

    <Fact>
    Public Sub MeetingsAreStartedJoinedAndStopped()
        ' Events arrive on other threads, so they are gathered in a concurrent queue. The delegate
        ' is kept so the Finally block detaches the same one.
        Dim xEvents As New Concurrent.ConcurrentQueue(Of dbPacket)
        Dim oHandler As IDeviceMeeting.MeetingEventEventHandler = AddressOf xEvents.Enqueue
        AddHandler Dev.MeetingEvent, oHandler
        Try
            Dim rStart As dbResult = Dev.StartMeeting(NumberB)
            Assert.True(rStart.Success)
            Dim sMeeting As String = rStart("MeetingId")
            ' MeetingState reads ACTIVE as soon as StartMeeting returns, while the MEETINGUPDATE
            ' event is still awaited below.
            Assert.Equal("ACTIVE", Dev.MeetingState)
            Assert.True(WaitFor(Function() xEvents.Any(Function(x) x.Value("Event") = "MEETINGUPDATE" AndAlso x.Value("MeetingId") = sMeeting)))
            Assert.Contains(sMeeting, Dev.GetInvitationUrl("bob@acme.example"))
            Assert.True(Dev.InviteAttendee("carol@clark.example").Success)
            Assert.True(Dev.JoinMeeting(sMeeting).Success)
            ' A meeting on another account ends the one posted before it.
            Dim sSecond As String = CType(AccountManagementGlobal.GetDevice("PhoneB"), IDeviceMeeting).StartMeeting("")("MeetingId")
            ' These waits compare the Event value exactly, without upper-casing: the first
            ' meeting's end arrives as "MeetingRemove", while StopMeeting's arrives as
            ' "MEETINGREMOVE".
            Assert.True(WaitFor(Function() xEvents.Any(Function(x) x.Value("Event") = "MeetingRemove" AndAlso x.Value("MeetingId") = sMeeting)))
            Assert.True(Dev.StopMeeting().Success)
            Assert.True(WaitFor(Function() xEvents.Any(Function(x) x.Value("Event") = "MEETINGREMOVE" AndAlso x.Value("MeetingId") = sSecond)))
            Assert.Equal("NONE", Dev.MeetingState)
            Assert.Equal("NOENTITY", Dev.JoinMeeting("no-such-meeting").ErrorCode)
        Finally
            ' Detached in Finally so that later tests never feed this queue.
            RemoveHandler Dev.MeetingEvent, oHandler
        End Try
    End Sub

    <Fact>
    Public Sub PropertiesAndPictures()
        ' The configuration comes back as "Account" packets, each addressed by "!" and its account
        ' id.
        Dim xConfig As dbPacket = Dev.GetProperty("Configuration")
        Assert.Equal("devUC.Directory", xConfig.SubPacket("!Directory").Value("ShortName"))
        Assert.Equal("Account", xConfig.SubPacket("!Directory").Name)
        Dim xCapabilities As dbPacket = Dev.GetProperty("Capabilities")
        ' Yes from any account wins over the directory's No.
        Assert.Equal("Yes", xCapabilities.Value("MakeCall"))
        Assert.Equal("Yes", xCapabilities.Value("LocalInfo"))
        ' Of the handsets of one type only the first gives its peer types.
        Assert.Equal({"PhoneA:Extension"}, CType(Dev.GetProperty("PeerTypes"), dbPacket).SubPackets.Cast(Of dbPacket).Select(Function(x) x.Value("ShortName")).ToArray)
        Assert.Equal("44", CType(Dev.GetProperty("Location"), dbPacket).Value("Country\Code"))
        Assert.Equal("OFF", Dev.GetProperty("ForwardState"))
        Assert.Equal("LOGGEDOUT", Dev.GetProperty("AgentState"))
        ' A property name can carry an argument after a colon; here it asks for the text of the
        ' Away state.
        Assert.Equal("Away", Dev.GetProperty("AvailabilityText:Away"))
        Assert.Equal("ONLINE", Dev.GetProperty("UserState"))
        Assert.Equal("ElviTor.CommonDevice", Dev.GetProperty("ShortName"))
        Assert.Equal(False, Dev.GetProperty("Licensed"))
        Assert.Null(Dev.GetProperty("User"))
        Dim xLog As dbPacket = Dev.GetProperty("Log")
        ' Log entries name the account by its display Name.
        Assert.Contains(xLog.SubPackets.Cast(Of dbPacket), Function(x) x.Value("Device") = "Alice's handset")
        Dev.SetProperty("DndState", "ON")
        Assert.Equal("ON", Dev.GetProperty("DndState"))
        ' The Data packet reflects the DND state set above; it is switched off again so later
        ' tests start with it off.
        Assert.Equal("ON", CType(Dev.GetProperty("Data"), dbPacket).Value("DndState"))
        Dev.SetProperty("DndState", "OFF")
        ' Only the stored object's identity is checked, and the session is closed afterwards.
        Dim oSession As New Session("127.0.0.1", 9)
        Dev.SetProperty("Session", oSession)
        Assert.Same(oSession, Dev.GetProperty("Session"))
        oSession.Close()

        ' Pictures are requested by kind and id; an ambiguous id still yields a 16-pixel icon.
        Assert.Equal(16, Dev.GetPicture("Icon16", "AMBIGUOUS").Width)
        Assert.NotNull(Dev.GetPicture("Icon32", "PhoneA"))
        ' A ".24" suffix on the kind sets the size, here the height of a directory contact's
        ' photo.
        Assert.Equal(24, Dev.GetPicture("Photo.24", "Directory:d1").Height)
        ' A name alone gives a drawn picture, scaled to the size asked for.
        Assert.Equal(32, Dev.GetPicture("Photo.32", "#$#Zoe Zed").Width)
        ' An unknown contact gets no photo, and no drawn one either, unlike a bare name.
        Assert.Null(Dev.GetPicture("Photo", "PhoneA:nobody"))
        ' Device pictures and unknown kinds both come back 16 pixels wide.
        Assert.Equal(16, Dev.GetPicture("Device.PhoneA").Width)
        Assert.Equal(16, Dev.GetPicture("Anything").Width)

        Assert.Equal(ValidationResult.Valid, Dev.ValidateDestination(NumberB, True))
        ' A handset's own number is dialled from the other handset: NumberB from PhoneA, and
        ' NumberA from PhoneB. A one-digit number has no account.
        Assert.Equal("PhoneA", Dev.GetDevice("MakeCall", NumberB).Id)
        Assert.Equal("PhoneB", Dev.GetDevice("MakeCall", NumberA).Id)
        Assert.Equal("PhoneA", Dev.GetDevice("CreateContact", "").Id)
        Assert.Null(Dev.GetDevice("MakeCall", "1"))
    End Sub

End Class
