' Keeps a list of entity XML elements under one node and keeps it in step with ADD, UPDATE and
' REMOVE packets passed to HandleEvent, raising Added, Updated or Removed for listeners. A list
' built with a session registers itself with that session through Follow. Dispose ends any monitor
' named by MonitorId and unregisters the list. The lookups scan the child elements, compare text
' case-insensitively and wrap the first match in a new Entity. FastSort rebuilds the element in
' sorted order and swaps it into place.
Imports System.Xml
Imports System.Drawing.Bitmap
Imports Microsoft.VisualBasic

Public Class Entities
    Inherits dbPacketList
    Implements IDisposable

    Event Added(ByVal sEntityId As String, ByVal _Entity As Entity)
    Event Updated(ByVal sEntityId As String, ByVal _Entity As Entity, ByVal sChanges As String)
    Event Removed(ByVal sEntityId As String)

    ''' <summary>
    ''' When non-empty and a session is set, disposal ends this monitor on the session; it is
    ''' assigned from outside this class.
    ''' </summary>
    Public MonitorId As String = ""
    Public Session As Session = Nothing

    Public Sub New(ByVal xNode As XmlElement, Optional ByVal _Session As Session = Nothing)
        MyBase.New(xNode)
        Session = _Session
        ' Registration here is undone by Dispose, which calls Follow with False.
        If Session IsNot Nothing Then Session.Follow(Me, True)
    End Sub

    Public Sub New()
        ' Starts from an empty packet named "Entities" and has no session, so disposing this list
        ' never contacts a session.
        MyBase.New(New dbPacket("Entities").XmlElement())
    End Sub

    ''' <summary>
    ''' Every event type reads the target Id from the packet first. ADD and UPDATE also need a valid
    ''' "Values" subpacket and return silently without one.
    ''' </summary>
    Friend Sub HandleEvent(ByVal sEventType As String, ByVal xPacket As dbPacket)
        On Error GoTo ErrorHandler
        ' This replaces the handler set on the line before, so a failing statement is skipped and
        ' the method carries on with the next one.
        On Error Resume Next

        Dim sId As String
        Dim _Entity As Entity = Nothing
        Dim sChanges As String = ""
        Dim xPackets As dbPacket = Nothing

        sId = xPacket.Value("Id")

        Select Case sEventType
            Case "UPDATE", "ADD"
                xPackets = xPacket("Values", False)
                If xPackets Is Nothing OrElse Not xPackets.Valid Then
                    Return
                End If

                _Entity = Me.Item(sId)

                ' An Id of "*" merges the values into every entity and raises Updated for each
                ' one, even when Merge reports no changes. It then returns before the second
                ' Select.
                If sId = "*" Then
                    Dim o As dbPacket
                    For Each o In Me
                        _Entity = New Entity(o)
                        sChanges = _Entity.Merge(xPackets)
                        RaiseEvent Updated(_Entity.Id, _Entity, sChanges)
                    Next
                    Return
                End If

                ' The event type is chosen by what the list holds, not by what was sent. An UPDATE
                ' for an unknown id appends the Values packet and is raised as ADD, and an ADD for
                ' a known id is merged and raised as UPDATE. The re-lookup finds the new entity
                ' only if Values carries an Id element.
                If _Entity Is Nothing Then
                    Me.Add(xPackets)
                    _Entity = Me.Item(sId)
                    sEventType = "ADD"
                Else
                    sChanges = _Entity.Merge(xPackets)
                    sEventType = "UPDATE"
                    ' An update that changes nothing raises no event.
                    If Len(sChanges) = 0 Then
                        Return
                    End If
                End If

            Case "REMOVE"
                ' Removed is raised only when Remove reports that something was deleted.
                If Not Me.Remove(sId) Then Return
        End Select

        ' Any other event type falls through both Selects and raises nothing.
        Select Case sEventType
            Case "ADD"
                RaiseEvent Added(sId, _Entity)
            Case "UPDATE"
                RaiseEvent Updated(sId, _Entity, sChanges)
            Case "REMOVE"
                RaiseEvent Removed(sId)
        End Select

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & "  @  Entities.HandleEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Ends the monitor and unfollows the session before Dispose(True) runs. Dispose(True) then
    ''' finds MonitorId already empty and does nothing more.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        On Error GoTo ErrorHandler
        On Error Resume Next

        If Len(MonitorId) > 0 And Session IsNot Nothing Then
            Call Session.dbMonitorEnd(MonitorId)
        End If
        MonitorId = ""
        If Session IsNot Nothing Then Session.Follow(Me, False)
        Dispose(True)
        GC.SuppressFinalize(Me)

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & "  @  Entities.Dispose")
        Resume Next
    End Sub

    ''' <summary>
    ''' This overload only ends the monitor; it leaves the session registration in place.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        On Error GoTo ErrorHandler
        On Error Resume Next

        If Len(MonitorId) > 0 And Session IsNot Nothing Then
            Call Session.dbMonitorEnd(MonitorId)
        End If
        MonitorId = ""

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & "  @  Entities.Dispose2")
        Resume Next
    End Sub

    'Return Entity with given Id
    Default Overloads Public ReadOnly Property Item(ByVal sId As String) As Entity
        Get
            On Error GoTo ErrorHandler
            On Error Resume Next
            Dim xNode As XmlElement

            If m_xNode Is Nothing Then Return Nothing

            ' Ids match regardless of case, so "abc" finds an element whose Id text is "ABC". The
            ' lock is taken on m_xNode, which serializes this scan with other code locking the
            ' same node.
            sId = UCase(sId)
            SyncLock m_xNode
                For Each xNode In m_xNode.ChildNodes
                    If UCase(XmlHelper.GetElement(xNode, "Id").InnerText) = sId Then
                        Return New Entity(New dbPacket(xNode))
                    End If
                Next
            End SyncLock
            Return Nothing

            Exit Property
ErrorHandler:
            Call DealError(Err().Description & "  @  Entities.Item2")
            Resume Next
        End Get
    End Property

    'Return an Entity with the given value for the given property
    Default Overloads Public ReadOnly Property Item(ByVal sName As String, ByVal sValue As String) As Entity
        Get
            On Error GoTo ErrorHandler
            On Error Resume Next
            Dim xNode As XmlElement
            Dim xChild As XmlElement

            If m_xNode Is Nothing Then Return Nothing

            SyncLock m_xNode
                For Each xNode In m_xNode.ChildNodes
                    ' A child element that is not found is passed over instead of being compared.
                    xChild = XmlHelper.GetElement(xNode, sName, False)
                    If xChild IsNot Nothing AndAlso UCase(xChild.InnerText) = UCase(sValue) Then
                        Return New Entity(New dbPacket(xNode))
                    End If
                Next
            End SyncLock
            Return Nothing

            Exit Property
ErrorHandler:
            Call DealError(Err().Description & "  @  Entities.Item3")
            Resume Next
        End Get
    End Property

    'Return an Entity that meet's the requirements of the given filter
    Default Overloads Public ReadOnly Property Item(ByVal Filter As dbFilter) As Entity
        Get
            On Error GoTo ErrorHandler
            On Error Resume Next
            Dim xEntity As XmlElement
            Dim xChild As XmlElement
            Dim o As dbPacket

            If m_xNode Is Nothing Then Return Nothing

            SyncLock m_xNode
                ' An entity matches only when every filter subpacket names a child whose text
                ' equals the subpacket's text, ignoring case. For example, with a filter of
                ' State=Online and Group=A, an entity with State "ONLINE" but no Group is skipped.
                ' A filter with no subpackets matches the first entity.
                For Each xEntity In m_xNode.ChildNodes
                    For Each o In Filter.SubPackets
                        xChild = XmlHelper.GetElement(xEntity, o.Name, False)
                        If xChild Is Nothing Then GoTo NextNode
                        If UCase(xChild.InnerText) <> UCase(o.ToString()) Then GoTo NextNode
                    Next

                    Return New Entity(New dbPacket(xEntity))
NextNode:
                Next
            End SyncLock
            Return Nothing

            Exit Property
ErrorHandler:
            Call DealError(Err().Description & "  @  Entities.Item4")
            Resume Next
        End Get
    End Property

    Public Overloads Sub Sort(ByVal sNodeName As String, Optional ByVal bAscending As Boolean = True)
        On Error GoTo ErrorHandler
        On Error Resume Next

        ' Passes straight to the base class sort.
        MyBase.Sort(sNodeName, bAscending)

        Exit Sub
ErrorHandler:
        Call DealError(Err().Description & "  @  Entities.Sort")
        Resume Next
    End Sub

    Public Sub FastSort(ByVal sNodeName As String, Optional ByVal bAscending As Boolean = True)
        ' Rebuilds the list from its text and replaces m_xNode with the new element, in its
        ' parent's tree where it has one. Sorting is by the element's text, so "10" comes before "9".
        Dim xDoc = Linq.XDocument.Parse(m_xNode.OuterXml)
        Dim root As Linq.XElement = xDoc.Root
        Dim xOrdered = From xItem In xDoc.Root.Elements Order By xItem.Element(sNodeName).Value
        ' Descending order reverses the ascending sequence instead of sorting a second time.
        root.ReplaceAll(From element In If(bAscending, xOrdered, xOrdered.Reverse) Select element)
        ' The sorted tree goes back to an XmlElement by serializing and reparsing it. Any
        ' reference still held to the old m_xNode keeps the unsorted order.
        Dim xSorted As XmlElement = XmlHelper.StringToElement(xDoc.ToString)
        If m_xNode.ParentNode IsNot Nothing Then m_xNode.ParentNode.ReplaceChild(xSorted, m_xNode)
        m_xNode = xSorted
    End Sub
End Class
