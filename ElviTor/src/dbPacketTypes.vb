' Builds the small XML elements that requests are made of (field lists, filters, sorts, events,
' hosts, options and values), each from single names, comma-separated strings or packets, and
' reads the reply packet of a request through dbResult. Each Add method ignores an empty name and
' otherwise sets m_Set, which dbOptions.ToString checks before returning anything. dbRows and
' dbRow give row access to a packet's child elements, and a dbRow remembers which fields were
' given new values so that ChangedValues returns only those as a dbValues. Errors go to
' Common.DealError, and the code resumes at the next statement.
Option Strict Off
Option Explicit On
Imports System.Xml
Public Class dbFields : Inherits dbBase
  Sub New()
    MyBase.New("Fields")
  End Sub
  Sub New(ByVal sFields As String)
    MyBase.New("Fields")
    On Error GoTo ErrorHandler
    ' Takes one item per pass: "Name,Tel" gives Add("Name") and then Add("Tel"). Searching sFields
    ' & "," finds the last item, which has no comma after it. In "Name,,Tel" the empty middle item
    ' reaches Add, and Add skips it.
    Do While Len(sFields) > 0
      Add(Left(sFields, InStr(sFields & ",", ",") - 1))
      sFields = Mid(sFields, InStr(sFields & ",", ",") + 1)
    Loop
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbFields.New")
    Resume Next
  End Sub
  Public Sub Add(ByVal sName As String)
    On Error GoTo ErrorHandler
    Add(sName, "")
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbFields.Add")
    Resume Next
  End Sub
  Public Sub Add(ByVal sName As String, ByVal sExpression As String)
    Dim nField As XmlElement
    On Error GoTo ErrorHandler
    If Len(sName) = 0 Then Exit Sub
    m_Set = True
    ' A plain name always appends a new child, so adding the same name twice gives two elements. A
    ' name holding "\" is handed whole to XmlHelper.GetElement, and the expression is set on the
    ' element that call returns.
    If InStr(sName, "\") = 0 Then
      nField = XmlHelper.CreateElement(sName)
      If Len(sExpression) > 0 Then nField.SetAttribute("Expression", sExpression)
      XmlElement.AppendChild(nField)
    Else
      nField = XmlHelper.GetElement(m_xNode, sName, True)
      If Len(sExpression) > 0 Then nField.SetAttribute("Expression", sExpression)
    End If
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbFields.Add2")
    Resume Next
  End Sub
End Class
Public Class dbFilter : Inherits dbBase
  Sub New()
    MyBase.New("Filter")
  End Sub
  Sub New(ByVal sName As String, ByVal oValue As Object)
    MyBase.New("Filter")
    Add(sName, oValue)
  End Sub
  Sub New(ByVal sName As String, ByVal oValue As Object, ByVal sOperator As String)
    MyBase.New("Filter")
    Add(sName, oValue, sOperator, "")
  End Sub
  Sub New(ByVal Packet As dbPacket)
    MyBase.New("Filter")
    ' An invalid packet leaves the filter empty.
    If Packet.Valid Then
      ' Takes the element of a clone of the packet and renames it, so the root is always Filter,
      ' whatever the packet was called.
      Me.XmlElement = Packet.Clone("").XmlElement
      Me.Rename("Filter")
    End If
  End Sub
  Sub New(ByVal sFilters As String)
    MyBase.New("Filter")
    On Error GoTo ErrorHandler
    Dim sFilter As String
    Dim Parts() As String
    ' "Tel=123,Name=Smith" gives two conditions. An item without "=" gets an empty value, and only
    ' the first two parts count, so "A=1=2" gives A with the value 1.
    For Each sFilter In Split(sFilters, ",")
      If Len(sFilter) > 0 Then
        Parts = Split(sFilter, "=")
        If Parts.Length < 2 Then
          Add(Parts(0), "")
        Else
          Add(Parts(0), Parts(1))
        End If
      End If
    Next
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbFilter.New")
    Resume Next
  End Sub
  Public Sub Add(ByVal sName As String, ByVal oValue As Object)
    On Error GoTo ErrorHandler
    Add(sName, oValue, "", "")
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbFilter.Add")
    Resume Next
  End Sub
  Public Sub Add(ByVal sName As String, ByVal oValue As Object, ByVal sOperator As String, ByVal sExpression As String)
    Dim nFilter As XmlElement
    On Error GoTo ErrorHandler
    If Len(sName) = 0 Then Exit Sub
    m_Set = True
    ' Every call appends another element, so one name can carry several conditions; Operator and
    ' Expression are written only when they are non-empty.
    nFilter = XmlHelper.CreateElement(sName)
    nFilter.InnerText = oValue.ToString()
    If Len(sOperator) > 0 Then nFilter.SetAttribute("Operator", sOperator)
    If Len(sExpression) > 0 Then nFilter.SetAttribute("Expression", sExpression)
    XmlElement.AppendChild(nFilter)
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbFilter.Add")
    Resume Next
  End Sub
End Class
Public Class dbSorts : Inherits dbBase
  Sub New()
    MyBase.New("Sort")
  End Sub
  Sub New(ByVal sName As String)
    MyBase.New("Sort")
    Me.Add(sName, False, "")
  End Sub
  Sub New(ByVal sName As String, ByVal bDescending As Boolean)
    MyBase.New("Sort")
    Me.Add(sName, bDescending, "")
  End Sub
  Public Sub Add(ByVal sName As String, ByVal bDescending As Boolean, ByVal sExpression As String)
    Dim nSort As XmlElement
    On Error GoTo ErrorHandler
    If Len(sName) = 0 Then Exit Sub
    m_Set = True
    nSort = XmlHelper.CreateElement(sName)
    ' Ascending order is left without an attribute; only a descending sort is marked "desc". Sorts
    ' keep the order of the Add calls.
    If bDescending Then nSort.SetAttribute("Order", "desc")
    If Len(sExpression) > 0 Then nSort.SetAttribute("Expression", sExpression)
    XmlElement.AppendChild(nSort)
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbSorts.Add")
    Resume Next
  End Sub
End Class
Public Class dbEvents : Inherits dbBase
  Sub New()
    MyBase.New("Events")
  End Sub
  Sub New(ByVal sEvents As String)
    MyBase.New("Events")
    On Error GoTo ErrorHandler
    ' Splits on commas the same way as the dbFields string constructor, so empty items are
    ' dropped.
    Do While Len(sEvents) > 0
      Add(Left(sEvents, InStr(sEvents & ",", ",") - 1))
      sEvents = Mid(sEvents, InStr(sEvents & ",", ",") + 1)
    Loop
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbEvents.New")
    Resume Next
  End Sub
  Sub New(ByVal Packet As dbPacket)
    MyBase.New("Events")
    On Error GoTo ErrorHandler
    ' With no packet the empty Events element stays; otherwise the node becomes a clone renamed
    ' Events.
    If Not Packet Is Nothing Then
      m_xNode = Packet.Clone("Events").XmlElement
    End If
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbEvents.New2")
    Resume Next
  End Sub
  Public Sub Add(ByVal sName As String)
    On Error GoTo ErrorHandler
    If Len(sName) = 0 Then Exit Sub
    m_Set = True
    ' Each event is recorded as an element of that name with empty text.
    Me.Value(sName, True) = ""
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbEvents.Add")
    Resume Next
  End Sub
End Class
Public Class dbHosts : Inherits dbBase
  Sub New()
    MyBase.New("Hosts")
  End Sub
  Sub New(ByVal sIds As String)
    MyBase.New("Hosts")
    On Error GoTo ErrorHandler
    Dim sId As String
    ' Each item is Id=HostId: "42=h1,43=h2" gives two Host packets. For an item "42", InStr("42=",
    ' "=") is 3, so Left gives "42" and Mid from 4 gives an empty HostId.
    Do While Len(sIds) > 0
      sId = Left(sIds, InStr(sIds & ",", ",") - 1)
      Add(Left(sId, InStr(sId & "=", "=") - 1), Mid(sId, InStr(sId & "=", "=") + 1))
      sIds = Mid(sIds, InStr(sIds & ",", ",") + 1)
    Loop
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbHosts.New")
    Resume Next
  End Sub
  Public Sub Add(ByVal sId As String, ByVal sHostId As String)
    On Error GoTo ErrorHandler
    Dim Packet As New dbPacket("Host")
    ' The packet is made before the check, but an empty Id appends nothing.
    If Len(sId) = 0 Then Exit Sub
    m_Set = True
    Packet.Value("Id") = sId
    Packet.Value("HostId") = sHostId
    Me.Append(Packet)
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbHosts.Add")
    Resume Next
  End Sub
End Class
Public Class dbOptions : Inherits dbBase
  Sub New()
    MyBase.New("Options")
  End Sub
  Sub New(ByVal sOptions As String)
    MyBase.New("Options")
    Dim sOption As String
    Dim Parts() As String
    On Error GoTo ErrorHandler
    For Each sOption In sOptions.Split(",")
      If Len(sOption) > 0 Then
        Parts = Split(sOption, "=")
        If Parts.Length < 2 Then
          Add(Parts(0), "")
        Else
          Add(Parts(0), Parts(1))
        End If
      End If
    Next
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbOptions.New")
    Resume Next
  End Sub
  Public Sub Add(ByVal sName As String, ByVal oValue As Object)
    On Error GoTo ErrorHandler
    If Len(sName) = 0 Then Exit Sub
    m_Set = True
    Value(sName, True) = oValue
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbOptions.Add")
    Resume Next
  End Sub
  Public Overrides Function ToString() As String
    On Error GoTo ErrorHandler
    ' Gives only the inner XML, meaning the options without their Options wrapper, or "" while no
    ' option has been added.
    If m_Set Then ToString = InnerXml Else ToString = ""
    Exit Function
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbOptions.ToString")
    Resume Next
  End Function
End Class
Public Class dbValues : Inherits dbBase
  Shared Widening Operator CType(ByVal xNode As XmlElement) As dbValues
    On Error GoTo ErrorHandler
    Dim Values As New dbValues
    ' The given element itself becomes the node, and is then renamed Values.
    Values.m_xNode = xNode
    Values.Rename("Values")
    Return Values
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbValues.Ctype-Xml")
    Resume Next
  End Operator
  Sub New()
    MyBase.New("Values")
  End Sub
  Sub New(ByVal sValues As String)
    MyBase.New("Values")
    On Error GoTo ErrorHandler
    Dim sValue As String
    Dim Parts() As String
    For Each sValue In Split(sValues, ",")
      If Len(sValue) > 0 Then
        Parts = Split(sValue, "=")
        If Parts.Length < 2 Then
          Add(Parts(0), "")
        Else
          ' A value cannot hold a comma, because commas split the items, so "||" stands for one:
          ' "Note=a||b" stores "a,b".
          Add(Parts(0), Replace(Parts(1), "||", ","))
        End If
      End If
    Next
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbValues.New")
    Resume Next
  End Sub
  Public Sub Add(ByVal sName As String, ByVal oValue As Object)
    On Error GoTo ErrorHandler
    If Len(sName) = 0 Then Exit Sub
    m_Set = True
    Value(sName, True) = oValue
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbValues.Add")
    Resume Next
  End Sub
End Class
<Serializable()> Public Class dbResult : Implements System.Runtime.Serialization.ISerializable
  Private m_packet As dbPacket
  Sub New()
    m_packet = Nothing
  End Sub
  Sub New(ByVal Packet As dbPacket)
    m_packet = Packet
  End Sub
  Sub New(ByVal xml As XmlElement)
    m_packet = New dbPacket(xml)
  End Sub
  Sub New(ByVal sResult As String)
    On Error GoTo ErrorHandler
    ' Builds <Packet><Result>…</Result></Packet> as text and parses it into the reply packet.
    m_packet = UCDatabase.StringToPacket("<Packet><Result>" & sResult & "</Result></Packet>")
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbResult.New")
    Resume Next
  End Sub
  Sub New(ByVal sResult As String, ByVal sErrorCode As String)
    On Error GoTo ErrorHandler
    m_packet = UCDatabase.StringToPacket("<Packet><Result>" & sResult & "</Result><ErrorCode>" & sErrorCode & "</ErrorCode></Packet>")
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbResult.New")
    Resume Next
  End Sub
  Sub New(ByVal sResult As String, ByVal sErrorCode As String, ByVal sDescription As String)
    On Error GoTo ErrorHandler
    ' Description is written only when it is non-empty, so that ErrorText can fall back to the
    ' text for the error code.
    If Len(sDescription) = 0 Then
      m_packet = UCDatabase.StringToPacket("<Packet><Result>" & sResult & "</Result><ErrorCode>" & sErrorCode & "</ErrorCode></Packet>")
    Else
      m_packet = UCDatabase.StringToPacket("<Packet><Result>" & sResult & "</Result><ErrorCode>" & sErrorCode & "</ErrorCode></Packet>")
      m_packet.Value("Description") = sDescription
    End If
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbResult.New")
    Resume Next
  End Sub
  Sub New(ByVal sResult As String, ByVal xPacket As dbPacket)
    On Error GoTo ErrorHandler
    ' The given packet is kept as the reply and gets Result written into it; Nothing is replaced
    ' by a new packet.
    m_packet = xPacket
    If m_packet Is Nothing Then m_packet = New dbPacket
    m_packet.Value("Result") = sResult
    Exit Sub
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbResult.New")
    Resume Next
  End Sub
  Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    m_packet = UCDatabase.StringToPacket(info.GetString("XML"))
  End Sub
  Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    ' The packet is written under the key "XML" that the deserializing constructor reads; a
    ' missing or invalid packet as empty text.
    info.AddValue("XML", OuterXml)
  End Sub
  Public Overrides Function ToString() As String
    On Error GoTo ErrorHandler
    ' The Result upper-cased, e.g. "success" gives "SUCCESS".
    Return UCase(Me("Result"))
    Exit Function
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbResult.ToString")
    Resume Next
  End Function
  Public ReadOnly Property OuterXml() As String
    Get
      If m_packet Is Nothing Then
        Return ""
      Else
        Return m_packet.OuterXml
      End If
    End Get
  End Property
  Public Function DebugOutput() As String
    On Error GoTo ErrorHandler
    If m_packet Is Nothing Then Return "" Else Return m_packet.DebugOutput("")
    Exit Function
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbResult.DebugOutput")
    Resume Next
  End Function
  Public ReadOnly Property Success() As Boolean
    Get
      ' True only for a Result equal to SUCCESS in any case; a result without a packet always
      ' fails.
      If m_packet Is Nothing Then Return False Else Return (UCase(Me("Result")) = "SUCCESS")
    End Get
  End Property
  Public ReadOnly Property Pending() As Boolean
    Get
      ' Reads through Value, which gives "" without a packet, so a result with no packet is not
      ' pending.
      Return (UCase(Me("Result")) = "PENDING")
    End Get
  End Property
  Public ReadOnly Property RequestId() As String
    Get
      Return Me("RequestId")
    End Get
  End Property
  Public ReadOnly Property FirstEntity() As dbPacket
    Get
      If m_packet Is Nothing Then
        Return Nothing
      ElseIf UCase(m_packet.Name) = "ENTITIES" Then
        Return m_packet.SubPacket("#1")
      Else
        Return m_packet.SubPacket("Entities\#1")
      End If
    End Get
  End Property
  Public ReadOnly Property Entities() As dbPacketList
    Get
      If m_packet Is Nothing Then
        Return Nothing
      Else
        Return m_packet.SubPacket("Entities").SubPackets
      End If
    End Get
  End Property
  Public ReadOnly Property Packet() As dbPacket
    Get
      Return m_packet
    End Get
  End Property
  Default Public ReadOnly Property Value(ByVal sField As String, Optional ByVal oDefault As Object = Nothing) As Object
    Get
      ' Without a packet every field is missing, as in an empty packet.
      If m_packet Is Nothing Then Return If(oDefault, "")
      Return m_packet.Value(sField, oDefault)
    End Get
  End Property
  Public ReadOnly Property Rows(Optional ByVal sNodeName As String = "Entities") As dbRows
    Get
      ' Rows wrap the children of the named node, by default Entities.
      Return New dbRows(m_packet.SubPacket(sNodeName))
    End Get
  End Property
  Public ReadOnly Property ErrorCode() As String
    Get
      Return Me("ErrorCode")
    End Get
  End Property
  Public ReadOnly Property ErrorText() As String
    Get
      ' Description when the reply has one; otherwise the text that UCDatabase.GetText gives for
      ' ErrorCode.
      Return Me("Description", UCDatabase.GetText("ErrorText", Me("ErrorCode")))
    End Get
  End Property
  Public Shared Narrowing Operator CType(ByVal res As dbResult) As XmlElement
    On Error GoTo ErrorHandler
    Return res.Packet.XmlElement
ErrorHandler:
    Common.DealError(Err.Description & "  @  dbResult.Ctype-Xml")
    Resume Next
  End Operator
End Class
Public Class dbRows : Implements IEnumerable
  Private m_packet As dbPacket
  Sub New(ByVal Packet As dbPacket)
    m_packet = Packet
  End Sub
  Default Public ReadOnly Property Item(ByVal iIndex As Integer) As dbRow
    Get
      ' The index counts the element's child nodes from zero; a packet without an element gives a
      ' row over Nothing.
      If m_packet.XmlElement Is Nothing Then Return New dbRow(Nothing) Else Return New dbRow(m_packet.XmlElement.ChildNodes(iIndex))
    End Get
  End Property
  Public ReadOnly Property Count() As Integer
    Get
      Return m_packet.Count
    End Get
  End Property
  Friend ReadOnly Property XmlElement() As XmlElement
    Get
      Return m_packet.XmlElement
    End Get
  End Property
  Friend Function ToPacket() As dbPacket
    Return m_packet
  End Function
  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return New dbPacketEnumerator("Row", m_packet.XmlElement, "")
  End Function
End Class
Public Class dbRow : Inherits dbPacket
  ''' <summary>
  ''' Names of the changed fields, comma-led and comma-ended, e.g. ",Name,Tel,". Starting at ","
  ''' lets Changed test for a length over 1, and searching for ",Name," matches whole names only.
  ''' </summary>
  Private m_Changed As String = ","
  Sub New(ByVal xNode As XmlElement)
    MyBase.New(xNode)
  End Sub
  Default Public Overloads Property Value(ByVal sField As String, Optional ByVal oDefault As Object = Nothing) As Object
    Get
      Return MyBase.Value(sField, oDefault)
    End Get
    Set(ByVal newValue As Object)
      On Error GoTo ErrorHandler
      ' Only a different value is written and recorded, so setting "Smith" over "Smith" leaves
      ' Changed False. A name is listed once, however often it is set, and the match ignores case.
      If Me.Value(sField, oDefault) <> newValue Then
        MyBase.Value(sField, oDefault) = newValue
        If InStr(m_Changed, "," & sField & ",", CompareMethod.Text) = 0 Then m_Changed = m_Changed & sField & ","
      End If
      Exit Property
ErrorHandler:
      Common.DealError(Err.Description & "  @  dbRow.Value-Set")
      Resume Next
    End Set
  End Property
  Public ReadOnly Property Changed() As Boolean
    Get
      Return Len(m_Changed) > 1
    End Get
  End Property
  Public ReadOnly Property ChangedValues() As dbValues
    Get
      Dim Field As XmlElement
      On Error GoTo ErrorHandler
      Dim Values As New dbValues
      If Not m_xNode Is Nothing Then
        ' Walks the child elements in document order and copies the text of each one whose name is
        ' in the changed list.
        For Each Field In m_xNode.ChildNodes
          If InStr(m_Changed, "," & Field.Name & ",", CompareMethod.Text) > 0 Then Values.Add(Field.Name, Field.InnerText)
        Next
      End If
      Return Values
      Exit Property
ErrorHandler:
      Common.DealError(Err.Description & "  @  dbRow.ChangedValues")
      Resume Next
    End Get
  End Property
End Class
