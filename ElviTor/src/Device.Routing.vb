' Routes requests aimed at the combined account object to the concrete account device that owns
' them. Entity, message and call ids use an "AccountId:LocalId" form. Telephony commands first
' resolve the Connection and use its AccountId. Messaging, delete and save split the prefix off
' the id, and GetDevice(sCommand, sDestination) picks an account by command and destination
' scoring. GetCalls and Search run over every account that implements the matching interface and
' merge the results, stamping each entity with its account prefix so later calls can be routed
' back. Most methods log errors through DealError and carry on instead of throwing.
Imports System.ComponentModel
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Runtime.Remoting
Imports System.Threading.Timer
Imports Interfaces
Imports System.Data.Common
Imports System.Xml.XPath
Imports System.Web
Imports System.Reflection


Partial Public Class Device
    Inherits MarshalByRefObject
    Implements IDevice, IDeviceMeeting, IDeviceCalendar, IDeviceContacts, IDeviceMessaging, IDeviceChat, IDeviceTasks, IDeviceTelephony, IDeviceVideo, IDevicePeers

    ''' <summary>
    ''' Places a conference from a call in the "Connected" state. Missing input, an unknown
    ''' connection or an account without telephony gives a FAILURE result with a reason code instead
    ''' of a device call.
    ''' </summary>
    Public Function SetupConference(ConnectionId As String, Number As String) As dbResult Implements IDeviceTelephony.SetupConference
        ' On entry, GoTo L1 jumps past the handler. On a runtime error, DealError logs the message
        ' tagged with the method name, and Resume Next continues with the statement after the
        ' failing one, so the call falls through to the next check rather than aborting. The same
        ' pattern recurs below.
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.SetupConference(" & Number & ")")
        Resume Next
L1:
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If Len(Number) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")

        ' GetConnection's second argument holds the accepted state names; here only connected
        ' calls qualify.
        Dim Conn As Connection = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        ' GetDevice(Conn) matches the connection's AccountId against the account ids, so the
        ' owning account carries out the command.
        Dim Device As IDeviceTelephony = GetDevice(Conn)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.SetupConference(ConnectionId, Number)
    End Function

    Public Function TransferCancel(ConnectionId As String, ConsultId As String) As dbResult Implements IDeviceTelephony.TransferCancel
        Dim Conn As Connection
        Dim Device As IDeviceTelephony

        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.TransferCancel")
        Resume Next
L1:
        ' The consult leg is tried first. If its State is TRANSFERING, the cancel goes to its
        ' account with only the consult id, and ConnectionId is not needed at all.
        Conn = GetConnection(ConsultId, "")
        If Not Conn Is Nothing AndAlso Conn.State = "TRANSFERING" Then
            Device = GetDevice(Conn)
            If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
            Return Device.TransferCancel(ConsultId, "")
        End If
        ' Otherwise the original call drives the cancel, so ConnectionId becomes mandatory and
        ' must be Held or HeldXfer.
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        Conn = GetConnection(ConnectionId, "Held,HeldXfer")
        If Conn Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        Device = GetDevice(Conn)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.TransferCancel(ConnectionId, ConsultId)
    End Function

    ''' <summary>
    ''' Both ids are required, but only the held original call is looked up and checked for state
    ''' here; the consult id is passed on to the owning account as given.
    ''' </summary>
    Public Function TransferComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDeviceTelephony.TransferComplete
        Dim Conn As Connection
        Dim Device As IDeviceTelephony

        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.TransferComplete")
        Resume Next
L1:
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If Len(ConsultId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Conn = GetConnection(ConnectionId, "Held,HeldXfer")
        If Conn Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Device = GetDevice(Conn)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.TransferComplete(ConnectionId, ConsultId)
    End Function

    ''' <summary>
    ''' Follows the same checks as TransferComplete, but asks the account to merge the two legs into
    ''' a conference.
    ''' </summary>
    Public Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDeviceTelephony.ConferenceComplete
        Dim Device As IDeviceTelephony
        Dim Conn As Connection

        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.ConferenceComplete")
        Resume Next
L1:
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If Len(ConsultId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Conn = GetConnection(ConnectionId, "Held,HeldXfer")
        If Conn Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Device = GetDevice(Conn)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.ConferenceComplete(ConnectionId, ConsultId)
    End Function

    Public Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult Implements IDeviceMessaging.SetRead
        Dim Device As IDeviceMessaging
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.SetRead")
        Resume Next
L1:
        ' The prefix of the message id picks the account, and the Mid expression hands it only the
        ' local part. For "acc1:42", InStr("acc1:42:", ":") is 5, so Mid starts at 6 and yields
        ' "42". The appended ":" keeps InStr from returning 0.
        Device = GetDevice("AccountId", sMessageId)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.SetRead(sEntityType, Mid(sMessageId, InStr(sMessageId & ":", ":") + 1), bRead)
    End Function

    Public Function Delete(sType As String, sEntityId As String) As dbResult Implements IDevice.Delete
        Dim Device As IDevice
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.Delete")
        Resume Next
L1:
        ' Routes by the id prefix like SetRead, so the account receives only its local entity id.
        Device = GetDevice("AccountId", sEntityId)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.Delete(sType, Mid(sEntityId, InStr(sEntityId & ":", ":") + 1))
    End Function

    Public Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult Implements IDevice.Save
        Dim Device As IDevice
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.Delete")
        Resume Next
L1:
        ' The account is chosen by the id prefix, but sEntityId is forwarded whole, prefix
        ' included.
        Device = GetDevice("AccountId", sEntityId)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.Save(sType, sEntityId, xValues)
    End Function

    ''' <summary>
    ''' Returns Nothing, not a dbResult, for an empty id, an unknown connection or an unknown
    ''' account. Here GetConnection is called without a state list.
    ''' </summary>
    Public Function GetHeldConnectionId(sConsultId As String) As String Implements IDeviceTelephony.GetHeldConnectionId
        Dim Device As IDeviceTelephony
        Dim Conn As Connection
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.GetHeldConnection")
        Resume Next
L1:
        If Len(sConsultId) = 0 Then Return Nothing
        Conn = GetConnection(sConsultId)
        If Conn Is Nothing Then Return Nothing

        Device = GetDevice(Conn)
        If Device Is Nothing Then Return Nothing
        Return Device.GetHeldConnectionId(sConsultId)
    End Function

    Public Function SendMessage(Destination As String, Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.SendMessage")
        Resume Next
L1:
        ' Destination may name several recipients separated by semicolons; each is trimmed and
        ' routed on its own, and blank entries are skipped.
        Dim Arr() As String = Destination.Split(";")
        Dim Entry As String
        Dim Device As IDeviceMessaging
        Dim Result As New dbResult("SUCCESS")
        Dim EntryResult As dbResult
        Dim ThreadId As String

        If Len(Destination) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
        If Packet Is Nothing OrElse Not Packet.Valid Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        EntryResult = New dbResult("FAILURE", "NOTAVAILABLE")
        ' An incoming thread id may carry an account prefix; only the text after the first colon
        ' is kept, so the device sees its own id.
        ThreadId = Packet("ThreadMessageId")
        If InStr(ThreadId, ":") <> 0 Then ThreadId = Mid(ThreadId, InStr(ThreadId, ":") + 1)

        For Each Entry In Arr
            Entry = Trim(Entry)
            If Len(Entry) > 0 Then
                Device = GetDevice("Message", Entry)
                If Not Device Is Nothing Then
                    ' A GUID is made only when no thread id came in, at the first routable
                    ' recipient. It is then reused for every later recipient, so all copies share
                    ' one thread.
                    If Len(ThreadId) = 0 Then ThreadId = GetGuid(False)
                    Packet("ThreadMessageId") = ThreadId
                    EntryResult = Device.SendMessage(Entry, Packet)
                    ' The prefix lets a later reply be routed back to this account. With several
                    ' recipients, Result keeps the last device's prefix.
                    Result.Packet("ThreadMessageId") = Device.Id & ":" & ThreadId
                    EntryResult.Packet("ThreadMessageId") = Device.Id & ":" & ThreadId
                Else
                    EntryResult = New dbResult("FAILURE", "NODESTINATION")
                End If
                ' A failure replaces the overall result unless it is merely pending while
                ' everything so far succeeded; once the overall result is a failure, any later
                ' failure replaces it. Example: A succeeds, B pending gives SUCCESS; A fails with
                ' NODESTINATION, B pending returns B's pending result. If every entry is blank,
                ' SUCCESS comes back and nothing is sent.
                If Not EntryResult.Success Then
                    If Not EntryResult.Pending Or Not Result.Success Then
                        Result = EntryResult
                    End If
                End If
            End If
        Next

        Return Result
    End Function

    Public Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult Implements IDeviceTelephony.SendDTMF
        Dim Device As IDeviceTelephony
        Dim Conn As Connection

        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.SendDTMF")
        Resume Next
L1:
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If Len(DTMF) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Device = GetDevice(Conn)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.SendDTMF(ConnectionId, DTMF)
    End Function

    ''' <summary>
    ''' Starting and stopping a recording are refused at this routing layer without any connection
    ''' lookup, while resume and suspend below are forwarded to the owning account.
    ''' </summary>
    Public Function RecordStart(ConnectionId As String, Filename As String) As dbResult Implements IDeviceTelephony.RecordStart
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordStop(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordStop
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordResume(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordResume
        Dim Device As IDeviceTelephony
        Dim Conn As Connection
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.RecordResume")
        Resume Next
L1:
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        ' Resume and suspend act only on a call that is currently connected.
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Device = GetDevice(Conn)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.RecordResume(ConnectionId)
    End Function

    Public Function RecordSuspend(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordSuspend
        Dim Device As IDeviceTelephony
        Dim Conn As Connection
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.RecordSuspend")
        Resume Next
L1:
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Device = GetDevice(Conn)
        If Device Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Return Device.RecordSuspend(ConnectionId)
    End Function

    ''' <summary>
    ''' Accepts a bare account id or a prefixed entity id. Left keeps the text before the first
    ''' colon: "acc1:42" gives "acc1", and "acc1" stays "acc1" because the appended colon sits at
    ''' position 5.
    ''' </summary>
    Public Function GetDevice(sDeviceId As String) As IDevice
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.GetDevice")
        Resume Next
L1:
        sDeviceId = Left(sDeviceId, InStr(sDeviceId & ":", ":") - 1)
        For Each Device As IDevice In Accounts("IDevice")
            If Device.Id = sDeviceId Then Return Device
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing connection or when no account's Id equals the connection's
    ''' AccountId.
    ''' </summary>
    Public Function GetDevice(Conn As Connection) As IDevice
        Dim sDeviceId As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.GetDevice2")
        Resume Next
L1:
        If Conn Is Nothing Then Return Nothing
        sDeviceId = Conn("AccountId")
        For Each Device As IDevice In Accounts("IDevice")
            If Device.Id = sDeviceId Then Return Device
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' ACCOUNTID, PHOTO, CREATECONTACT, CREATEAPPOINTMENT, SHOWPHONE and SHOWCONVERSATION can
    ''' return an account directly, by id or by ShortName. The remaining cases end in a scoring pass
    ''' over the accounts that implement CommandInterface.
    ''' </summary>
    Public Function GetDevice(sCommand As String, sDestination As String) As IDevice Implements IDevice.GetDevice
        Dim LastValid As ValidationResult
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.GetDevice3")
        Resume Next
L1:
        Dim Valid As ValidationResult
        Dim Force As Boolean = False
        Dim CommandInterface As String = "IDevice"
        Dim Device As IDevice = Nothing

        If Len(sDestination) > 0 Then
            Select Case UCase(sCommand)
                Case "ACCOUNTID"
                    ' Indexes the account list directly by the text before the first colon, with
                    ' no destination validation.
                    Return Accounts()(Left(sDestination, InStr(sDestination & ":", ":") - 1))

                Case "MAKECALL", "AGENT"
                    ' Call commands pass Force as True to ValidateDestination in the final pass
                    ' and restrict it to telephony accounts.
                    Force = True
                    CommandInterface = "IDeviceTelephony"

                Case "MESSAGE", "THREAD"
                    ' This loop only sets Device as a fallback; the final pass below overwrites it
                    ' whenever any account scores above Invalid.
                    For Each aDevice As IDevice In Accounts("IDeviceMessaging")
                        Valid = aDevice.ValidateDestination(sDestination, True)
                        If Valid > LastValid Then Device = aDevice
                    Next
                    CommandInterface = "IDeviceMessaging"

                Case "FEATURE"
                    For Each aDevice As IDevice In Accounts("IDeviceTelephony")
                        Valid = aDevice.ValidateDestination(sDestination, True)
                        If Valid > LastValid Then Device = aDevice
                    Next
                    CommandInterface = "IDeviceTelephony"

                Case "SETCONNECTIONDATA"
                    For Each aDevice As IDevice In Accounts("IDeviceTelephony")
                        ' Validates the fixed string "100" rather than sDestination, so the
                        ' fallback depends only on which telephony accounts accept that string.
                        Valid = aDevice.ValidateDestination("100", True)
                        If Valid > LastValid Then Device = aDevice
                    Next
                    CommandInterface = "IDeviceTelephony"

                Case "PHOTO"
                    ' Returns the first telephony account, in enumeration order, whose ShortName
                    ' is listed; if none matches, the scoring pass decides.
                    For Each aDevice As IDevice In Accounts("IDeviceTelephony")
                        Select Case UCase(aDevice.GetProperty("ShortName"))
                            Case "DEVUC.DEVICE", "DEVSIP.DEVICE", "DEVSIP2.DEVICE", "DEVEQUIPMENT.DEVICE", "DEVBTBC.DEVICE"
                                Return aDevice
                        End Select
                    Next

            End Select
        End If

        ' These commands are checked even when sDestination is empty, and each returns the first
        ' account of the listed kind.
        If UCase(sCommand) = "CREATECONTACT" Then
            For Each aDevice As IDevice In Accounts("IDeviceContacts")
                Select Case UCase(aDevice.GetProperty("ShortName"))
                    Case "DEVUC.DEVICE", "DEVSIP.DEVICE", "DEVSIP2.DEVICE", "DEVEQUIPMENT.DEVICE", "DEVBTBC.DEVICE"
                        Return aDevice
                End Select
            Next
        ElseIf UCase(sCommand) = "CREATEAPPOINTMENT" Then
            For Each aDevice As IDevice In Accounts("IDeviceCalendar")
                Select Case UCase(aDevice.GetProperty("ShortName"))
                    Case "DEVOUTLOOK.DEVICE"
                        Return aDevice
                End Select
            Next
        ElseIf UCase(sCommand) = "SHOWPHONE" Or UCase(sCommand) = "SHOWCONVERSATION" Then
            For Each aDevice As IDevice In Accounts("IDeviceTelephony")
                Select Case UCase(aDevice.GetProperty("ShortName"))
                    Case "DEVLYNC.DEVICE"
                        Return aDevice
                End Select
            Next
        End If

        ' The comparison is strict, so ties keep the earliest account. Example: X scores above
        ' Invalid and is taken; Y scores the same and X stays. With an empty destination,
        ' CommandInterface is still "IDevice", so every account is scored without Force.
        LastValid = ValidationResult.Invalid
        For Each aDevice As IDevice In Accounts(CommandInterface)
            Valid = aDevice.ValidateDestination(sDestination, Force)
            If Valid > LastValid Then
                Device = aDevice
                LastValid = Valid
            End If
        Next

        ' Nothing comes back when no account scored above Invalid and no earlier case set a
        ' fallback.
        Return Device
    End Function

    Private ReadOnly Property Accounts(Optional sInterface As String = Nothing) As AccountManagement
        Get
            ' Each read builds a new AccountManagement for the requested interface name, so every
            ' loop above enumerates a fresh instance.
            Return New AccountManagement(sInterface)
        End Get
    End Property

    ''' <summary>
    ''' Every telephony account receives the same filter, row limit and page number, so the merged
    ''' list can hold up to iMaxRows entries per account.
    ''' </summary>
    Public Function GetCalls(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  GetCalls")
        Resume Next
L1:
        Dim Result As New dbResult
        Dim CallPacket As dbPacket
        Dim ResultPacket As New dbPacket
        Dim ResultCalls As dbPacket = ResultPacket("Entities", True)
        ' Until the first success, a failing account's result is returned at once; after any
        ' success, later failures are ignored.
        Dim bContinue As Boolean = True

        For Each Device As IDeviceTelephony In Accounts("IDeviceTelephony")
            Result = Device.GetCalls(Filter, iMaxRows, iPageNo)
            If Result.Success Then
                For Each CallPacket In Result.Entities
                    ' Prefixing the id with the account id lets later calls on this entry be
                    ' routed back to the same account.
                    CallPacket("Id") = Device.Id & ":" & CallPacket.Id
                    CallPacket("AccountId") = Device.Id
                    ResultCalls.Append(CallPacket.Clone(""))
                Next
                ' When several accounts succeed, HideDuration comes from the last successful one.
                ResultPacket.Value("HideDuration") = Result("HideDuration")
                bContinue = False
            ElseIf bContinue Then
                Return Result
            End If
        Next

        ' Sorting by Start happens only when the last account's result carries a packet.
        If Not Result.Packet Is Nothing Then ResultCalls.Sort("Start", False)
        Return New dbResult("SUCCESS", ResultPacket)
    End Function

    Public Function Search(sType As String, Filter As dbPacket) As dbResult Implements IDevice.Search
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Search")
        Resume Next
L1:
        Dim ResultPacket As New dbPacket
        Dim ResultEntities = ResultPacket("Entities", True)
        Dim Result As dbResult

        Dim DeviceName As String = ""
        Dim bFound As Boolean = False

        ' Search cache
        For Each Device As IDeviceContacts In Accounts("IDeviceContacts")
            ' An account whose search fails keeps no earlier account's result.
            Result = New dbResult
            Dim AccountFilter As dbPacket = Filter
            ' Contains email in What property, where the cache also keeps the e-mail words
            If Filter.HasValue("Email") AndAlso UCase(Device.GetType.Name) <> "DEVICE" Then
                ' The filter is cloned so that the caller's filter and the other accounts still
                ' see the Email value.
                AccountFilter = New dbFilter(Filter.Clone(""))
                AccountFilter("What") = AccountFilter("Email")
                AccountFilter.Remove("Email")
            End If
            ' Accounts marked Cached are answered from the local cache keyed by account id,
            ' without calling the device.
            If IsTrue(Device.GetProperty("Cached")) Then
                Result = SearchCache(Device.Id, sType, AccountFilter)
            Else
                Result = Device.Search(sType, AccountFilter)
            End If

            If Result.Success Then
                bFound = True
                DeviceName = Device.GetProperty("Name")

                For Each Found As dbPacket In Result.Entities
                    ' Each hit is cloned before stamping, so the account's own result entities
                    ' stay untouched. Id and Photo get the account prefix so later entity and
                    ' photo requests route back.
                    Found = Found.Clone("")
                    Found("DisplayName") = GetDisplayName(Found)
                    Found("DeviceId") = Device.Id
                    Found("DeviceName") = DeviceName
                    Found("Id") = Device.Id & ":" & Found.Id
                    Found("Icon") = "\Accounts\" & Device.Id & "\Icon16"
                    If Found.HasValue("Photo") Then
                        Found.Value("Photo") = Device.Id & ":" & Found.Value("Photo")
                    End If

                    ResultEntities.Append(Found)
                Next
            End If
        Next

        ' NODATA is returned only when no account succeeded; a success with zero entities still
        ' counts as found.
        If bFound Then
            Search = New dbResult("SUCCESS", ResultPacket)
        Else
            Search = New dbResult("FAILURE", "NODATA")
        End If
    End Function

End Class
