' Device is the class-level front for lookups that are spread across accounts: it searches a
' cached contact tree, builds the action list for an entity, and fans calendar, messaging, task
' and validation requests out to the account objects returned by Accounts for the matching
' interface. The contact search works on m_Cache alone. Most other requests either take the first
' successful account result or merge all results, prefixing each id with its account Id and a
' colon. A later call that carries such an id is routed back to that one account through
' GetDevice. Every method reports errors through DealError and then resumes at the next statement.
Partial Public Class Device
    Inherits MarshalByRefObject
    Implements Interfaces.IDevice, Interfaces.IDeviceCalendar, Interfaces.IDeviceContacts, Interfaces.IDeviceMessaging, Interfaces.IDeviceChat, Interfaces.IDeviceTasks, Interfaces.IDeviceTelephony, Interfaces.IDevicePeers, Interfaces.IDeviceMeeting, Interfaces.IDeviceVideo

#Region "Contacts"
    ''' <summary>
    ''' First picks candidate contacts with one XPath query on a single lead term, then keeps a
    ''' candidate only if it matches every telephone, who, what and where term, and stops after
    ''' MaxRows kept matches. Returns FAILURE/NOROWS when nothing survives the filters.
    ''' </summary>
    Public Function SearchCache(sAccountId As String, sType As String, xFilter As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.SearchCache
        On Error GoTo ErrorHandler

        Dim oResult As New dbPacket("Packet")
        Dim xMatches As dbPacket = oResult("Entities", True)
        Dim xMatch As dbPacket
        Dim iMatches As Integer = 1
        ' MaxRows defaults to 100. It is decremented only for kept matches, so with MaxRows=2 the
        ' loop exits right after the second kept contact; a value of 0 or less still keeps one
        ' match before exiting.
        Dim iMaxRows As Integer = xFilter.Value("MaxRows", 100)
        Dim sTels As String = xFilter.Value("Telephone")
        Dim sWhos As String = xFilter.Value("Who")
        Dim sWhats As String = xFilter.Value("What")
        Dim sWheres As String = xFilter.Value("Where")
        Dim sStarter As String
        Dim bTels As Boolean = Len(sTels) > 0
        Dim bWhos As Boolean = Len(sWhos) > 0
        Dim bWhats As Boolean = Len(sWhats) > 0
        Dim bWheres As Boolean = Len(sWheres) > 0
        Dim xContacts As dbPacket = m_Cache("c" & sAccountId)
        Dim oWatch As New Stopwatch

        ' Each non-empty term passes through DigitsOnly or WordsOnly before use. An empty term
        ' leaves its flag False, and the matching filter below is skipped.
        If bTels Then sTels = DigitsOnly(sTels, False)
        If bWhos Then sWhos = WordsOnly(sWhos, True)
        If bWhats Then sWhats = WordsOnly(sWhats, True)
        If bWheres Then sWheres = WordsOnly(sWheres, True)

        ' The filter's own access prefixes win, and m_Location's country values are the fallback.
        Dim sInternationalAccess As String = xFilter.Value("InternationalAccess", m_Location.Value("Country\InternationalAccess"))
        Dim sStdAccess As String = xFilter.Value("StdAccess", m_Location.Value("Country\StdAccess"))

        ' At most one prefix is removed, and only from the start of the whole telephone string,
        ' with the international prefix tried first. With InternationalAccess "00", "0044123"
        ' becomes "44123". An empty sTels never matches a non-empty prefix.
        If Len(sInternationalAccess) > 0 AndAlso Left(sTels, Len(sInternationalAccess)) = sInternationalAccess Then
            sTels = Mid(sTels, Len(sInternationalAccess) + 1)
        ElseIf Len(sStdAccess) > 0 AndAlso Left(sTels, Len(sStdAccess)) = sStdAccess Then
            sTels = Mid(sTels, Len(sStdAccess) + 1)
        End If

        ' RemoveEmptyEntries skips blank fields, so the lead is the first term in telephone, who,
        ' what, where order. With no telephone and who "smith,jo", the lead is "smith".
        sStarter = (sTels & "," & sWhos & "," & sWhats & "," & sWheres).Split({","c}, StringSplitOptions.RemoveEmptyEntries)(0) ' Just go with the first one as the lead
        oWatch.Start()
        ' Selects every Contacts child whose s node text contains the lead, with single quotes in
        ' the lead doubled first, and then steps back up to the contact itself. The loops below
        ' then re-check every term against the s sub-fields.
        For Each xMatch In xContacts.SubPackets("/c" & sAccountId & "/Contacts/*/s[contains(.,'" & Replace(sStarter, "'", "''") & "')]/..")
            iMatches += 1
            If bTels Then
                For Each sTel In sTels.Split(",")
                    ' A telephone term of six or more characters may match anywhere in s\Tel. A
                    ' shorter term must directly follow a comma, so it has to start one of the
                    ' comma-separated entries.
                    If Len(sTel) >= 6 Then
                        If InStr(xMatch.Value("s\Tel"), sTel) = 0 Then GoTo L_next
                    ElseIf InStr(xMatch.Value("s\Tel"), "," & sTel) = 0 Then
                        GoTo L_next
                    End If
                Next
            End If

            If bWhos Then
                For Each s In sWhos.Split(",")
                    ' Requiring a leading comma makes this a prefix match on each comma-separated
                    ' word. "smi" matches ",smith", but "mit" does not. The what and where loops
                    ' use the same rule.
                    If InStr(xMatch.Value("s\Who"), "," & s) = 0 Then GoTo L_next
                Next
            End If

            If bWhats Then
                For Each s In sWhats.Split(",")
                    If InStr(xMatch.Value("s\What"), "," & s) = 0 Then GoTo L_next
                Next
            End If

            If bWheres Then
                For Each s In sWheres.Split(",")
                    If InStr(xMatch.Value("s\Where"), "," & s) = 0 Then GoTo L_next
                Next
            End If

            xMatches.Append(xMatch)
            iMaxRows -= 1
            If iMaxRows <= 0 Then Exit For
' Target for any failed term test: the contact is skipped without being appended or counted
' against MaxRows.
L_next:
        Next
        oWatch.Stop()

        If xMatches.Count = 0 Then Return New dbResult("FAILURE", "NOROWS")
        Return New dbResult("SUCCESS", oResult)

' DealError records the message. Resume Next then continues after the failing statement, so the
' function can go on with partial or default values.
ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.SearchCache")
        Resume Next
    End Function
#End Region

#Region "General"

#Region "Actions"
    ''' <summary>
    ''' DEVICE entities get Consult and Transfer while a connected call exists and Dial otherwise,
    ''' plus Deflect and Pickup when something is ringing. USER entities get an empty list. Any
    ''' other type is handed to the account that GetDevice resolves from the entity Id.
    ''' </summary>
    Public Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket Implements Interfaces.IDevice.GetActions
        On Error GoTo ErrorHandler

        Dim oActions As dbPacket = New dbPacket("Actions")
        Dim oConn As Connection

        Select Case UCase(sEntityType)

            Case "DEVICE"
                'device line
                If GetDevice(oEntity.Id) IsNot Nothing Then Return New dbPacket()

                'Dial
                oConn = GetConnection("*", "CONNECTED")
                ' Both Consult and Transfer carry the connected call's Id, so they act on that
                ' call rather than placing a new one.
                If oConn IsNot Nothing AndAlso oConn.Valid Then
                    oActions.Append(GetAction("Consult", oEntity.Value("ShortName"), oConn.Id))
                    oActions.Append(GetAction("Transfer", oEntity.Value("ShortName"), oConn.Id))
                Else
                    oActions.Append(GetAction("Dial", oEntity.Value("ShortName")))
                End If

                'Deflect Pickup
                oConn = GetConnection("*", "RINGING")
                If oConn IsNot Nothing AndAlso oConn.Valid Then
                    oActions.Append(GetAction("Deflect", oEntity.Value("ShortName"), oConn.Id))
                End If
                ' Pickup depends on the entity's own State, while Deflect above depends on this
                ' device having a ringing connection. Both can be added together.
                If oEntity.Value("State") = "RINGING" Then
                    oActions.Append(GetAction("Pickup", oEntity.Value("ShortName")))
                    Return oActions
                End If
                Return oActions

            Case "USER"
                'user line
                Return oActions

            Case Else
                Dim oDevice As Interfaces.IDevice

                'the call is for a device that is a child of an account (the id is Digits@Provider)
                'just pass the request to that account
                oDevice = GetDevice(oEntity.Id)
                If oDevice Is Nothing Then Return New dbPacket
                ' The Id is rewritten on the clone rather than on oEntity. It keeps only the text
                ' after the first colon: "acct:2001" becomes "2001". An Id with no colon finds the
                ' appended colon and becomes empty.
                Dim xEntity As dbPacket = oEntity.Clone("")
                xEntity.Value("Id") = Mid(oEntity.Id, InStr(oEntity.Id & ":", ":") + 1)
                Return oDevice.GetActions(xEntity, sEntityType)
        End Select

        Return oActions

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.GetActions")
        Resume Next
    End Function

    ''' <summary>
    ''' Builds one action entry. GetAction("Consult","2001","c1") gives Action
    ''' "Consult(Destination=2001,ConnectionId=c1)" and Picture "Consult16". Spaces are removed from
    ''' the command for both, and the ConnectionId part is left out when sConnId is empty.
    ''' </summary>
    Private Function GetAction(ByVal sCommand As String, ByVal sShortName As String, Optional ByVal sConnId As String = "") As dbPacket
        On Error GoTo ErrorHandler

        Dim oAction As New dbPacket("Action")
        oAction.Value("Text") = sCommand
        oAction.Value("Action") = Replace(sCommand, " ", "") & "(Destination=" & sShortName & IIf(Len(sConnId) > 0, ",ConnectionId=" & sConnId, "") & ")"
        oAction.Value("Picture") = Replace(sCommand, " ", "") & "16"
        Return oAction

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.GetAction")
        Resume Next
    End Function

#End Region

#Region "ValidateDestination"
    ''' <summary>
    ''' Asks every IDevice account and keeps the numerically highest ValidationResult. With no
    ''' accounts it returns the enum's default zero value.
    ''' </summary>
    Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As Interfaces.ValidationResult Implements Interfaces.IDevice.ValidateDestination
        On Error GoTo ErrorHandler

        Dim iResult As Interfaces.ValidationResult
        Dim iAccountResult As Interfaces.ValidationResult
        Dim oDevice As Interfaces.IDevice

        For Each oDevice In Accounts("IDevice")
            iAccountResult = oDevice.ValidateDestination(sDestination, bStyleOnly)
            iResult = Math.Max(iAccountResult, iResult)
        Next

        Return iResult


ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.ValidateDestination")
        Resume Next
    End Function
#End Region

#End Region

#Region "Appearance"

    ''' <summary>
    ''' CacheStart, CacheRecord and CacheStop all report COMMANDNOTSUPPORTED at this level.
    ''' </summary>
    Public Function CacheStart(sType As String) As dbResult Implements Interfaces.IDeviceContacts.CacheStart
        On Error GoTo ErrorHandler

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.CacheStart")
        Resume Next
    End Function

    Public Function CacheRecord() As dbResult Implements Interfaces.IDeviceContacts.CacheRecord
        On Error GoTo ErrorHandler

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.CacheRecord")
        Resume Next
    End Function

    Public Function CacheStop() As dbResult Implements Interfaces.IDeviceContacts.CacheStop
        On Error GoTo ErrorHandler

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.CacheStop")
        Resume Next
    End Function

#End Region

#Region "Calendar"
    ''' <summary>
    ''' The first account that succeeds supplies the result. If none succeeds, the last account's
    ''' failure is returned, or a plain FAILURE when there are no calendar accounts.
    ''' </summary>
    Public Function GetAppointments(dFrom As Date, dTo As Date, iMaxRows As Integer) As dbResult Implements Interfaces.IDeviceCalendar.GetAppointments
        On Error GoTo ErrorHandler

        Dim oResult As dbResult = New dbResult("FAILURE")
        Dim oDevice As Interfaces.IDeviceCalendar

        'check for appointments on the calendar accounts
        For Each oDevice In Accounts("IDeviceCalendar")
            oResult = oDevice.GetAppointments(dFrom, dTo, iMaxRows)
            If oResult.Success Then Exit For
        Next

        Return oResult

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.GetAppointments")
        Resume Next
    End Function

#End Region

#Region "Messaging"
    ''' <summary>
    ''' A ThreadMessageId containing a colon sends the request to the single account GetDevice finds
    ''' for it. Without a colon, every messaging account is queried and the results are merged,
    ''' newest Sent first.
    ''' </summary>
    Public Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements Interfaces.IDeviceMessaging.GetMessages
        On Error GoTo ErrorHandler

        Dim oResult As dbResult = New dbResult("FAILURE")
        Dim sThreadMessageId As String = Filter.Value("ThreadMessageId")
        Dim oDevice As Interfaces.IDeviceMessaging = Nothing
        Dim oMessages As New dbPacket
        Dim oEntities As dbPacket = oMessages("Entities", True)
        Dim bPrimaryOnly As Boolean = False

        If InStr(sThreadMessageId, ":") > 0 Then
            'account has been specified
            oDevice = GetDevice(sThreadMessageId)

            ' Removes the account prefix and writes the result back into the caller's Filter, so
            ' the account sees its own id form. The caller's packet is changed too.
            sThreadMessageId = Mid(sThreadMessageId, InStr(sThreadMessageId & ":", ":") + 1)

            Filter.Value("ThreadMessageId") = sThreadMessageId
            oResult = oDevice.GetMessages(Filter, iMaxRows, iPageNo)
            oMessages = oResult.Packet
            oEntities = oMessages("Entities", True)
        Else
            'no account specified
            'search messages on all uc device accounts (UCDevice, SipDevice, RestDevice, ...)
            Dim oAccountResult As dbResult
            For Each oDevice In Accounts("IDeviceMessaging")

                'look for messages on internal device - once
                If InStr("devUC.device,devSip.device,devItp.device", oDevice.GetType.ToString, CompareMethod.Text) > 0 Then
                    If bPrimaryOnly Then Continue For
                    bPrimaryOnly = True
                End If

                oAccountResult = oDevice.GetMessages(Filter, iMaxRows, iPageNo)
                ' One success makes the overall result successful, and later failures no longer
                ' replace it. While no account has succeeded, each failure overwrites the previous
                ' one, so the last failure is returned.
                If oAccountResult.Success Then
                    oResult = oAccountResult

                    For Each oEntity As dbPacket In oAccountResult.Entities
                        ' Prefixing both ids with the account Id and a colon lets a later
                        ' GetMessages call take the single-account branch.
                        oEntity.Value("Id") = oDevice.Id & ":" & oEntity.Value("Id")
                        oEntity.Value("ThreadMessageId") = oDevice.Id & ":" & oEntity.Value("ThreadMessageId")
                        oEntities.Append(oEntity)
                    Next oEntity

                ElseIf (oResult.Success = False) Then
                    oResult = oAccountResult
                End If
            Next
            If oResult.Success = False Then Return oResult
        End If


        If oResult.Success Then
            'sort by newest sent to oldest
            oEntities.Sort("Sent", False)
            Return New dbResult("SUCCESS", oMessages)
        Else
            Return oResult
        End If

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.GetMessages")
        Resume Next
    End Function

    ''' <summary>
    ''' Works like the all-accounts branch of GetMessages: skips duplicate internal device types,
    ''' prefixes ids with the account Id and sorts by Sent descending. It has no single-account
    ''' route.
    ''' </summary>
    Public Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements Interfaces.IDeviceMessaging.GetThreads
        On Error GoTo ErrorHandler

        Dim oResult As dbResult = New dbResult("FAILURE")
        Dim oDevice As Interfaces.IDeviceMessaging
        Dim oAccountResult As dbResult
        Dim oThreads As New dbPacket
        Dim oEntities As dbPacket = oThreads("Entities", True)
        Dim bPrimaryOnly As Boolean = False

        For Each oDevice In Accounts("IDeviceMessaging")
            'look for messages on internal device - once
            If InStr("devUC.device,devSip.device,devItp.device", oDevice.GetType.ToString, CompareMethod.Text) > 0 Then
                If bPrimaryOnly Then Continue For
                bPrimaryOnly = True
            End If

            oAccountResult = oDevice.GetThreads(Filter, iMaxRows, iPageNo)
            If oAccountResult.Success Then
                oResult = oAccountResult

                For Each oEntity As dbPacket In oAccountResult.Entities
                    oEntity.Value("Id") = oDevice.Id & ":" & oEntity.Id
                    oEntity.Value("ThreadMessageId") = oDevice.Id & ":" & oEntity.Value("ThreadMessageId")
                    oEntities.Append(oEntity)
                Next oEntity

            ElseIf (oResult.Success = False) Then
                oResult = oAccountResult
            End If
        Next


        If oResult.Success Then
            'sort by newest sent to oldest
            oEntities.Sort("Sent", False)
            Return New dbResult("SUCCESS", oThreads)
        Else
            Return oResult
        End If

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.GetThreads")
        Resume Next
    End Function

#End Region

#Region "Tasks"
    ''' <summary>
    ''' Works like GetAppointments: the first successful task account wins, otherwise the last
    ''' failure or a plain FAILURE is returned.
    ''' </summary>
    Public Function GetTasks(dFrom As Date, dTo As Date, iMaxRows As Integer) As dbResult Implements Interfaces.IDeviceTasks.GetTasks
        On Error GoTo ErrorHandler

        Dim oResult As dbResult = New dbResult("FAILURE")
        Dim oDevice As Interfaces.IDeviceTasks

        'look for tasks on the task accounts
        For Each oDevice In Accounts("IDeviceTasks")
            oResult = oDevice.GetTasks(dFrom, dTo, iMaxRows)
            If oResult.Success Then Exit For
        Next
        Return oResult

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.GetTasks")
        Resume Next
    End Function
#End Region

#Region "Device Members"

    ''' <summary>
    ''' Returns at once when the number is shorter than m_MinSearchLen. Otherwise it queues
    ''' FindContactTel_Async on the thread pool and does not wait for it.
    ''' </summary>
    Private Sub FindContactTel(sTag As String, sTel As String, xContact As dbPacket)
        On Error GoTo ErrorHandler

        If Len(sTel) < m_MinSearchLen Then Return
        ' QueueUserWorkItem passes one state object, so the tag, the number and the contact clone
        ' go in an array, in that order, for the worker to unpack.
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf FindContactTel_Async, New Object() {sTag, sTel, xContact.Clone("")})
        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  CommonDevice.FindContactTel")
        Resume Next
    End Sub


#End Region

End Class
