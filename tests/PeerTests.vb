Imports System.Collections.Concurrent

Public Class PeerTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        HangupAll()
    End Sub

    <Fact>
    Public Sub PeersFollowTheWatchedHandset()
        Dev()
        Dim sId As String = "PhoneA:" & NumberB
        Using oPeers As New Peers
            Dim sHeard As New ConcurrentQueue(Of String)
            AddHandler oPeers.Updated, Sub(sPeerId, oUpdated, sChanges) sHeard.Enqueue(sPeerId & " " & sChanges & " " & oUpdated.Value("State"))
            Assert.True(oPeers.Add(sId, True).Success)
            Assert.Equal("DUPLICATE", oPeers.Add(sId, True).ErrorCode)
            ' A peer the account does not know is not valid and is not kept.
            Assert.Equal("NOENTITY", oPeers.Add("PhoneA:0000", True).ErrorCode)
            Dim oPeer As Peer = oPeers(sId)
            Assert.Equal("Bob's handset", oPeer.Value("Name"))
            Dev.MakeCall(NumberB)
            Assert.True(WaitFor(Function() sHeard.Any(Function(x) x.StartsWith(sId & " ") AndAlso x.Contains("State") AndAlso x.EndsWith(" RINGING"))))
            HangupAll()
            Assert.True(WaitFor(Function() oPeer.Value("State") = "ONHOOK"))
            Assert.NotNull(oPeer.Picture)
            ' Bob's handset has no photo, so the default one is shown; Alice's has one.
            Assert.Equal(0, oPeer.Photo.GetPixel(0, 0).A)
            Using oAlice As New Peer("PhoneB:" & NumberA, True)
                Assert.Equal(255, oAlice.Photo.GetPixel(0, 0).A)
            End Using
            Assert.Equal(255, New Peer("PhoneB:" & NumberA).Photo.GetPixel(0, 0).A)
            ' The peers are enumerated as they were, whatever is added or removed meanwhile.
            For Each oListed As Peer In oPeers
                oPeers.Remove(oListed.Id)
                oPeers.Add(oListed.Id)
            Next
            Assert.True(oPeers.Remove(sId).Success)
            Assert.Equal("NOENTITY", oPeers.Remove(sId).ErrorCode)
            Assert.Null(oPeers(sId))
        End Using
    End Sub

    <Fact>
    Public Sub Monitoring_StartsWithTheFirstPeerAndEndsWithTheLast()
        Dev()
        Dim sId As String = "PhoneB:" & NumberA
        Dim oFirst As New Peer(sId, True)
        Dim oSecond As New Peer(sId, True)
        Assert.Equal(2, PeerMonitorList(sId).Count)
        oFirst.Dispose()
        oFirst.Dispose()
        Assert.Equal(1, PeerMonitorList(sId).Count)
        Assert.False(PeerMonitorList(sId).PeersWithEvents.Any(Function(x) x Is oFirst))
        ' A peer without events leaves the count alone.
        Call New Peer(sId).Dispose()
        Assert.Equal(1, PeerMonitorList(sId).Count)
        oSecond.Dispose()
        Assert.False(PeerMonitorList.ContainsKey(sId))
        ' A peer without events is not monitored at all.
        Using oQuiet As New Peer(sId)
            Assert.True(oQuiet.Valid)
            Assert.False(PeerMonitorList.ContainsKey(sId))
        End Using
        Assert.False(New Peer("Nobody:1").Valid)
    End Sub
End Class
