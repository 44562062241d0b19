' Wraps an XML element whose child elements are records and gives list-style access to them as
' dbPacket objects: counting, lookup by position, by Id or by any field, sorting, adding,
' replacing and removing. Lookups by Id or by field compare values ignoring case and return the
' first match, or Nothing. Changes go straight into the wrapped element, and added or replacing
' packets are cloned first. Add, Replace, Remove and the Item lookups lock on that element. For
' Each goes through dbPacketEnumerator, which walks the children or an XPath selection and throws
' if the node count changes during the loop.
Option Strict Off
Option Explicit On
Public Class dbPacketList
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Root element whose children are the records. Every member reads or changes it directly, and
    ''' Add and Replace create it, named Packet, when it is Nothing.
    ''' </summary>
    Protected m_xNode As System.Xml.XmlElement
    ''' <summary>
    ''' Optional child-name filter, matched ignoring case, that Count and the enumerator use. Empty
    ''' means every element child is included, and a value starting with / is run by the enumerator
    ''' as an XPath query instead.
    ''' </summary>
    Protected m_Name As String = ""

    Public Sub New(ByVal xNode As System.Xml.XmlElement)
        MyBase.New()
        m_xNode = xNode
    End Sub

    Public Sub New(ByVal xNode As System.Xml.XmlElement, ByVal sName As String)
        MyBase.New()
        m_xNode = xNode
        m_Name = sName
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' The type "Packet" makes the enumerator yield dbPacket objects. m_Name is passed on so
        ' that For Each sees the same children Count counts, unless the name starts with /.
        Return New dbPacketEnumerator("Packet", m_xNode, m_Name)
    End Function

    Public ReadOnly Property Packet() As dbPacket
        Get
            ' Wraps the root element itself rather than one child, so the whole list is handled as
            ' a single packet.
            Return New dbPacket(m_xNode)
        End Get
    End Property
    '取得节点数
    Public ReadOnly Property Count() As Integer
        Get
            On Error GoTo ErrorHandler
            Dim i As Integer
            Dim iCount As Integer = 0
            ' Exit Property without an assignment leaves the default value, so Count returns 0
            ' when there is no root.
            If m_xNode Is Nothing Then
                Exit Property
            Else
                For i = 0 To m_xNode.ChildNodes.Count - 1
                    ' Only element children whose name matches m_Name are counted; text, comment
                    ' and other nodes are skipped. For example, children <Packet/>, a text node
                    ' and <Other/> with m_Name "packet" give 1.
                    If Len(m_Name) > 0 AndAlso UCase(m_xNode.ChildNodes(i).Name) <> UCase(m_Name) Then GoTo NextI
                    If m_xNode.ChildNodes(i).NodeType = System.Xml.XmlNodeType.Element Then
                        iCount = iCount + 1
                    End If
NextI:
                Next
            End If
            Count = iCount

ExitProc:
            Exit Property
ErrorHandler:
            DealError(Err.Description & "  @  dbPacketList.Count-Get")
            ' After DealError, Resume Next continues with the statement after the one that failed
            ' instead of leaving the property.
            Resume Next
        End Get
    End Property
    '获取ID列表
    Public ReadOnly Property GetIDs() As String
        Get
            On Error GoTo ErrorHandler
            GetIDs = ""
            Dim xItem As System.Xml.XmlElement
            Dim i As Integer
            ' Unlike Count, this ignores m_Name and takes the Id of every element child that has
            ' one, each followed by a comma. Ids 7 and 9 give "7,9,", and a list with no Ids gives
            ' an empty string.
            For i = 0 To m_xNode.ChildNodes.Count - 1
                If m_xNode.ChildNodes(i).NodeType = Xml.XmlNodeType.Element Then
                    xItem = XmlHelper.GetElement(m_xNode.ChildNodes(i), "Id", False)
                    If xItem IsNot Nothing Then
                        GetIDs = GetIDs & xItem.InnerText & ","
                    End If
                End If
            Next
ExitProc:
            Exit Property
ErrorHandler:
            DealError(Err.Description & "  @  dbPacketList.Count-Get")
            Resume Next
        End Get
    End Property
    '集合属性
    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As dbPacket
        Get
            On Error GoTo ErrorHandler
            If m_xNode Is Nothing Then
                Return Nothing
            End If
            SyncLock m_xNode
                ' The index counts every child node, text and comments included, and ignores
                ' m_Name, so positions here can differ from those seen by Count and For Each.
                Item = New dbPacket(m_xNode.ChildNodes(iIndex))
            End SyncLock
ExitProc:
            Exit Property
ErrorHandler:
            DealError(Err.Description & "  @  dbPacketList.Item")
            Resume Next
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal sId As String) As dbPacket
        Get
            On Error GoTo ErrorHandler
            ' Both sides are upper-cased, so the match ignores case. The first child whose Id
            ' element text matches is wrapped and returned, and Nothing means no match.
            sId = UCase(sId)
            SyncLock m_xNode
                Dim i As System.Collections.IEnumerator
                i = m_xNode.ChildNodes.GetEnumerator
                While i.MoveNext
                    Dim xItem As System.Xml.XmlElement = i.Current
                    Dim xId As System.Xml.XmlElement = XmlHelper.GetElement(xItem, "Id")
                    If xId IsNot Nothing AndAlso UCase(xId.InnerText) = sId Then
                        Item = New dbPacket(xItem)
                        Return Item
                    End If
                End While
            End SyncLock
            Return Nothing

ExitProc:
            Exit Property
ErrorHandler:
            DealError(Err.Description & "  @  dbPacketList.Item2")
            Resume Next
        End Get
    End Property
    '集合属性,加入字段限定
    Default Public ReadOnly Property Item(ByVal sKey As String, ByVal sValue As String) As dbPacket
        Get
            On Error GoTo ErrorHandler
            ' This is the same first-match search as the Id lookup, but on the field named sKey.
            ' For example, sKey "Name" with sValue "abc" matches a record whose Name text is
            ' "ABC".
            sValue = UCase(sValue)
            If m_xNode Is Nothing Then
                Return Nothing
            End If
            SyncLock m_xNode
                Dim i As System.Collections.IEnumerator
                i = m_xNode.ChildNodes.GetEnumerator
                While i.MoveNext
                    Dim xKey As System.Xml.XmlElement
                    Dim xItem As System.Xml.XmlElement = i.Current
                    xKey = XmlHelper.GetElement(xItem, sKey)
                    If xKey IsNot Nothing Then
                        If UCase(xKey.InnerText) = sValue Then
                            Item = New dbPacket(xItem)
                            Return Item
                        End If
                    End If
                End While
            End SyncLock
            Return Nothing

ExitProc:
            Exit Property
ErrorHandler:
            DealError(Err.Description & "  @  dbPacketList.Item3")
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' Orders the records in place, by the rules of dbPacket.Sort.
    ''' </summary>
    Public Sub Sort(ByVal sNodeName As String, Optional ByVal bAscending As Boolean = True)
        On Error GoTo ErrorHandler
        Dim Packet As New dbPacket
        Packet.XmlElement = m_xNode
        Packet.Sort(sNodeName, bAscending)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  dbPacketList.Sort")
        Resume Next
    End Sub

    Public Sub Add(ByVal Packet As dbPacket)
        On Error GoTo ErrorHandler
        If m_xNode Is Nothing Then
            m_xNode = XmlHelper.CreateElement("Packet")
        End If
        SyncLock m_xNode
            ' A deep copy is appended, so later edits to the caller's packet do not reach this
            ' list. Adding the same packet twice gives two records, because nothing checks for
            ' duplicates.
            m_xNode.AppendChild(Packet.XmlElement.Clone)
        End SyncLock


ExitProc:
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  dbPacketList.Add")
        Resume Next
    End Sub
    '更换节点.
    Public Sub Replace(ByVal Packet As dbPacket, ByVal bAdd As Boolean)
        On Error GoTo ErrorHandler
        Dim i As System.Collections.IEnumerator
        ' A Nothing or invalid packet is ignored without raising an error.
        If Packet Is Nothing OrElse Packet.Valid = False Then Exit Sub
        If m_xNode Is Nothing Then
            m_xNode = XmlHelper.CreateElement("Packet")
        End If
        ' Only the first child whose Id matches ignoring case is replaced, so Id "ab1" replaces a
        ' record with Id "AB1". With no match, bAdd decides whether the packet is appended or the
        ' list is left unchanged.
        Dim sId As String = UCase(Packet.Id)
        SyncLock m_xNode
            i = m_xNode.ChildNodes.GetEnumerator
            While i.MoveNext
                Dim xItem, xId As System.Xml.XmlElement
                xItem = i.Current
                xId = XmlHelper.GetElement(xItem, "Id")
                If xId IsNot Nothing Then
                    If UCase(xId.InnerText) = sId Then
                        ' The match is replaced by a clone, as the append below inserts one, so
                        ' another list holding Packet keeps it.
                        m_xNode.ReplaceChild(Packet.XmlElement.Clone, xItem)
                        ' Leaving from inside SyncLock still releases the lock.
                        Exit Sub
                    End If
                End If
            End While
            '没找到
            If bAdd Then m_xNode.AppendChild(Packet.XmlElement.Clone)

        End SyncLock

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  dbPacketList.Replace")
        Resume Next
    End Sub

    Public Function Remove(ByVal sId As String) As Boolean
        On Error GoTo ErrorHandler
        If m_xNode Is Nothing Then
            Return False
        End If
        Dim xId As System.Xml.XmlElement
        Dim i As System.Collections.IEnumerator
        sId = UCase(sId)
        SyncLock m_xNode
            i = m_xNode.ChildNodes.GetEnumerator
            While i.MoveNext
                Dim xItem As System.Xml.XmlElement = i.Current
                xId = XmlHelper.GetElement(xItem, "Id")
                If xId IsNot Nothing AndAlso UCase(xId.InnerText) = sId Then
                    m_xNode.RemoveChild(xItem)
                    ' Returning right after RemoveChild stops the loop before the enumerator moves
                    ' on over the changed child list, and it means only the first matching record
                    ' is removed.
                    Return True
                End If
            End While
        End SyncLock

        Return False

ErrorHandler:
        DealError(Err.Description & "  @  dbPacketList.Remove")
        Resume Next
    End Function

End Class
''' <summary>
''' Walks the XML children for For Each. It yields dbRow objects when built with type "Row" in any
''' case and dbPacket objects otherwise. The node count taken at construction is checked in each
''' MoveNext and Current call to detect nodes added or removed.
''' </summary>
Class dbPacketEnumerator
    Implements System.Collections.IEnumerator

    Private m_Type As String
    Private m_TotCount As Integer = 0
    ''' <summary>
    ''' -1 means before the first item. MoveNext advances it past nodes that do not match.
    ''' </summary>
    Private m_Position As Integer = -1
    Private m_xNode As System.Xml.XmlElement
    Private m_xList As System.Xml.XmlNodeList = Nothing
    Private m_Name As String = ""

    Public Sub New(ByVal sType As String, ByVal xNode As System.Xml.XmlElement, ByVal sName As String)
        On Error GoTo ErrorHandler

        m_Type = UCase(sType)
        m_xNode = xNode
        If m_xNode Is Nothing Then
            Exit Sub
        ElseIf Left(sName, 1) = "/" Then
            m_xList = m_xNode.SelectNodes(sName)
        Else
            m_Name = sName
            m_xList = m_xNode.ChildNodes
        End If
        ' This snapshot is what the later Count comparisons test against; with no list it stays 0.
        If m_xList IsNot Nothing Then m_TotCount = m_xList.Count
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  dbPacketEnumerator.New")
        Resume Next
    End Sub

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            On Error GoTo ErrorHandler
            If m_TotCount <> m_xList.Count Then
                On Error GoTo 0
                Throw New System.InvalidOperationException("Collection has changed during enumeration.")
            ElseIf m_Position >= m_TotCount Then
                On Error GoTo 0
                Throw New System.InvalidOperationException("Enumeration value is invalid.")
            ElseIf m_Type = "ROW" Then
                ' A new wrapper is built on every read, so two reads of Current give separate
                ' objects.
                Current = New dbRow(m_xList(m_Position))
            Else
                Current = New dbPacket(m_xList(m_Position))
            End If
            Exit Property
ErrorHandler:
            DealError(Err.Description & "  @  dbPacketEnumerator.Current")
            Resume Next
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        On Error GoTo ErrorHandler
        If m_xNode Is Nothing Then
            ' With no root, Exit Function returns False, so For Each over an empty list runs zero
            ' times.
            Exit Function
        ElseIf m_TotCount <> m_xList.Count Then
            ' The handler is switched off so the caller's For Each stops with this error.
            On Error GoTo 0
            Throw New System.InvalidOperationException("Collection has changed during enumeration.")
        End If
        ' Non-element nodes and name mismatches are skipped. For children <Packet/>, a text node
        ' and <Packet/> with m_Name "Packet", the first call stops at 0, the second skips 1 and
        ' stops at 2, and the third returns False.
        While m_Position + 1 < m_TotCount
            m_Position += 1
            If Len(m_Name) > 0 AndAlso UCase(m_xList(m_Position).Name) <> UCase(m_Name) Then GoTo NextPosition
            If m_xList(m_Position).NodeType = Xml.XmlNodeType.Element Then
                Return True
            End If
NextPosition:
        End While

        ' After the last match the position stays on the final node, so further calls also return
        ' False.
        Return False
ExitProc:
        Exit Function
ErrorHandler:
        DealError(Err.Description & "  @  dbPacketEnumerator.MoveNext")
        Resume Next

    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        On Error GoTo ErrorHandler
        ' Only the position is reset. The count snapshot from construction is kept, so a list that
        ' has changed since then still throws on the next MoveNext.
        m_Position = -1
        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  dbPacketEnumerator.Reset")
        Resume Next
    End Sub

End Class
