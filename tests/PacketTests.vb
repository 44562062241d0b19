Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class PacketTests

    ''' <summary>
    ''' A translator as TranslatedDebugOutput calls it, late bound.
    ''' </summary>
    Private Class Upper
        ''' <summary>
        ''' The method is reached by late binding, so only its name and its string-in, string-out
        ''' shape matter. Upper-casing lets the debug-output test tell translated names apart from
        ''' values, which it leaves untranslated.
        ''' </summary>
        Public Function Translate(ByVal sText As String) As String
            Return UCase(sText)
        End Function
    End Class

    <Fact>
    Public Sub PacketsHoldTypedValuesByPathAndConvert()
        ' The constructor text is a comma-separated list of name=value pairs. A "||" inside a
        ' value reads back as a comma, so Ids holds "1,2" here.
        Dim xContact As New dbPacket("Contact", "Name=Ann,Ids=1||2")
        ' The doubled bar in the constructor text is what becomes the comma in the value read
        ' back.
        Assert.Equal("1,2", xContact.Value("Ids"))
        xContact.Value("Age") = 42
        xContact.Value("Born") = #1/2/1990 3:04:05 AM#
        xContact.Value("Home\City") = "Leeds"
        ' A number set through Value comes back as a Double. After the JSON round trip further
        ' down, the same field reads as the text "42".
        Assert.IsType(Of Double)(xContact.Value("Age"))
        Assert.Equal(#1/2/1990 3:04:05 AM#, xContact.Value("Born"))
        ' Path lookup ignores case: the field was set as "Home\City" and is read here as
        ' "home\city". The backslash separates the names of nested elements.
        Assert.Equal("Leeds", xContact.Value("home\city"))
        ' The second argument is returned only because the field does not exist.
        Assert.Equal("?", xContact.Value("Missing", "?"))
        ' The default property reads and writes text too.
        Dim sCity As String = xContact("Home\City")
        Assert.Equal("Leeds", sCity)
        xContact("Home\City") = "York"
        Assert.Equal("York", xContact.Value("Home\City"))
        ' An empty value removes the field unless forced.
        xContact.Value("Ids") = ""
        Assert.False(xContact.HasValue("Ids"))
        ' The True argument forces an empty value to be kept as an element instead of removing the
        ' field.
        xContact.Value("Ids", True) = ""
        Assert.True(xContact.HasValue("Ids"))
        xContact.Attribute("Kind") = "Person"
        ' Attribute names match without regard to case, as field paths do.
        Assert.Equal("Person", xContact.Attribute("kind"))

        ' The clone takes the given name and is independent of the source. Renaming a field value
        ' in the copy leaves the original's value as it was.
        Dim xCopy As dbPacket = xContact.Clone("Copy")
        xCopy.Value("Name") = "Bea"
        Assert.Equal("Ann", xContact.Value("Name"))
        Assert.Equal("Copy", xCopy.Name)

        ' JSON, base64 data and serialization bring the values back.
        xContact.Value("Note") = "Say ""hi""" & vbCrLf & vbTab & "C:\tmp"
        ' The note holds quotes, CR LF, a tab and backslashes. The JSON text must escape each of
        ' these and FromJson must undo them for the two values to match.
        Dim xJson As dbPacket = dbPacket.FromJson(xContact.ToJson)
        Assert.Equal("Ann", xJson.Value("Name"))
        Assert.Equal(xContact.Value("Note"), xJson.Value("Note"))
        Assert.Equal("42", xJson.Value("Age"))
        Dim xNested As dbPacket = dbPacket.FromJson("{""Home"": {""City"": ""Leeds\u0021"", ""Zip"": 12}, ""Ok"": true}")
        Assert.Equal("Leeds!", xNested.Value("Home\City"))
        Assert.Equal("12", xNested.Value("Home\Zip"))
        Assert.Equal("true", xNested.Value("Ok"))
        ' The bytes must survive the trip into text and back, including 250, which is above 127.
        xCopy.Data = New Byte() {1, 2, 250}
        Assert.Equal(New Byte() {1, 2, 250}, xCopy.Data)
        Using oStream As New MemoryStream
            Dim oFormatter As New BinaryFormatter
            ' The packet is wrapped in a result before serializing. After deserializing, the
            ' result's default property reads the nested value straight through that packet.
            oFormatter.Serialize(oStream, New dbResult("SUCCESS", xContact.Clone("")))
            oStream.Position = 0
            Assert.Equal("York", CType(oFormatter.Deserialize(oStream), dbResult)("Home\City"))
            ' A result or packet without an element comes back as one.
            oStream.SetLength(0)
            oFormatter.Serialize(oStream, New dbResult())
            oFormatter.Serialize(oStream, New dbPacket())
            oStream.Position = 0
            ' An empty result deserializes as not Success, and an empty packet as not Valid.
            ' Neither deserialization throws.
            Assert.False(CType(oFormatter.Deserialize(oStream), dbResult).Success)
            Assert.False(CType(oFormatter.Deserialize(oStream), dbPacket).Valid)
        End Using
    End Sub

    <Fact>
    Public Sub MergeListsChangesAndAddsNestedPackets()
        Dim xCall As New dbPacket("Connection", "State=RINGING,Tel=200")
        Dim xUpdate As New dbPacket("Packet", "State=CONNECTED,Tel=200")
        ' The True argument makes the indexer create every missing element on the path, so the
        ' nested Name can be set in one step.
        xUpdate("Call\CallerContact\Name", True).InnerText = "Ann"
        ' Merge lists the top-level names that changed or were added. State changes from RINGING
        ' to CONNECTED, and Call is new. Tel is equal in both packets, so it is not listed.
        Assert.Equal("State,Call", xCall.Merge(xUpdate))
        Assert.Equal("Ann", xCall.Value("Call\CallerContact\Name"))
        ' Nested values merge into the packet already there and are listed by path.
        xUpdate.Value("Call\CallerContact\Name") = "Anna"
        xUpdate.Value("Call\CallerContact\Tel") = "201"
        ' Call already exists now, so the nested changes are merged into it and reported by their
        ' full paths instead of as "Call".
        Assert.Equal("Call\CallerContact\Name,Call\CallerContact\Tel", xCall.Merge(xUpdate))
        ' Merging the same update again changes nothing and returns "". The same holds with False
        ' as the second argument. A Nothing update also returns "" and does not throw.
        Assert.Equal("", xCall.Merge(xUpdate))
        Assert.Equal("", xCall.Merge(xUpdate, False))
        Assert.Equal("", xCall.Merge(Nothing))
        ' Values missing from the update are kept.
        Assert.Equal("200", xCall.Value("Tel"))
    End Sub

    <Fact>
    Public Sub PathsPositionsIdsSortAndEdits()
        Dim xList As New dbPacket("Entities")
        ' The Rank values are stored as text. That is why the sort below orders them as strings.
        For Each sRow As String In {"Id=b,Name=Bo,Rank=10", "Id=a,Name=Al,Rank=9", "Id=c,Name=Cy,Rank=100"}
            xList.Append(New dbPacket("Row", sRow))
        Next
        ' "!A" picks the child whose Id is "a". Id matching ignores case.
        Assert.Equal("Al", xList.Value("!A\Name"))
        ' SubPacket positions start at 1, so 3 is the third row appended.
        Assert.Equal("Cy", xList.SubPacket(3).Value("Name"))
        ' "#2" selects by position, again counting from 1, which gives the second row, whose Id is
        ' "a".
        Assert.Equal("a", xList("#2").Id)
        Assert.Equal(3, xList.Count)
        ' True sorts ascending by text, giving "10", "100", "9", which are the Ids b, c, a.
        xList.Sort("Rank", True)
        ' Child values are compared as text: "10" before "100" before "9".
        Assert.Equal("b,c,a", String.Join(",", xList.SubPackets.Cast(Of dbPacket).Select(Function(x) x.Id)))
        ' False sorts descending by Name: Cy, Bo, Al.
        xList.Sort("Name", False)
        Assert.Equal("c,b,a", String.Join(",", xList.SubPackets.Cast(Of dbPacket).Select(Function(x) x.Id)))
        ' FastSort orders ascending by Name: Al, Bo, Cy.
        xList.FastSort("Name")
        Assert.Equal("a,b,c", String.Join(",", xList.SubPackets.Cast(Of dbPacket).Select(Function(x) x.Id)))
        ' Insert at 0 places the row first, so it becomes SubPacket(1).
        xList.Insert(0, New dbPacket("Row", "Id=z"))
        Assert.Equal("z", xList.SubPacket(1).Id)
        ' A row can be removed by an Id path or by the packet itself. These two calls remove z and
        ' then a, leaving b and c.
        xList.Remove("!z")
        xList.Remove(xList.SubPacket(1))
        Assert.Equal("b,c", String.Join(",", xList.SubPackets.Cast(Of dbPacket).Select(Function(x) x.Id)))
        ' Rename changes only the element name. SubPackets with a name counts matching children
        ' without regard to case.
        xList.SubPacket(1).Rename("Item")
        Assert.Equal(1, xList.SubPackets("item").Count)
        ' GetIDs puts a comma after each Id, which leaves a trailing comma.
        Assert.Equal("b,c,", New dbPacketList(xList.XmlElement).GetIDs)
        Dim oRows As New dbPacketList(xList.XmlElement)
        oRows.Add(New dbPacket("Row", "Id=d,Name=Di"))
        ' Replace finds the row by Id without regard to case ("D" matches "d") and swaps in the
        ' new record. True allows an add when no row matches.
        oRows.Replace(New dbPacket("Row", "Id=D,Name=Dee"), True)
        Assert.Equal("Dee", oRows("d").Value("Name"))
        ' The two-argument indexer finds a row by a field value, ignoring case: "CY" matches "Cy".
        Assert.Equal("c", oRows("Name", "CY").Id)
        ' Remove reports True only when a row was actually removed. The second call finds nothing
        ' and returns False.
        Assert.True(oRows.Remove("c"))
        Assert.False(oRows.Remove("c"))
        ' Replace adds only when asked, and copies a record that another list holds.
        oRows.Replace(New dbPacket("Row", "Id=e"), False)
        Assert.Null(oRows("e"))
        Dim xOther As New dbPacket("Rows")
        xOther.Append(New dbPacket("Row", "Id=d,Name=Dot"))
        ' The record belongs to another list. Replace copies it, so that list still holds its
        ' single row afterwards.
        oRows.Replace(xOther.SubPacket(1), False)
        Assert.Equal("Dot", oRows("d").Value("Name"))
        Assert.Equal(1, xOther.Count)
        ' A list that changes under a For Each stops it.
        Assert.Throws(Of InvalidOperationException)(Sub()
                                                        For Each xRow As dbPacket In oRows
                                                            oRows.Remove(xRow.Id)
                                                        Next
                                                    End Sub)
        ' Ids and positions not yet there are made as items, an element set by path goes into the
        ' tree, and a part sorted on its own stays in its parent.
        Dim xHolder As New dbPacket("Holder")
        ' "!k" with True creates a row with that Id. "#5" past the end adds a single row rather
        ' than padding the list to five, as the two names left after sorting show.
        xHolder("List\!k", True).Value("Name") = "Kay"
        xHolder("List\#5", True).Value("Name") = "Al"
        Assert.Equal("Kay", xHolder.Value("List\!K\Name"))
        ' Setting an element at "#1" replaces the first row, the one with Id k. That is why that
        ' row's name is missing from the sorted list.
        xHolder.XmlElement("List\#1") = New dbPacket("Row", "Id=j,Name=Jo").XmlElement
        xHolder("List").FastSort("Name")
        Assert.Equal("Al,Jo", String.Join(",", xHolder("List").SubPackets.Cast(Of dbPacket).Select(Function(x) x.Value("Name"))))
        Assert.False(New dbPacket().Valid)
        ' Equality compares content, so two packets built separately from the same text are equal.
        Assert.Equal(New dbPacket("x", "A=1"), New dbPacket("x", "A=1"))
    End Sub

    <Fact>
    Public Sub OutputsForDebuggingHideThePassword()
        Dim xUser As New dbPacket("User", "Name=Ann,password=secret")
        xUser.Value("Home\City") = "Leeds"
        xUser.Attribute("Id") = "5"
        ' Attributes come first and are marked with "!". Nested names are joined with ".". Fields
        ' are separated by ", ", and the password value is shown as "*".
        Assert.Equal("!Id=5, Name=Ann, password=*, Home.City=Leeds", xUser.DebugOutput)
        ' The names go through the translator, nested ones too; values do not.
        Assert.Equal("!ID=5, NAME=Ann, PASSWORD=*, HOME.CITY=Leeds", xUser.TranslatedDebugOutput(New Upper))
        ' With no translator, the output is the same as the untranslated one.
        Assert.Equal(xUser.DebugOutput, xUser.TranslatedDebugOutput(Nothing))
        ' DebugToPacket reverses the format: the dotted name becomes the nested path Home\City.
        Assert.Equal("Leeds", UCDatabase.DebugToPacket("Home.City=Leeds, Name=Ann").Value("Home\City"))
        ' Text before the first element is skipped, and the lookup "b" finds a nested element.
        Assert.Equal("Leeds", UCDatabase.StringToPacket("junk<a><b>Leeds</b></a>").Value("b"))
    End Sub

    <Fact>
    Public Sub SmallPacketsResultsRowsAndTexts()
        ' The empty name between the two commas is skipped rather than made into an element.
        Assert.Equal("<Fields><Name /><Tel /></Fields>", New dbFields("Name,,Tel").OuterXml)
        Dim oFields As New dbFields("Name,Tel")
        ' The second argument is stored as the field's Expression attribute.
        oFields.Add("Address\City", "Upper")
        Assert.Equal("Upper", oFields("Address\City").Attribute("Expression"))
        ' In "A=1=2" the value of A reads as "1", not "1=2". The bare "B" does not stop the parse.
        Assert.Equal("1", New dbFilter("A=1=2,B").Value("A"))
        ' The three-argument form stores the value under the field and the operator as an
        ' attribute on it.
        Assert.Equal(">", New dbFilter("Age", 5, ">").SubPacket("Age").Attribute("Operator"))
        ' True asks for descending order, which is written as Order="desc".
        Assert.Equal("desc", New dbSorts("Name", True).SubPacket("Name").Attribute("Order"))
        Assert.True(New dbEvents("Ring,Hangup").HasValue("Hangup"))
        ' The pair "5=7" becomes a Host element whose HostId is 7.
        Assert.Equal("7", New dbHosts("5=7").Value("Host\HostId"))
        ' ToString gives the inner XML only, so options with no values give "".
        Assert.Equal("<On>1</On>", New dbOptions("On=1").ToString)
        Assert.Equal("", New dbOptions().ToString)
        Assert.Equal("1,2", New dbValues("Ids=1||2").Value("Ids"))

        ' The result code matches without regard to case. The NOROWS code maps to a standard error
        ' text.
        Dim rFailure As New dbResult("Failure", "NOROWS")
        Assert.False(rFailure.Success)
        Assert.Equal("No matching items were found.", rFailure.ErrorText)
        ' A third argument replaces the standard error text for the code.
        Assert.Equal("Busy", New dbResult("FAILURE", "NOROWS", "Busy").ErrorText)
        ' "pending" in lower case still counts as Pending. A result with no arguments is not
        ' pending and has an empty error code.
        Assert.True(New dbResult("pending").Pending)
        Assert.False(New dbResult().Pending)
        Assert.Equal("", New dbResult().ErrorCode)
        Dim rRows As New dbResult("SUCCESS", UCDatabase.StringToPacket("<Packet><Entities><Row><Id>1</Id><Price>5</Price></Row></Entities></Packet>"))
        Assert.Equal("1", rRows.FirstEntity.Id)
        Dim oRow As dbRow = rRows.Rows()(0)
        ' Setting the value a row already holds does not mark the row as changed.
        oRow("Price") = "5"
        Assert.False(oRow.Changed)
        oRow("Price") = "6"
        ' Field names ignore case, so "price" overwrites the earlier change to "Price". The
        ' changed values then hold one element with the latest value, 7.
        oRow("price") = "7"
        Assert.True(oRow.Changed)
        Assert.Equal("<Values><Price>7</Price></Values>", oRow.ChangedValues.OuterXml)
        Assert.Equal(1, rRows.Rows.Count)

        ' GetText finds display text by category and key, and the key is matched without regard to
        ' case. An unknown key comes back as category-key, as "FieldType-money" shows, and an
        ' empty key gives "".
        Assert.Equal("Outside working hours", UCDatabase.GetText("Availability", "NotWorkTime"))
        Assert.Equal("On Call", UCDatabase.GetText("Availability", "ON CALL"))
        Assert.Equal("Deutsch", UCDatabase.GetText("Language", "deutsch"))
        Assert.Equal("FieldType-money", UCDatabase.GetText("FieldType", "money"))
        Assert.Equal("", UCDatabase.GetText("ErrorText", ""))

        ' The state is upper-cased and the direction "n" reads as "Internal". DurationTotal counts
        ' seconds since the UTC Start, so the 89 to 92 range allows for test delay.
        Dim oConnection As New Connection(New dbPacket("Connection", "State=held,Direction=n"))
        oConnection.Value("Start") = Now.ToUniversalTime.AddSeconds(-90)
        Assert.Equal("HELD", oConnection.State)
        Assert.Equal("Internal", oConnection.Direction)
        Assert.InRange(oConnection.DurationTotal, 89, 92)
        Assert.Equal("CONNECTIONUPDATE", DeviceEventType.ConnectionUpdate)
        ' A Nothing root gives Nothing. A leading backslash in the path is accepted.
        Assert.Null(XmlHelper.GetElement(Nothing, "a\b"))
        Assert.Equal("c", XmlHelper.GetElement(XmlHelper.StringToElement("<a><b><c/></b></a>"), "\b\c").Name)
    End Sub
End Class
