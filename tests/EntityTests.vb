''' <summary>
''' Tests the entity list and the single entity against change notices. First the list is fed
''' packets directly through HandleEvent, and its Added, Updated and Removed events are logged in
''' order; then it is looked up by field and by filter, and sorted. Next a list and a single record
''' are attached to a Session connected to a LoopbackServer. The server writes notices tagged with
''' monitor ids, and the test reads back what disposal sends to the server. Session notices are
''' handled on another thread, so those parts collect events in concurrent queues and poll with
''' WaitFor.
''' </summary>
Public Class EntityTests

    ''' <summary>
    ''' Builds a notice in the shape HandleEvent reads: an Id plus a Values sub-packet, which is
    ''' present even when sValues is empty.
    ''' </summary>
    Private Shared Function Notice(ByVal sId As String, ByVal sValues As String) As dbPacket
        Dim xNotice As New dbPacket("Packet", "Id=" & sId)
        xNotice.Append(New dbPacket("Values", sValues))
        Return xNotice
    End Function

    <Fact>
    Public Sub EntitiesFollowNotificationsAndEndTheirMonitor()
        Dim oList As New Entities()
        Dim sLog As New List(Of String)
        AddHandler oList.Added, Sub(sId, oEntity) sLog.Add("Added " & sId)
        AddHandler oList.Updated, Sub(sId, oEntity, sChanges) sLog.Add("Updated " & sId & " " & sChanges)
        AddHandler oList.Removed, Sub(sId) sLog.Add("Removed " & sId)
        oList.HandleEvent("ADD", Notice("1", "Id=1,Name=Ann,Team=Red"))
        ' An update for an unknown record adds it.
        oList.HandleEvent("UPDATE", Notice("2", "Id=2,Name=Ben,Team=Blue"))
        ' Updated carries the names of the changed fields, here "Name".
        oList.HandleEvent("UPDATE", Notice("1", "Name=Anna"))
        ' Nothing changed, nothing raised.
        oList.HandleEvent("UPDATE", Notice("1", "Name=Anna"))
        Assert.Equal("Anna", oList("1").Value("Name"))
        ' Id * updates every record.
        oList.HandleEvent("UPDATE", Notice("*", "Team=Green"))
        oList.HandleEvent("REMOVE", Notice("2", ""))
        ' Removing an unknown id raises nothing.
        oList.HandleEvent("REMOVE", Notice("9", ""))
        ' A notice without values is dropped.
        oList.HandleEvent("ADD", New dbPacket("Packet", "Id=3"))
        Assert.Equal({"Added 1", "Added 2", "Updated 1 Name", "Updated 1 Team", "Updated 2 Team", "Removed 2"}, sLog.ToArray)

        oList.HandleEvent("ADD", Notice("4", "Id=4,Name=Cy,Team=Green"))
        ' Lookup by field and value ignores case in both.
        Assert.Equal("4", oList("name", "CY").Id)
        ' Every field of the filter must match; the case of values is ignored.
        Assert.Equal("1", oList(New dbFilter("Name=anna,Team=Green")).Id)
        Assert.Null(oList(New dbFilter("Name=Anna,Team=Red")))
        ' Descending by Name puts Cy (4) before Anna (1). FastSort sorts ascending unless told
        ' otherwise.
        oList.Sort("Name", False)
        Assert.Equal("4", oList.Cast(Of dbPacket).First.Id)
        oList.FastSort("Name")
        Assert.Equal("1", oList.Cast(Of dbPacket).First.Id)
        oList.FastSort("Name", False)
        Assert.Equal("4", oList.Cast(Of dbPacket).First.Id)

        ' Disposing ends the monitor on the server, once.
        Using oServer As New LoopbackServer
            Dim oSession As New Session("127.0.0.1", oServer.Port)
            oServer.Accept()
            Assert.True(WaitFor(Function() oSession.Connected))
            Dim oMonitored As New Entities(New dbPacket("Entities").XmlElement, oSession) With {.MonitorId = "M1"}
            Dim sHeard As New Concurrent.ConcurrentQueue(Of String)
            AddHandler oMonitored.Added, Sub(sId, oEntity) sHeard.Enqueue("Added " & sId)
            AddHandler oMonitored.Updated, Sub(sId, oEntity, sChanges) sHeard.Enqueue("Updated " & sId & " " & sChanges)
            AddHandler oMonitored.Removed, Sub(sId) sHeard.Enqueue("Removed " & sId)
            ' The session hands the list the notifications of its monitor, and no other's.
            oServer.Write("<Packet><Event>ADD</Event><MonitorId>M1</MonitorId><Id>7</Id><Values><Id>7</Id><Name>Gil</Name></Values></Packet>" &
                          "<Packet><Event>ADD</Event><MonitorId>M9</MonitorId><Id>8</Id><Values><Id>8</Id></Values></Packet>" &
                          "<Packet><Event>UPDATE</Event><MonitorId>M1</MonitorId><Id>7</Id><Values><Name>Gill</Name></Values></Packet>" &
                          "<Packet><Event>REMOVE</Event><MonitorId>M1</MonitorId><Id>7</Id></Packet>")
            Assert.True(WaitFor(Function() sHeard.Count = 3))
            Assert.Equal({"Added 7", "Updated 7 Name", "Removed 7"}, sHeard.ToArray)
            oMonitored.Dispose()
            ' The second Dispose sends nothing more, so a single read yields exactly one
            ' MonitorEnd.
            oMonitored.Dispose()
            Assert.Equal("<Packet><Command>MonitorEnd</Command><MonitorId>M1</MonitorId></Packet>", oServer.ReadText())
            oServer.Write("<Packet><Event>ADD</Event><MonitorId>M1</MonitorId><Id>9</Id><Values><Id>9</Id></Values></Packet>")
            ' One second of waiting shows the disposed list no longer hears its monitor.
            Assert.False(WaitFor(Function() sHeard.Count > 3, 1))
            oSession.Close()
        End Using
    End Sub

    <Fact>
    Public Sub EntityUpdatesRemovesAndEndsItsMonitor()
        Using oServer As New LoopbackServer
            Dim oSession As New Session("127.0.0.1", oServer.Port)
            oServer.Accept()
            Assert.True(WaitFor(Function() oSession.Connected))
            ' The record holds the packet it was built from; Updated hands back that packet
            ' carrying the new Name.
            Dim oEntity As New Entity(New dbPacket("Contact", "Id=5,Name=Cy"), oSession) With {.MonitorId = "M2"}
            Dim sLog As New Concurrent.ConcurrentQueue(Of String)
            AddHandler oEntity.Updated, Sub(sId, oPacket, sChanges) sLog.Enqueue("Updated " & sId & " " & sChanges & " " & oPacket.Value("Name"))
            AddHandler oEntity.Removed, Sub(sId) sLog.Enqueue("Removed " & sId)
            ' The session hands the record the notifications of its monitor.
            oServer.Write("<Packet><Event>UPDATE</Event><MonitorId>M2</MonitorId><Id>5</Id><Values><Name>Cyd</Name></Values></Packet>" &
                          "<Packet><Event>REMOVE</Event><MonitorId>M2</MonitorId><Id>5</Id></Packet>")
            Assert.True(WaitFor(Function() sLog.Count = 2))
            Assert.Equal({"Updated 5 Name Cyd", "Removed 5"}, sLog.ToArray)
            oEntity.Dispose()
            Assert.Equal("<Packet><Command>MonitorEnd</Command><MonitorId>M2</MonitorId></Packet>", oServer.ReadText())
            oSession.Close()
        End Using
    End Sub
End Class
