Imports System.IO
Imports System.IO.Compression
Imports System.Threading

Partial Public Class Device
    Inherits MarshalByRefObject
    Implements Interfaces.IDevice, Interfaces.IDeviceTelephony, Interfaces.IDevicePeers

    ''' <summary>
    ''' The one common device of the process, as PeerGlobal and DeviceSrv use it.
    ''' </summary>
    Public Shared Function GetInstance() As Device
        Return m_Instance
    End Function

    ''' <summary>
    ''' Translates through the Translation handed to the device; the text is kept as it is while
    ''' there is none.
    ''' </summary>
    Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        If m_Translate Is Nothing Then Return sText
        Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)
    End Function

    Public Sub SetProperty(ByVal sProperty As String, ByVal oValue As Object) Implements Interfaces.IDevice.SetProperty
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.SetProperty")
        Resume Next
L1:
        Select Case UCase(sProperty)
            Case "DIALDEVICEID"
                ' Stored where Load reads it back on the next start; listeners hear of a change.
                If m_DialDeviceId = oValue & "" Then Exit Sub
                m_DialDeviceId = oValue & ""
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\UC", "DialDeviceId", m_DialDeviceId)
                PostEvent(DeviceEventType.DialDevice, New dbPacket("Packet", "DialDeviceId=" & m_DialDeviceId))
            Case "TRANSLATION"
                m_Translate = oValue
            Case "SESSION"
                m_Session = oValue
            Case Else
                For Each oDevice As IDevice In Accounts("IDevice")
                    oDevice.SetProperty(sProperty, oValue)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' "AccountId:PeerId" is asked of that account as "PeerId". Nothing when no peer account owns
    ''' the id.
    ''' </summary>
    Public Function GetPeer(ByVal sId As String) As dbPacket Implements Interfaces.IDevicePeers.GetPeer
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.GetPeer")
        Resume Next
L1:
        Dim Device As IDevicePeers = TryCast(GetDevice(sId), IDevicePeers)
        If Device Is Nothing Then Return Nothing
        Return Device.GetPeer(Mid(sId, InStr(sId & ":", ":") + 1))
    End Function

    Public Function GetPicture(ByVal sPicture As String) As Image
        Return GetPicture(sPicture, "")
    End Function

#Region "Telephony"
    Public Function MakeCall(ByVal Number As String, Optional ByVal sCustom As String = "") As dbResult Implements IDeviceTelephony.MakeCall
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.MakeCall(" & Number & ")")
        Resume Next
L1:
        If Len(Number) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
        Dim Device As IDeviceTelephony = GetDevice("MakeCall", Number)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.MakeCall(Number, sCustom)
    End Function

    Public Function Pickup(ByVal Number As String) As dbResult Implements IDeviceTelephony.Pickup
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.Pickup(" & Number & ")")
        Resume Next
L1:
        If Len(Number) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
        Dim Device As IDeviceTelephony = GetDevice("MakeCall", Number)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.Pickup(Number)
    End Function

    Public Function Feature(ByVal Code As String, ByVal sState As String) As dbResult Implements IDeviceTelephony.Feature
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.Feature(" & Code & ")")
        Resume Next
L1:
        If Len(Code) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Dim Device As IDeviceTelephony = GetDevice("Feature", Code)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.Feature(Code, sState)
    End Function

    Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As dbResult Implements IDeviceTelephony.AgentLogin
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.AgentLogin")
        Resume Next
L1:
        If Len(sAgent) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Dim Device As IDeviceTelephony = GetDevice("Agent", sAgent)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.AgentLogin(sAgent, sGroup, sPassword)
    End Function

    Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As dbResult Implements IDeviceTelephony.AgentLogout
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.AgentLogout")
        Resume Next
L1:
        If Len(sAgent) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Dim Device As IDeviceTelephony = GetDevice("Agent", sAgent)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.AgentLogout(sAgent, sGroup)
    End Function

    Public Function AgentChangeState(ByVal sAgent As String, ByVal sState As String) As dbResult Implements IDeviceTelephony.AgentChangeState
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.AgentChangeState")
        Resume Next
L1:
        If Len(sAgent) = 0 Or Len(sState) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Dim Device As IDeviceTelephony = GetDevice("Agent", sAgent)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.AgentChangeState(sAgent, sState)
    End Function

    Public Function Answer(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Answer
        Return RouteCall("Answer", ConnectionId)
    End Function

    Public Function Hangup(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Hangup
        Return RouteCall("Hangup", ConnectionId)
    End Function

    Public Function Hold(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Hold
        Return RouteCall("Hold", ConnectionId)
    End Function

    Public Function Unhold(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Unhold
        Return RouteCall("Unhold", ConnectionId)
    End Function

    Public Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.Deflect
        Return RouteCall("Deflect", ConnectionId, Number)
    End Function

    Public Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.SetupTransfer
        Return RouteCall("SetupTransfer", ConnectionId, Number)
    End Function

    Public Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.TransferBlind
        Return RouteCall("TransferBlind", ConnectionId, Number)
    End Function

    Public Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.TransferVM
        Return RouteCall("TransferVM", ConnectionId, Number)
    End Function

    ''' <summary>
    ''' Passes a call command to the account that owns the connection, which judges whether the
    ''' call's state allows it. Commands that take a number are refused without one.
    ''' </summary>
    Private Function RouteCall(ByVal sCommand As String, ByVal ConnectionId As String, Optional ByVal Number As String = Nothing) As dbResult
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts." & sCommand)
        Resume Next
L1:
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If Number IsNot Nothing AndAlso Len(Number) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")

        Dim Conn As Connection = GetConnection(ConnectionId, "")
        If Conn Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        Dim Device As IDeviceTelephony = GetDevice(Conn)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Select Case sCommand
            Case "Answer" : Return Device.Answer(ConnectionId)
            Case "Hangup" : Return Device.Hangup(ConnectionId)
            Case "Hold" : Return Device.Hold(ConnectionId)
            Case "Unhold" : Return Device.Unhold(ConnectionId)
            Case "Deflect" : Return Device.Deflect(ConnectionId, Number)
            Case "SetupTransfer" : Return Device.SetupTransfer(ConnectionId, Number)
            Case "TransferBlind" : Return Device.TransferBlind(ConnectionId, Number)
            Case Else : Return Device.TransferVM(ConnectionId, Number)
        End Select
    End Function

    ''' <summary>
    ''' The id of the first connection in one of the given states, or "" when there is none.
    ''' </summary>
    Public Function GetConnectionId(ByVal sState As String) As String Implements IDeviceTelephony.GetConnectionId
        Dim sConnectionId As String = ""
        If GetConnection(sConnectionId, sState) Is Nothing Then Return ""
        Return sConnectionId
    End Function
#End Region

#Region "Calls"
    ''' <summary>
    ''' Replaces the connection's Actions with those that fit its state, e.g. Answer and Deflect
    ''' while it rings.
    ''' </summary>
    Private Sub AddCallActions(ByVal xConnection As dbPacket)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.AddCallActions")
        Resume Next
L1:
        Dim sCommands As String
        Dim sTel As String = xConnection.Value("Call\CalledContact\Tel")

        If UCase(xConnection.Value("Direction")) = "I" Then sTel = xConnection.Value("Call\CallerContact\Tel")
        Select Case UCase(xConnection.Value("State"))
            Case "", "CLEARED" : sCommands = ""
            Case "RINGING" : sCommands = "Answer,Deflect"
            Case "CONNECTED" : sCommands = "Hold,Transfer,Conference,Hangup"
            Case "HELD", "HELDXFER" : sCommands = "Unhold,Hangup"
            Case Else : sCommands = "Hangup"
        End Select

        xConnection.Remove("Actions")
        If Len(sCommands) = 0 Then Exit Sub
        Dim xActions As dbPacket = xConnection("Actions", True)
        For Each sCommand As String In sCommands.Split(",")
            xActions.Append(GetAction(sCommand, sTel, xConnection.Id))
        Next
    End Sub

    ''' <summary>
    ''' Records a finished call in the device log, which GetProperty("Log") returns.
    ''' </summary>
    Private Sub WriteActivity(ByVal oConnection As Connection)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.WriteActivity")
        Resume Next
L1:
        If oConnection Is Nothing Then Exit Sub
        AppendLog(QT("Call", False) & ": " & oConnection.Direction & " " & oConnection.Value("Call\CallerContact\Tel") _
                  & " > " & oConnection.Value("Call\CalledContact\Tel") & ", " & oConnection.DurationTotal & " s" _
                  & IIf(IsTrue(oConnection.Value("Missed")), ", " & QT("missed", False), ""), oConnection.Value("AccountId"))
    End Sub

    ''' <summary>
    ''' Puts a contact found for a caller or called number on the call's Call\sTag and posts the
    ''' whole call as an update, unless the call has ended or that party has changed meanwhile, so
    ''' the call keeps its CallHash and Ringing entries. ClassType CI keeps PostConnectionEvent from
    ''' looking the same party up again.
    ''' </summary>
    Private Sub PostContactEvent(ByVal sDeviceId As String, ByVal sHostId As String, ByVal sTel As String, ByVal sTag As String, ByVal xContact As dbPacket)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.PostContactEvent")
        Resume Next
L1:
        ' The call is read and posted under the connections' lock, so that no account event
        ' changes it in between.
        SyncLock Connections.SyncRoot
            Dim Vars As dbPacket = GetConnectionFromHostId(sHostId).Clone("")
            If Vars.Value("Call\" & sTag & "\Tel") <> sTel Then Exit Sub
            Dim xFound As dbPacket = xContact.Clone(sTag)

            xFound.Value("Tel") = sTel
            xFound.Value("DeviceId") = sDeviceId
            xFound.Value("ClassType") = "CI"
            ' The call's actions are worked out again as it is posted.
            Vars.Remove("Actions")
            Vars("Call", True).Remove(sTag)
            Vars("Call", True).Append(xFound)
            PostConnectionEvent(sHostId, "UPDATE", Vars)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forwards an account's meeting events; a removed meeting arrives as CLEARED.
    ''' </summary>
    Private Sub Account_MeetingEvent(ByVal Packet As dbPacket)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Account_MeetingEvent")
        Resume Next
L1:
        PostMeetingEvent(Packet.Value("MeetingId"), IIf(UCase(Packet.Value("Event")) = "MEETINGREMOVE", "CLEARED", Packet.Value("State")), Packet.Clone)
    End Sub
#End Region

#Region "Pictures"
    ''' <summary>
    ''' A picture made from a name alone: its initials on a coloured square.
    ''' </summary>
    Private Function GetBasicThumbnail(ByVal sText As String) As Image
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.GetBasicThumbnail")
        Resume Next
L1:
        Dim sInitials As String = ""
        For Each sWord As String In WordsOnly(sText, True).Split(",")
            If Len(sInitials) < 2 Then sInitials &= Left(sWord, 1)
        Next
        Dim oBitmap As New Bitmap(96, 96)
        Dim objGraphics As Graphics = Graphics.FromImage(oBitmap)
        Dim oFont As New Font(FontFamily.GenericSansSerif, 32, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim oSize As SizeF = objGraphics.MeasureString(sInitials, oFont)
        objGraphics.Clear(Color.FromArgb(255, 64 + (Math.Abs(sText.GetHashCode) Mod 128), 96, 160))
        objGraphics.DrawString(sInitials, oFont, Brushes.White, (96 - oSize.Width) / 2, (96 - oSize.Height) / 2)
        objGraphics.Dispose()
        oFont.Dispose()
        Return oBitmap
    End Function

    ''' <summary>
    ''' The image scaled so that its longer side is iSize pixels.
    ''' </summary>
    Private Function GetThumbnailImage(ByVal pImage As Image, ByVal iSize As Integer) As Image
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.GetThumbnailImage")
        Resume Next
L1:
        Dim dScale As Double = iSize / Math.Max(pImage.Width, pImage.Height)
        Dim oBitmap As New Bitmap(Math.Max(1, CInt(pImage.Width * dScale)), Math.Max(1, CInt(pImage.Height * dScale)))
        Dim objGraphics As Graphics = Graphics.FromImage(oBitmap)
        objGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        objGraphics.DrawImage(pImage, 0, 0, oBitmap.Width, oBitmap.Height)
        objGraphics.Dispose()
        Return oBitmap
    End Function
#End Region

#Region "Contact cache"
    ''' <summary>
    ''' Taken by the cache thread while it builds and writes the cache, and by Load while it prunes
    ''' it, so that one of them at a time reads the accounts' records and writes ContactCache.zdb.
    ''' </summary>
    Private syncCache As Object = New Object

    ''' <summary>
    ''' Copies the contacts of every cached account into m_Cache, laid out as SearchCache reads it:
    ''' c&lt;AccountId&gt;\Contacts\Contact, each with an s packet holding ","-led upper-case
    ''' lists of its numbers (Tel), names (Who), company and mail words (What) and address words
    ''' (Where). The cache is written to ContactCache.zdb and built again every m_CacheMins until
    ''' Load or Unload resets m_CacheThread.
    ''' </summary>
    Private Sub Async_Cache(ByVal state As Object)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  CommonDevice.Async_Cache")
        Resume Next
L1:
        Dim iThread As Integer = Thread.CurrentThread.ManagedThreadId
        Dim xCache As dbPacket
        Dim xContacts As dbPacket
        Dim xRecord As dbPacket
        Dim rResult As dbResult
        Dim sLists(3) As String
        Dim iList As Integer
        Dim i As Integer

        m_CacheThread = iThread
        Do While m_CacheThread = iThread
            SyncLock syncCache
                ' A thread that Load or Unload has replaced meanwhile keeps its copy to itself.
                If m_CacheThread <> iThread Then Exit Sub
                xCache = m_Cache.Clone("Cache")
                For Each oDevice As IDeviceContacts In Accounts("IDeviceContacts")
                    If IsTrue(oDevice.GetProperty("Cached")) AndAlso oDevice.CacheStart("Contact").Success Then
                        xCache.Remove("c" & oDevice.Id)
                        xContacts = xCache("c" & oDevice.Id & "\Contacts", True)
                        rResult = oDevice.CacheRecord()
                        Do While rResult.Success
                            For Each xEntity As dbPacket In rResult.Entities
                                xRecord = xEntity.Clone("Contact")
                                xRecord.Remove("s")
                                sLists = {"", "", "", ""}
                                For Each xField As dbPacket In xRecord.SubPackets
                                    Select Case UCase(xField.Name)
                                        Case "TEL", "MOBILE", "PHONE", "HOME", "WORK", "FAX" : iList = 0
                                        Case "NAME", "FIRSTNAME", "LASTNAME", "CONTACTNAME", "CONTACT", "DISPLAYNAME" : iList = 1
                                        Case "COMPANY", "COMPANYNAME", "EMAIL", "DEPARTMENT", "TITLE" : iList = 2
                                        Case "ADDRESS", "STREET", "CITY", "TOWN", "STATE", "COUNTRY", "POSTCODE", "ZIP" : iList = 3
                                        Case Else : Continue For
                                    End Select
                                    If iList = 0 Then
                                        sLists(0) &= "," & DigitsOnly(xField.InnerText)
                                    ElseIf Len(WordsOnly(xField.InnerText, True)) > 0 Then
                                        sLists(iList) &= "," & WordsOnly(xField.InnerText, True)
                                    End If
                                Next
                                xRecord.Value("s\Tel") = sLists(0)
                                xRecord.Value("s\Who") = sLists(1)
                                xRecord.Value("s\What") = sLists(2)
                                xRecord.Value("s\Where") = sLists(3)
                                xContacts.Append(xRecord)
                            Next
                            rResult = oDevice.CacheRecord()
                        Loop
                        oDevice.CacheStop()
                    End If
                Next
                If m_CacheThread <> iThread Then Exit Sub
                m_Cache = xCache
                WriteCache()
            End SyncLock

            ' Waits in steps of a second, so a reset, or the program's end, ends the thread soon.
            For i = 1 To m_CacheMins * 60
                If m_CacheThread <> iThread OrElse Environment.HasShutdownStarted Then Exit Sub
                Thread.Sleep(1000)
            Next
        Loop
    End Sub

    Private Sub WriteCache()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  CommonDevice.WriteCache")
        Resume Next
L1:
        Dim vBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(m_Cache.OuterXml)
        Dim sFolder As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        Directory.CreateDirectory(sFolder)
        Dim cZipper As New GZipStream(New FileStream(sFolder & "\ContactCache.zdb", FileMode.Create), CompressionMode.Compress, False)
        cZipper.Write(vBytes, 0, vBytes.Length)
        cZipper.Close()
    End Sub
#End Region

End Class
