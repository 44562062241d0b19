' Holds the lifecycle of the composite device that fronts a set of account devices. Initialize
' brings the live accounts in line with a configuration packet: matching accounts are
' re-initialized, new ones are created, and stale ones are dropped, with their events wired to
' this object. Load loads each account, chooses the dial device, and restores a gzip-compressed
' contact cache from the user's application data folder, pruning it to the cached contact sources.
' The peer-monitor calls only queue work, which the Do… routines carry out later. Unload clears
' connections, peer monitors and call state. GetPicture routes image requests to the owning
' account.
Imports System.Data.OleDb
Imports System.Threading
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml
Imports System.Drawing
Imports System.Web
Imports System.Math
Imports System.Runtime.Remoting.Lifetime
Imports System.Guid
Imports Interfaces

Partial Public Class Device
    Inherits MarshalByRefObject
    Implements IDevice
    Implements IDeviceCalendar
    Implements IDeviceContacts
    Implements IDeviceMessaging
    Implements IDeviceChat
    Implements IDeviceTasks
    Implements IDeviceTelephony
    Implements IDevicePeers
    Implements IDeviceMeeting
    Implements IDeviceVideo

    ''' <summary>
    ''' On Error with Resume Next means a failing statement is reported through DealError and
    ''' execution carries on with the next one, so a bad account does not stop the others.
    ''' </summary>
    Public Function Initialize(ByVal Config As dbPacket) As dbResult Implements IDevice.Initialize
        On Error GoTo ErrorHandler
        Dim oAccount As Interfaces.IDevice
        Dim colAccounts As New AccountManagement
        Dim vAccountNames As String
        Dim xAccount As dbPacket
        Dim xSorted As dbPacket
        Dim vValue As String

        ' Comma-terminated list of every existing account id; ids found in the config are struck
        ' out below, and what remains is removed at the end. Example: accounts A1 and B2 give
        ' "A1,B2,"; a config with only A1 leaves "B2,".
        vAccountNames = ""

        ' The sort is done on a copy, so the caller's packet keeps its order; m_Config keeps its
        ' own copy as given.
        xSorted = Config.Clone

        m_Config = Config.Clone

        xSorted.Sort("Sort", True)

        For Each oAccount In colAccounts
            If oAccount Is Nothing Then
                Continue For
            End If

            vAccountNames = vAccountNames & oAccount.Id & ","
        Next oAccount

        For Each xAccount In xSorted.SubPackets
            ' Entries without an id or a ShortName are skipped, so they neither create an account
            ' nor save an existing one from removal.
            If Len(xAccount.Id) = 0 Or Len(xAccount.Value("ShortName")) = 0 Then
                Continue For
            End If

            oAccount = colAccounts(xAccount.Id)
            If oAccount IsNot Nothing Then
                ' A ShortName differing by more than case means the account is of another kind, so
                ' the old object is dropped and unhooked, and the Nothing left here sends the flow
                ' to colAccounts.Add.
                If UCase(oAccount.GetProperty("ShortName")) <> UCase(xAccount.Value("ShortName")) Then
                    Accounts.Remove(xAccount.Id)
                    RemoveHandler oAccount.DeviceEvent, AddressOf Account_DeviceEvent
                    RemoveHandler oAccount.PendingEvent, AddressOf Account_PendingEvent
                    If TypeOf oAccount Is IDevicePeers Then
                        RemoveHandler DirectCast(oAccount, IDevicePeers).PeerEvent, AddressOf Account_PeerEvent
                    End If
                    If TypeOf oAccount Is IDeviceMeeting Then
                        RemoveHandler DirectCast(oAccount, IDeviceMeeting).MeetingEvent, AddressOf Account_MeetingEvent
                    End If
                    oAccount = Nothing
                End If
            End If

            If oAccount IsNot Nothing Then
                ' A kept account is re-initialized with its new entry, and its Disabled flag is
                ' taken from the packet.
                oAccount.Initialize(xAccount)
                oAccount.Disabled = IsTrue(xAccount.Value("Disabled"))
            Else
                oAccount = colAccounts.Add(xAccount.Value("ShortName"), xAccount)
                ' If Add returns Nothing the id stays in the removal list and no handlers are
                ' attached.
                If oAccount Is Nothing Then
                    Continue For
                End If
            End If

            vAccountNames = Replace(vAccountNames, xAccount.Id & ",", "", 1, -1, CompareMethod.Text)

            ' Each handler is removed before it is added, so an account kept across repeated
            ' Initialize calls ends with one subscription rather than one per call.
            RemoveHandler oAccount.DeviceEvent, AddressOf Account_DeviceEvent
            AddHandler oAccount.DeviceEvent, AddressOf Account_DeviceEvent
            RemoveHandler oAccount.PendingEvent, AddressOf Account_PendingEvent
            AddHandler oAccount.PendingEvent, AddressOf Account_PendingEvent
            If TypeOf oAccount Is IDevicePeers Then
                RemoveHandler DirectCast(oAccount, IDevicePeers).PeerEvent, AddressOf Account_PeerEvent
                AddHandler DirectCast(oAccount, IDevicePeers).PeerEvent, AddressOf Account_PeerEvent
            End If
            If TypeOf oAccount Is IDeviceMeeting Then
                RemoveHandler DirectCast(oAccount, IDeviceMeeting).MeetingEvent, AddressOf Account_MeetingEvent
                AddHandler DirectCast(oAccount, IDeviceMeeting).MeetingEvent, AddressOf Account_MeetingEvent
            End If

        Next

        ' Every account gets the current translation and a reference back to this object after the
        ' list is settled.
        For Each oAccount In Accounts
            oAccount.SetProperty("Translation", m_Translate)
            oAccount.SetProperty("devCommon", Me)
        Next oAccount

        ' Replace leaves Nothing once it has struck the last id; this makes the list text again.
        vAccountNames = vAccountNames & ""
        ' Splitting the trailing-comma list yields an empty last item, which the length test
        ' skips.
        For Each vValue In vAccountNames.Split(",")
            If Len(vValue) > 0 Then
                oAccount = colAccounts(vValue)
                colAccounts.Remove(vValue)
                ' Unhooked as one whose type changed, so nothing more of it reaches this object.
                RemoveHandler oAccount.DeviceEvent, AddressOf Account_DeviceEvent
                RemoveHandler oAccount.PendingEvent, AddressOf Account_PendingEvent
                If TypeOf oAccount Is IDevicePeers Then
                    RemoveHandler DirectCast(oAccount, IDevicePeers).PeerEvent, AddressOf Account_PeerEvent
                End If
                If TypeOf oAccount Is IDeviceMeeting Then
                    RemoveHandler DirectCast(oAccount, IDeviceMeeting).MeetingEvent, AddressOf Account_MeetingEvent
                End If
            End If
        Next
        Return New dbResult("SUCCESS")
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.Initialize")
        Resume Next
    End Function
    ''' <summary>
    ''' Folds all account states into one device state by priority, RINGING first, then HELD,
    ''' OFFHOOK, ONHOOK, MISSING. For example, one account ONHOOK and another RINGING posts RINGING.
    ''' Any other state ranks 9 and never beats the starting rank, so if no account has a known
    ''' state, UNKNOWN is posted. On a tie, the first account seen wins.
    ''' </summary>
    Private Sub RecalcState()
        On Error GoTo ErrorHandler
        Dim oAccount As Interfaces.IDevice
        Dim iRank As Integer
        Dim iLowest As Integer
        Dim vState As String

        vState = "UNKNOWN"

        iLowest = 9
        For Each oAccount In Accounts("IDevice")
            Select Case UCase(oAccount.State)
                Case "HELD"
                    iRank = 2
                Case "MISSING"
                    iRank = 5
                Case "OFFHOOK"
                    iRank = 3
                Case "ONHOOK"
                    iRank = 4
                Case "RINGING"
                    iRank = 1
                Case Else
                    iRank = 9
            End Select
            If iRank < iLowest Then
                vState = UCase(oAccount.State)
                iLowest = iRank
            End If
        Next oAccount

        PostStateEvent(vState, "")
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  Device.RecalcState")
        Resume Next
    End Sub
    Public Function MonitorPeer(ByVal sId As String) As dbResult Implements IDevicePeers.MonitorPeer
        On Error GoTo ErrorHandler
        ' The work is queued and runs later in DoMonitorPeer, so the caller gets PENDING rather
        ' than a result.
        fifoQueue.EnqueueCommand("MonitorPeer", "<Id>" & sId & "</Id>")
        Return New dbResult("PENDING")
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.MonitorPeer")
        Resume Next
    End Function
    ''' <summary>
    ''' The id is an account id, a colon, then the peer id. Given "acc1:peer9", InStr finds the
    ''' colon at 5 and Mid returns "peer9". An id with no colon matches the appended colon and
    ''' yields "". If no peer-capable account owns the id, a peer event is posted from GetPeer's
    ''' packet instead.
    ''' </summary>
    Private Sub DoMonitorPeer(ByVal sId As String)
        On Error GoTo ErrorHandler
        Dim oAccount As Interfaces.IDevice
        Dim xPacket As dbPacket

        oAccount = GetDevice(sId)
        If TypeOf oAccount Is IDevicePeers Then
            DirectCast(oAccount, IDevicePeers).MonitorPeer(Mid(sId, InStr(sId & ":", ":") + 1))
            Exit Sub
        End If
        xPacket = GetPeer(sId)
        PostPeerEvent(sId, xPacket.Value("ShortName"), xPacket.Value("Name"), "", xPacket)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.DoMonitorPeer")
        Resume Next
    End Sub
    Public Function UnmonitorPeer(ByVal sId As String) As dbResult Implements IDevicePeers.UnmonitorPeer
        On Error GoTo ErrorHandler
        fifoQueue.EnqueueCommand("UnmonitorPeer", "<Id>" & sId & "</Id>")
        Return New dbResult("PENDING")
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.UnmonitorPeer")
        Resume Next
    End Function
    ''' <summary>
    ''' Queued counterpart of UnmonitorPeer; the account-id prefix is stripped as in DoMonitorPeer,
    ''' and ids of accounts without peer support are ignored.
    ''' </summary>
    Sub DoUnmonitorPeer(ByVal sId As String)
        On Error GoTo ErrorHandler
        Dim oAccount As Interfaces.IDevice
        oAccount = GetDevice(sId)
        If TypeOf oAccount Is IDevicePeers Then
            DirectCast(oAccount, IDevicePeers).UnmonitorPeer(Mid(sId, InStr(sId & ":", ":") + 1))
        End If
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.DoUnmonitorPeer")
        Resume Next
    End Sub

    ''' <summary>
    ''' The incoming packet is parked in devCommon.ConfigTemp for the modal form. Whatever
    ''' ConfigTemp holds once the dialog closes is returned with SUCCESS.
    ''' </summary>
    Public Function Configure(ByVal Config As dbPacket) As dbResult Implements IDevice.Configure
        On Error GoTo ErrorHandler
        Dim frm As frmConfig

        frm = New frmConfig

        devCommon.ConfigTemp = Config
        ' Layout direction follows the translation when one is set; otherwise the form keeps its
        ' own default.
        If m_Translate IsNot Nothing Then
            frm.RightToLeft = m_Translate.RightToLeft
        End If
        If m_Translate IsNot Nothing Then
            frm.RightToLeftLayout = m_Translate.RightToLeft
        End If
        frm.ShowDialog()
        frm.Dispose()

        Return New dbResult("SUCCESS", devCommon.ConfigTemp)
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.Configure")
        Resume Next
    End Function

    Public Function Load() As dbResult Implements IDevice.Load
        On Error GoTo ErrorHandler
        Dim rResult As dbResult
        Dim oAccount As Interfaces.IDevice
        Dim lResult As New dbResult("SUCCESS")
        Dim vDeviceIds As String
        Dim vContactDeviceIds As String
        Dim vMainDevice As String
        Dim cFile As FileStream
        Dim cZipper As GZipStream
        Dim vCacheFile As String
        Dim vFound As Boolean
        Dim vBytes As Byte()
        Dim vBytesDone As Integer
        Dim sXml As StringBuilder
        Dim Child As dbPacket
        Dim i As Integer
        Dim cFreq As Integer

        vDeviceIds = ","
        vContactDeviceIds = ","
        vMainDevice = ""
        vFound = False

        ' The older uncompressed cache file is deleted on every load; only the .zdb form is read
        ' back.
        vCacheFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\ContactCache.xdb"
        If Exist(vCacheFile) Then Kill(vCacheFile)

        vCacheFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\ContactCache.zdb"
        If Not Exist(vCacheFile) Then vCacheFile = ""
        If Len(vCacheFile) > 0 Then
            vBytes = New Byte(0) {}

            ' The cache thread writes this file under the same lock, so the two never meet on it.
            SyncLock syncCache
                cFile = New FileStream(vCacheFile, FileMode.Open, FileAccess.Read, IO.FileShare.Read)
                cZipper = New System.IO.Compression.GZipStream(cFile, CompressionMode.Decompress, False)

                vBytesDone = 1
                sXml = New StringBuilder
                ' One decoder for the whole file keeps a character split between two reads whole.
                Dim oUtf8 As Decoder = Encoding.UTF8.GetDecoder()
                ' Each read asks for 99,901 bytes into a 100,001-byte buffer. The char buffer is
                ' larger than any single read, so GetChars cannot overflow it.
                Dim vChars(100001) As Char
                While vBytesDone > 0
                    vBytes = New Byte(100000) {}
                    vBytesDone = 0
                    vBytesDone = cZipper.Read(vBytes, 0, vBytes.Length - 100)
                    ' A read of 0 ends the loop; ReDim to -1 gives an empty array, so that last
                    ' pass appends nothing.
                    ReDim Preserve vBytes(vBytesDone - 1)
                    sXml.Append(vChars, 0, oUtf8.GetChars(vBytes, 0, vBytes.Length, vChars, 0))
                End While

                cZipper.Close()
                cFile.Close()

                m_Cache = UCDatabase.StringToPacket(sXml.ToString)
            End SyncLock

        End If

        ' The stored DialDeviceId is used only if it names a loaded device, as checked below;
        ' otherwise the current value is kept as the registry default.
        m_DialDeviceId = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\UC", "DialDeviceId", m_DialDeviceId)

        ' The refresh interval starts at one day and is lowered to the shortest frequency of any
        ' cached contact source.
        m_CacheMins = 24 * 60
        For Each oAccount In Accounts("IDevice")
            gUnhandledException = False     'lets the underlying device flag an unhandled exception that it could not catch with On Error GoTo
            ' Cached accounts are not loaded here and count as successful.
            If IsTrue(oAccount.GetProperty("Cached")) Then
                rResult = New dbResult("SUCCESS")
            Else
                rResult = oAccount.Load()
            End If
            ' A failure does not stop the loop. Later accounts still load, and the result reports
            ' the last failing account.
            If rResult Is Nothing Or gUnhandledException Then
                lResult = New dbResult("FAILURE", "UNDERLYING", oAccount.GetProperty("Name") & ": Unhandled Exception")
            ElseIf Len(rResult.ErrorCode) > 0 AndAlso rResult.ErrorCode <> "NOERROR" Then
                lResult = New dbResult("FAILURE", rResult.ErrorCode, oAccount.GetProperty("Name") & ": " & rResult.ErrorText)
            Else
                vDeviceIds = vDeviceIds & oAccount.Id & ","
                ' An account configured as MAINDEVICE becomes the main device even if a telephony
                ' account was chosen earlier. Otherwise the first telephony account wins.
                If UCase(oAccount.GetProperty("ConfigName")) = "MAINDEVICE" Then
                    vMainDevice = oAccount.Id
                End If
                If TypeOf oAccount Is IDeviceTelephony Then
                    If Len(vMainDevice) = 0 Then vMainDevice = oAccount.Id
                End If
                If TypeOf oAccount Is IDeviceContacts Then
                    If IsTrue(oAccount.GetProperty("Cached")) Then
                        vContactDeviceIds = vContactDeviceIds & oAccount.Id & ","
                        vFound = True
                        ' The frequency defaults to 60 and is raised to at least 30. Sources at 45
                        ' and 20 give m_CacheMins = 30.
                        cFreq = m_Config.Value("!" & oAccount.Id & "\Frequency", 60)
                        If cFreq < 30 Then cFreq = 30
                        m_CacheMins = Min(m_CacheMins, cFreq)
                    End If
                End If
            End If
        Next

        ' Connections are used from index 1; slot 0 is never refreshed.
        For i = 1 To UBound(Connections)
            If Connections(i) IsNot Nothing Then
                PostConnectionEvent(Connections(i).Id, "REFRESH", Connections(i))
            End If
        Next

        ' A saved dial device that exists overrides the choice made above and is then cleared, so
        ' it applies once.
        If Len(m_DialDeviceId) > 0 Then
            If GetDevice(m_DialDeviceId) IsNot Nothing Then
                vMainDevice = m_DialDeviceId
                m_DialDeviceId = ""
            End If
        End If
        SetProperty("DialDeviceId", vMainDevice)

        ' Cache entries are named with one leading character followed by an account id. Entries
        ' for accounts that are no longer cached contact sources are dropped, and the file is
        ' rewritten. The entries are walked from the last, so a removal skips none. A cache thread
        ' still running is stopped before it can put back what is dropped here.
        SyncLock syncCache
            For i = m_Cache.Count To 1 Step -1
                Child = m_Cache(i)
                ' Mid from 2 drops the leading character, and the commas on both sides make the
                ' match a whole id within the list, ignoring case.
                If InStr(vContactDeviceIds, "," & Mid(Child.Name, 2) & ",", CompareMethod.Text) = 0 Then
                    m_Cache.Remove(Child)
                    vCacheFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\ContactCache.zdb"
                    If Exist(vCacheFile) Then Kill(vCacheFile)

                    ' The file is rewritten after each removal. Closing the GZipStream also closes
                    ' the FileStream, because leaveOpen is False.
                    cFile = New FileStream(vCacheFile, FileMode.CreateNew)
                    cZipper = New GZipStream(cFile, CompressionMode.Compress, False)

                    vBytes = System.Text.Encoding.UTF8.GetBytes(m_Cache.OuterXml)
                    cZipper.Write(vBytes, 0, vBytes.Length)
                    cZipper.Close()
                End If
            Next

            ' Cleared under the same lock the cache thread uses.
            m_CacheThread = 0
        End SyncLock
        ' The cache refresh runs on the thread pool only when at least one cached contact source
        ' loaded.
        If vFound Then
            ThreadPool.QueueUserWorkItem(AddressOf Async_Cache)
        End If

        Return lResult
' Unlike the other methods, errors here go to the log and m_Error, and the load carries on.
ErrorHandler:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next
    End Function
    <Obsolete()> Public Function LoadRemote() As String Implements IDevice.LoadRemote
        On Error GoTo ErrorHandler
        ' Runs Initialize with a new empty packet. If that packet has no entries, every existing
        ' account is left in the removal list and is unhooked.
        Initialize(New dbPacket)
        Return New dbResult("SUCCESS").Packet.OuterXml
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.LoadRemote")
        Resume Next
    End Function

    Public Function Unload() As dbResult Implements IDevice.Unload
        On Error GoTo ErrorHandler
        Dim oAccount As Interfaces.IDevice
        Dim vKey As String
        Dim vKeys As String
        Dim vValue As String

        ' One-slot array whose slot 0 is unused, so the 1-based connection loops find nothing.
        Connections = New Connection(0) {}

        For Each oAccount In Accounts("IDevice")
            If oAccount IsNot Nothing Then
                vKeys = ""
                SyncLock PeerMonitorList
                    ' Keys starting with the account id are gathered first and removed after the
                    ' walk, so the collection is not changed while its keys are being enumerated.
                    For Each vKey In PeerMonitorList.Keys
                        If Left(vKey, Len(oAccount.Id)) = oAccount.Id Then
                            vKeys = vKeys & vKey & ","
                        End If
                    Next
                    For Each vValue In vKeys.Split(",")
                        If Len(vValue) > 0 Then
                            PeerMonitorList.Remove(vValue)
                        End If
                    Next
                End SyncLock
                ' Each account is unloaded only after its peer-monitor entries are gone, all
                ' inside one pass.
                oAccount.Unload()
                oAccount = Nothing
            End If
        Next oAccount

        m_CacheThread = 0
        m_ActiveConnectionId = ""
        m_HeldConnectionId = ""
        m_RingingConnectionId = ""

        Return New dbResult("SUCCESS")
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.Unload")
        Resume Next
    End Function

    Public Function GetPicture(ByVal sPicture As String, ByVal sRef As String) As Image Implements IDevice.GetPicture
        On Error GoTo ErrorHandler
        Dim oAccount As Interfaces.IDevice
        ' The picture kind is the text before the first dot, compared in upper case. For example,
        ' "Photo.48" selects PHOTO.
        Select Case UCase(Left(sPicture, InStr(sPicture & ".", ".") - 1))
            Case "ICON", "ICON16"
                ' Both icon sizes return the same image for AMBIGUOUS.
                If UCase(sRef) = "AMBIGUOUS" Then Return My.Resources.ContactMultiple16

                oAccount = GetDevice(sRef)
                If oAccount Is Nothing Then
                    Return My.Resources.Blank1
                End If
                ' The account receives only the part after the first colon of the reference.
                Return oAccount.GetPicture("Icon16", Mid(sRef, InStr(sRef & ":", ":") + 1))

            Case "ICON32"
                If UCase(sRef) = "AMBIGUOUS" Then Return My.Resources.ContactMultiple16

                oAccount = GetDevice(sRef)
                If oAccount Is Nothing Then
                    Return My.Resources.Blank1
                End If
                Return oAccount.GetPicture("Icon32", Mid(sRef, InStr(sRef & ":", ":") + 1))

            Case "PEER", "PHOTO"
                Dim pPicture As Image
                Dim vSize As Integer

                ' A reference naming an account is stripped to its peer part. Otherwise the PHOTO
                ' lookup of GetDevice is tried with the whole reference.
                oAccount = GetDevice(sRef)
                If oAccount IsNot Nothing Then
                    sRef = Mid(sRef, InStr(sRef & ":", ":") + 1)
                Else
                    oAccount = GetDevice("PHOTO", sRef)
                End If
                If oAccount Is Nothing Then Return Nothing
                If Len(sRef) = 0 Then Return Nothing

                pPicture = oAccount.GetPicture(sPicture, sRef)
                If pPicture IsNot Nothing Then
                    Return pPicture
                End If

                ' The fallback applies only to names starting with "Photo." in that case, so
                ' "Peer" requests return Nothing when the account has no image. For "Photo.48",
                ' vSize is 48 and the image is scaled to that.
                If Left(sPicture, 6) = "Photo." Then
                    vSize = Val(Mid(sPicture, 7))
                    ' References starting "#$#" are thumbnailed directly from the text after that
                    ' prefix instead of being asked from the account.
                    If Left(sRef, 3) = "#$#" Then
                        pPicture = GetBasicThumbnail(Mid(sRef, 4))
                    Else
                        pPicture = oAccount.GetPicture("Photo", sRef)
                    End If
                    If vSize > 0 AndAlso pPicture IsNot Nothing Then
                        pPicture = GetThumbnailImage(pPicture, vSize)
                    End If
                End If

                Return pPicture

            Case Else
                ' Names starting with DEVICE recurse as ICON with the reference taken from the
                ' eighth character. For example, "Device.acc1" gives "acc1". Any other unknown
                ' name gets the telephone image.
                If UCase(Left(sPicture, 6)) = "DEVICE" Then
                    Return GetPicture("ICON", Mid(sPicture, 8))
                End If
                Return My.Resources.telephone_png

        End Select
        Exit Function
ErrorHandler:
        DealError(Err.Description & "  @  Accounts.GetPicture")
        Resume Next
    End Function

End Class
