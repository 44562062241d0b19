Public Class CallTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        HangupAll()
    End Sub

    <Fact>
    Public Sub CallAnswerHoldHangupWithCallerIdentified()
        Using oEvents As New Events
            Dev.GetDevice("Directory").SetProperty("ActivityShow", "1")
            Dim rCall As dbResult = Dev.MakeCall(NumberB)
            Assert.True(rCall.Success, rCall.OuterXml)
            Dim oRinging As Connection = Conn("Ringing")
            Assert.Equal("Inbound", oRinging.Direction)
            ' The caller's number is found in the company directory, put on the call and posted;
            ' the call keeps the hash and ringing device that its account's event gave it.
            Dim xFound As dbPacket = oEvents.Wait("CONNECTIONUPDATE", Function(x) x.Id = oRinging.Id AndAlso x.Value("Call\CallerContact\Name") = "Alice Archer")
            Dev.GetDevice("Directory").SetProperty("ActivityShow", "0")
            ' The directory's own actions on the caller are whole DeviceAction calls.
            Assert.Contains(xFound("Call\CallerContact\Actions").SubPackets.Cast(Of dbPacket), Function(x) x.Value("Action") Like "DeviceAction(*,Action=Dial,ContactId=*)")
            Assert.Equal("RINGING:" & NumberA & ":LOCAL", xFound.Value("CallHash"))
            Assert.Equal("Alice Archer", Dev.GetConnection(oRinging.Id).Value("Call\CallerContact\Name"))
            Assert.Equal("RINGING:" & NumberA & ":LOCAL", Dev.GetConnection(oRinging.Id).Value("CallHash"))
            Assert.Equal(oRinging.HostId, Dev.GetConnection(oRinging.Id).Value("Ringing\dev" & NumberB & "\Connection"))
            Assert.False(Dev.GetConnection(oRinging.Id).HasSubPacket("Ringing\dev"))
            Assert.True(Dev.Answer(oRinging.Id).Success)
            Assert.NotNull(Conn("Connected"))
            Assert.True(Dev.Hold(oRinging.Id).Success)
            Assert.Equal("HELD", Dev.GetConnection(oRinging.Id).State)
            Assert.True(Dev.Unhold(oRinging.Id).Success)
            Assert.True(Dev.Hangup(oRinging.Id).Success)
            Assert.True(WaitFor(Function() Dev.ConnectionsCount = 0))
            Assert.NotNull(oEvents.Wait("CONNECTIONREMOVE"))
            ' The finished call is in the log and in the merged history, newest first.
            Assert.Contains(CType(Dev.GetProperty("Log"), dbPacket).SubPackets.Cast(Of dbPacket), Function(x) x.Value("Data").StartsWith("Call: Inbound " & NumberA))
            Dim xCalls As dbPacket = Dev.GetCalls(New dbPacket("Filter"), 10, 1).Packet("Entities")
            Assert.StartsWith("Phone", xCalls.SubPacket(1).Value("Id"))
            Assert.True(xCalls.SubPacket(1).Value("Start") >= xCalls.SubPacket(xCalls.Count).Value("Start"))
        End Using
    End Sub

    <Fact>
    Public Sub Routing_RefusesMissingParametersWrongStatesAndUnknownCalls()
        Assert.Equal("MISSINGPARAMETER", Dev.Answer("").ErrorCode)
        Assert.Equal("NODESTINATION", Dev.MakeCall("").ErrorCode)
        Assert.Equal("NODESTINATION", Dev.Deflect("x", "").ErrorCode)
        Assert.Equal("NOENTITY", Dev.Hangup("no-such-call").ErrorCode)
        Assert.Equal("MISSINGPARAMETER", Dev.AgentChangeState("4001", "").ErrorCode)
        Assert.Equal("COMMANDNOTSUPPORTED", Dev.RecordStart("x", "f.wav").ErrorCode)
        Dev.MakeCall(NumberB)
        ' A call named by its id is passed on whatever its state, and the account refuses it.
        Assert.Equal("WRONGSTATE", Dev.Hold(Conn("Ringing").Id).ErrorCode)
        ' An unreachable number is refused by the account, which also reports an ERROR.
        Using oEvents As New Events
            Assert.Equal("NODESTINATION", Dev.MakeCall("0999 000 111").ErrorCode)
            Assert.Contains("0999000111", oEvents.Wait("ERROR").Value("Text"))
        End Using
    End Sub

    <Fact>
    Public Sub Tracking_SetsDirectionSlotsHashAndActiveIds()
        Using oEvents As New Events
            Dev.MakeCall(NumberB)
            Dim oRinging As Connection = Conn("Ringing")
            Dim oOut As Connection = Conn("Ringback")
            Assert.Equal("Outbound", oOut.Direction)
            Assert.Equal(oRinging.Id, Dev.RingingConnectionId)
            Assert.Equal(oRinging.Id, Dev.ActiveConnectionId)
            ' Only the ringing side carries a call hash and the ringing device. The called number
            ' is the handset's own, so the hash names it LOCAL.
            Dim xRing As dbPacket = oEvents.Wait("CONNECTIONUPDATE", Function(x) x.Id = oRinging.Id AndAlso x.Value("CallHash") = "RINGING:" & NumberA & ":LOCAL")
            Assert.NotNull(xRing)
            Assert.Equal(oRinging.Id, xRing.Value("Ringing\dev" & NumberB & "\Connection"))
            Assert.Equal("Answer,Deflect", String.Join(",", oRinging.SubPacket("Actions").SubPackets.Cast(Of dbPacket).Select(Function(x) x.Value("Text"))))
            ' A 32-character id is read as the hyphenated Guid.
            Assert.NotNull(Dev.GetConnection(oRinging.Id.Replace("-", "")))
            Assert.Equal(2, Dev.ConnectionsCount)
            Dim iIndex As Integer = Dev.ConnectionIndex(oRinging.Id)
            Assert.Equal(oRinging.Id, Dev.GetConnection(iIndex).Id)
            Assert.Equal(oRinging.Id, Dev.GetConnectionId("Ringing"))
            Dev.SetConnectionValue(oRinging.Id, "Note", "vip")
            Assert.Equal("vip", Dev.GetConnectionValue(oRinging.Id, "Note"))
            Assert.Equal("vip", Dev.GetConnectionFromHostId(oRinging.HostId).Value("Note"))

            Dev.Answer(oRinging.Id)
            Assert.Equal(oRinging.Id, Dev.ConnectedConnectionId)
            Assert.Equal("0", Dev.GetConnection(oRinging.Id).Value("Missed"))
            Dev.Hangup(oRinging.Id)
            ' The last call to clear carries Reset.
            Assert.NotNull(oEvents.Wait("CONNECTIONREMOVE", Function(x) x.Value("Reset") = "1"))
            ' A cleared slot is reused before the list grows, while other calls keep the list, and
            ' starts as a new one does: a call that rings unanswered there is logged as missed.
            Dev.MakeCall(NumberB)
            Dim sFirst As String = Conn("Ringing").Id
            Dev.MakeCall(NumberA)
            Assert.True(WaitFor(Function() Dev.ConnectionsCount = 4))
            Dev.Hangup(sFirst)
            Assert.True(WaitFor(Function() Dev.ConnectionsCount = 2))
            Dim iMissed As Integer = CType(Dev.GetProperty("Log"), dbPacket).SubPackets.Cast(Of dbPacket).Count(Function(x) x.Value("Data").EndsWith("missed"))
            Dev.MakeCall(NumberB)
            Assert.True(WaitFor(Function() Dev.ConnectionsCount = 4))
            Assert.Equal("RINGBACK", Dev.GetConnection(1).State)
            Dim oAgain As Connection = Dev.GetConnection(2)
            Assert.Equal("RINGING", oAgain.State)
            Assert.Equal("1", oAgain.Value("Missed"))
            Assert.True(oAgain.HasValue("Start"))
            Dev.Hangup(oAgain.Id)
            Assert.True(WaitFor(Function() Dev.ConnectionsCount = 2))
            Assert.Equal(iMissed + 2, CType(Dev.GetProperty("Log"), dbPacket).SubPackets.Cast(Of dbPacket).Count(Function(x) x.Value("Data").EndsWith("missed")))
        End Using
    End Sub

    <Fact>
    Public Sub Transfers_ConsultCompleteCancelAndConference()
        WithAccount(HandsetC, Sub()
                                  ' A calls B; A consults C and hands B over to C.
                                  Dev.MakeCall(NumberB)
                                  Dim sB As String = Conn("Ringing").Id
                                  Dev.Answer(sB)
                                  ' A's call is reported first, so it holds the first slot.
                                  Dim sAB As String = Dev.GetConnection(1).Id
                                  Dim rConsult As dbResult = Dev.SetupTransfer(sAB, NumberC)
                                  Assert.True(rConsult.Success, rConsult.OuterXml)
                                  Dim sAC As String = rConsult("ConnectionId")
                                  Assert.Equal("HELDXFER", Dev.GetConnection(sAB).State)
                                  Assert.Equal(sAB, Dev.GetHeldConnectionId(sAC))
                                  Dev.Answer(Conn("Ringing").Id)
                                  Using oEvents As New Events
                                      Assert.True(Dev.TransferComplete(sAB, sAC).Success)
                                      Assert.NotNull(oEvents.Wait("CONNECTIONCOMPLETE"))
                                  End Using
                                  Assert.True(WaitFor(Function() Dev.ConnectionsCount = 2))
                                  Assert.Equal(NumberC, Dev.GetConnection(sB).Value("Call\CallerContact\Tel"))
                                  HangupAll()

                                  ' A consults C and goes back to B.
                                  Dev.MakeCall(NumberB)
                                  sB = Conn("Ringing").Id
                                  Dev.Answer(sB)
                                  sAB = Dev.GetConnection(1).Id
                                  sAC = Dev.SetupTransfer(sAB, NumberC)("ConnectionId")
                                  Assert.True(Dev.TransferCancel(sAB, sAC).Success)
                                  Assert.True(WaitFor(Function() Dev.ConnectionsCount = 2))
                                  Assert.Equal("CONNECTED", Dev.GetConnection(sAB).State)

                                  ' A conferences C in: the held call is taken back and both stay.
                                  sAC = Dev.SetupConference(sAB, NumberC)("ConnectionId")
                                  Assert.Equal("HELD", Dev.GetConnection(sAB).State)
                                  Dev.Answer(Conn("Ringing").Id)
                                  Assert.True(Dev.ConferenceComplete(sAB, sAC).Success)
                                  Assert.Equal(sAC, Dev.GetConnection(sAB).Value("Conference"))
                                  Assert.Equal(4, Dev.ConnectionsCount)
                              End Sub)
    End Sub

    <Fact>
    Public Sub Transfers_BlindDeflectPickupAndVoicemail()
        WithAccount(HandsetC, Sub()
                                  ' B sends A's call on to C without consulting.
                                  Dev.MakeCall(NumberB)
                                  Dim sB As String = Conn("Ringing").Id
                                  Dev.Answer(sB)
                                  Assert.True(Dev.TransferBlind(sB, NumberC).Success)
                                  Dim oAtC As Connection = Conn("Ringing")
                                  Assert.Equal(NumberA, oAtC.Value("Call\CallerContact\Tel"))
                                  Assert.Equal(NumberC, oAtC.Value("Call\CalledContact\Tel"))

                                  ' C sends the ringing call on to B, and B's ringing call is picked up.
                                  Assert.True(Dev.Deflect(oAtC.Id, NumberB).Success)
                                  Dim oAtB As Connection = Conn("Ringing")
                                  Assert.Equal(NumberB, oAtB.Value("Call\CalledContact\Tel"))
                                  Assert.True(Dev.Pickup(NumberB).Success)
                                  Assert.True(WaitFor(Function() Dev.GetConnection(oAtB.Id) Is Nothing AndAlso Dev.RingingConnectionId = ""))
                                  HangupAll()

                                  ' B sends A to its voice mailbox: A stays connected to the mailbox.
                                  Dev.MakeCall(NumberB)
                                  sB = Conn("Ringing").Id
                                  Assert.True(Dev.TransferVM(sB, NumberB).Success)
                                  Assert.True(WaitFor(Function() Dev.ConnectionsCount = 1 AndAlso Dev.ConnectedConnectionId <> ""))
                              End Sub)
    End Sub

    <Fact>
    Public Sub DigitsRecordingFeaturesAndAgents()
        Dev.MakeCall(NumberB)
        Dim sB As String = Conn("Ringing").Id
        Dev.Answer(sB)
        Assert.True(Dev.SendDTMF(sB, "12").Success)
        Assert.Equal("12", Dev.GetConnection(sB).Value("Digits"))
        Using oEvents As New Events
            Assert.True(Dev.RecordSuspend(sB).Success)
            Assert.NotNull(oEvents.Wait("RECORDINGPAUSED"))
            Assert.True(Dev.RecordResume(sB).Success)
            Assert.NotNull(oEvents.Wait("RECORDINGRESUMED"))

            Assert.True(Dev.Feature("*78", "on").Success)
            Assert.Equal("ON", CType(Dev.GetProperty("Data"), dbPacket).Value("FeatureState"))

            ' An agent changes state only once logged in.
            Assert.Equal("WRONGSTATE", Dev.AgentChangeState("4001", "NotReady").ErrorCode)
            Assert.True(Dev.AgentLogin("4001", "Sales", "pw").Success)
            Assert.Equal("READY", Dev.GetProperty("AgentState"))
            Assert.True(Dev.AgentChangeState("4001", "NotReady").Success)
            Assert.Equal("NOTREADY", oEvents.Wait("AGENTSTATEUPDATE", Function(x) x.Value("AgentState") = "NOTREADY").Value("AgentState"))
            Assert.True(Dev.AgentLogout("4001", "Sales").Success)
            Assert.Equal("LOGGEDOUT", Dev.GetProperty("AgentState"))
        End Using
    End Sub

End Class
