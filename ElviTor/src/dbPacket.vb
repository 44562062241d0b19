' Wraps one XML element as a packet of named values: each child element is a field whose text is
' the value, and an optional Type attribute marks it as a number or a date. Elements live in the
' shared document XmlHelper.gxDoc or are imported into it. SubPacket lookups return a new dbPacket
' around the found child, so edits through a sub-packet change the parent's tree directly. Values
' enter through the Value setter, AppendValues, Merge and ParseJson, and leave through Value, the
' To... conversions, DebugOutput and ToJson. Many members send runtime errors to DealError and
' carry on with the next statement, and many reads treat a packet with no element as empty.
Option Explicit On

Imports System
Imports System.Linq
Imports System.Collections.Generic
Imports System.Runtime.Serialization

<Serializable> _
Partial Public Class dbPacket
    Implements ISerializable

#Region "Member Variables"

    ''' <summary>
    ''' The wrapped element. Nothing marks a packet that is not Valid, and Count, Name, OuterXml,
    ''' InnerText and similar reads then give 0 or "".
    ''' </summary>
    Protected m_xNode As System.Xml.XmlElement
    ''' <summary>
    ''' When set, ToString returns the value of this field instead of the packet's own text.
    ''' </summary>
    Private m_ToStringName As String = ""
#End Region

#Region "Create"
    ''' <summary>
    ''' An element already owned by XmlHelper.gxDoc is kept by reference, so changes show in its
    ''' tree. Any other element is deep-imported, which makes a gxDoc-owned copy that later inserts
    ''' into gxDoc trees accept, and leaves the source untouched.
    ''' </summary>
    Public Sub New(ByVal xNode As System.Xml.XmlElement)
        If xNode Is Nothing Then
            m_xNode = Nothing
        ElseIf xNode.OwnerDocument Is XmlHelper.gxDoc Then
            m_xNode = xNode
        Else
            m_xNode = DirectCast(XmlHelper.gxDoc.ImportNode(xNode, True), System.Xml.XmlElement)
        End If
    End Sub
    ''' <summary>
    ''' sValues uses the comma list format that AppendValues reads, so the packet starts with those
    ''' fields as children.
    ''' </summary>
    Sub New(ByVal sName As String, ByVal sValues As String)
        m_xNode = XmlHelper.CreateElement(sName)
        If Len(sValues) > 0 Then AppendValues(sValues)
    End Sub
    Sub New(ByVal sName As String)
        m_xNode = XmlHelper.CreateElement(sName)
    End Sub
    ''' <summary>
    ''' Leaves m_xNode as Nothing. The first Append, InnerText set or Merge then creates the
    ''' element.
    ''' </summary>
    Sub New()
    End Sub
    ''' <summary>
    ''' Rebuilds the element by parsing the "XML" entry that GetObjectData writes.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        ' For binary serialization
        m_xNode = XmlHelper.StringToElement(info.GetString("XML"))
    End Sub
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
        ' A packet with no element writes empty text, read back as no element.
        info.AddValue("XML", OuterXml)
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Id() As String
        Get
            ' A missing Id child gives "", and CStr turns a typed Value result back into text.
            Return CStr(Value("Id", ""))
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            ' Counts child nodes but leaves out a leading text node. For example, <a>t<b/><c/></a>
            ' has three child nodes and gives 2, and <a>t</a> gives 0, so a text-only field counts
            ' as a leaf.
            If m_xNode Is Nothing Then Return 0
            If m_xNode.ChildNodes.Count = 0 Then Return 0
            If m_xNode.ChildNodes(0).Name = "#text" Then
                Return m_xNode.ChildNodes.Count() - 1
            Else
                Return m_xNode.ChildNodes.Count()
            End If
        End Get
    End Property
    ''' <summary>
    ''' The error handler is passed over by GoTo L1. An error raised later lands at L0, is reported,
    ''' and Resume Next carries on after the statement that failed.
    ''' </summary>
    Public Function Valid() As Boolean
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Valid")
        Resume Next
L1:
        Return Not (m_xNode Is Nothing)
    End Function
    Public Property InnerText() As String
        Get
            If m_xNode Is Nothing Then Return ""
            Return m_xNode.InnerText
        End Get
        Set(ByVal value As String)
            ' Setting text on an empty packet first creates an element named "xml". The InnerText
            ' setter replaces every existing child with one text node.
            If m_xNode Is Nothing Then m_xNode = XmlHelper.CreateElement("xml")
            m_xNode.InnerText = value
        End Set
    End Property
    Public Overrides Function Equals(ByVal Packet As Object) As Boolean
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Equals")
        Resume Next
L1:
        If Packet Is Nothing Then Return False
        If Valid() = False Then Return False
        If TypeOf Packet Is dbPacket = False Then Return False
        ' Compares the serialized text, so attribute order or whitespace differences make two
        ' packets unequal. A packet with no element is never equal to anything, not even to
        ' another empty packet.
        Return OuterXml = DirectCast(Packet, dbPacket).OuterXml
    End Function

    Public Property ToStringName As String
        Get
            Return m_ToStringName
        End Get
        Set(value As String)
            m_ToStringName = value
        End Set
    End Property
#End Region

#Region "Content Methods"
    Public Function HasSubPacket(Optional ByVal sPacket As String = "") As Boolean
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbRow.HasSubPacket")
        Resume Next
L1:
        ' With no name, asks whether there is any element content. <a>t</a> has one text child and
        ' gives False, <a><b/></a> gives True, and any node with two or more children gives True.
        If Len(sPacket) = 0 Then
            If m_xNode Is Nothing Then Return False
            If m_xNode.HasChildNodes Then
                If m_xNode.ChildNodes.Count() > 1 Then Return True
                If m_xNode.ChildNodes(0).NodeType = Xml.XmlNodeType.Element Then Return True
            End If
            Return False
        ElseIf XmlHelper.GetElement(m_xNode, sPacket, False) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function HasValue(ByVal sValue As String) As Boolean
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbRow.HasValue")
        Resume Next
L1:
        ' A value is stored as a child element, so this is the same test as HasSubPacket.
        Return HasSubPacket(sValue)
    End Function

    Public Function DebugOutput(Optional ByVal sParent As String = "") As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbRow.DebugOutput")
        Resume Next
L1:
        Dim Output As String = ""
        ' Produces "parent!attr=value" for attributes and "parent.child=value" for fields, joined
        ' with ", ". For <A k="1"><B>x</B><C><D>y</D></C></A> the result is "!k=1, B=x, C.D=y",
        ' because C has Count 1 and recurses with prefix "C.".
        If XmlElement() Is Nothing Then Return ""
        Dim xAttr As System.Xml.XmlAttribute
        For Each xAttr In XmlElement.Attributes
            Output &= sParent & "!" & xAttr.Name & "=" & xAttr.Value & ", "
        Next
        ' Loop through all subpackets and get output
        Dim oPacket As dbPacket
        For Each oPacket In SubPackets
            If oPacket.Count > 0 Then
                Output &= oPacket.DebugOutput(sParent & oPacket.Name & ".") & ", "
            ElseIf UCase(oPacket.Name) = "PASSWORD" Then
                Output &= sParent & oPacket.Name & "=" & "*" & ", "
            Else
                If Len(oPacket.ToString) > 0 Then
                    Output &= sParent & oPacket.Name & "=" & oPacket.ToString & ", "
                Else
                    Output &= sParent & oPacket.Name & ", "
                End If
            End If
        Next
        ' Drops the trailing ", ". Math.Max keeps the length at 0 when nothing was written.
        Return Mid(Output, 1, Math.Max(0, Len(Output) - 2))
    End Function

    Public Function ToJson(Optional ByVal sParent As String = "") As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.ToJson")
        Resume Next
L1:
        Dim sJson As String = "{   "
        If XmlElement() Is Nothing Then Return ""

        ' Loop through all subpackets and get output
        Dim oPacket As dbPacket
        For Each oPacket In SubPackets
            ' Only leaf fields (Count 0) are written. Nested packets are left out, so the JSON
            ' stays one level deep.
            If oPacket.Count > 0 Then Continue For

            ' Backslashes, quotes and line breaks in the value are escaped as ParseJson reads them.
            sJson &= """" & oPacket.Name & """" & ":" & """" & Replace(Replace(Replace(Replace(Replace(oPacket.ToString, "\", "\\"), """", "\"""), vbCr, "\u000d"), vbLf, "\n"), vbTab, "\t") & """" & ", "
        Next
        sJson = Left(sJson, Len(sJson) - 2) & "}"
        Return sJson
    End Function

    ' tTranslate should return a translated version of the string passed in
    Public Function TranslatedDebugOutput(ByVal tTranslate As Object, Optional ByVal sParent As String = "") As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbRow.DebugOutput")
        Resume Next
L1:
        Dim Output As String = ""
        If XmlElement() Is Nothing Then Return ""
        ' Follows the layout and masking of DebugOutput, but runs names through
        ' tTranslate.Translate, which is called late-bound. Values are not translated. With no
        ' translator it falls back to DebugOutput.
        If tTranslate Is Nothing Then Return DebugOutput(sParent)
        Dim xAttr As System.Xml.XmlAttribute
        For Each xAttr In XmlElement.Attributes
            Output = Output & sParent & "!" & tTranslate.Translate(xAttr.Name) & "=" & xAttr.Value & ", "
        Next

        ' Loop through all subpackets and get output
        Dim oPacket As dbPacket
        For Each oPacket In SubPackets
            If oPacket.Count > 0 Then
                Output = Output & oPacket.TranslatedDebugOutput(tTranslate, sParent & tTranslate.Translate(oPacket.Name) & ".") & ", "
            ElseIf UCase(oPacket.Name) = "PASSWORD" Then
                Output = Output & sParent & tTranslate.Translate(oPacket.Name) & "=" & "*" & ", "
            Else
                If Len(oPacket.ToString) > 0 Then
                    Output = Output & sParent & tTranslate.Translate(oPacket.Name) & "=" & oPacket.ToString & ", "
                Else
                    Output = Output & sParent & tTranslate.Translate(oPacket.Name) & ", "
                End If
            End If
        Next
        Return Mid(Output, 1, Math.Max(0, Len(Output) - 2))
    End Function
#End Region

#Region "Retrieve Subpackets"

    Default Public Property SubPacket(ByVal sPacket As String, Optional ByVal bCanCreate As Boolean = False) As dbPacket
        Get
            ' Spaces are stripped from the name, so "First Name" and "FirstName" reach the same
            ' element.
            If InStr(sPacket, " ") > 0 Then sPacket = Replace(sPacket, " ", "")
            Dim Element As System.Xml.XmlElement = XmlHelper.GetElement(m_xNode, sPacket, bCanCreate)
            ' When no element is found the result is still a dbPacket, holding Nothing, with Valid
            ' False. It is never Nothing, so callers test Valid rather than Is Nothing.
            Return New dbPacket(Element)
        End Get
        Set(ByVal value As dbPacket)
            If InStr(sPacket, " ") > 0 Then sPacket = Replace(sPacket, " ", "")
            ' Assigning Nothing never removes a field. It only makes sure the field exists when
            ' bCanCreate is True.
            If value Is Nothing Then
                If bCanCreate Then XmlHelper.GetElement(m_xNode, sPacket, bCanCreate)
                Exit Property
            End If
            ' The target is always fetched with creation allowed, and the assigned packet's
            ' element is copied into it, so the assigned packet stays separate from this tree.
            XmlHelper.CopyElement(XmlHelper.GetElement(m_xNode, sPacket, True), value.m_xNode)
        End Set
    End Property

    Default Public ReadOnly Property SubPacket(ByVal iPacket As Integer) As dbPacket
        Get
            Dim Element As System.Xml.XmlElement

            ' Looks the child up by "#" followed by the index, e.g. "#2", without creating it.
            Element = XmlHelper.GetElement(m_xNode, "#" & iPacket, False)
            Return New dbPacket(Element)
        End Get
    End Property

    Public ReadOnly Property SubPackets() As dbPacketList
        Get
            ' Each call builds a new list over the current element, so it reflects children added
            ' or removed since the last call.
            Return New dbPacketList(m_xNode)
        End Get
    End Property

    Public ReadOnly Property SubPackets(ByVal sName As String) As dbPacketList
        Get
            Return New dbPacketList(m_xNode, sName)
        End Get
    End Property


    Public Function Clone(Optional ByVal sNewName As String = "") As dbPacket
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Clone")
        Resume Next
L1:
        ' An empty packet clones to a fresh element named sNewName.
        If m_xNode Is Nothing Then Return New dbPacket(sNewName)
        ' XmlNode.Clone is deep and keeps the same owner document, so the constructor keeps it by
        ' reference. The clone has no parent, which is why renaming it on the next line leaves the
        ' original tree alone.
        Dim Packet As dbPacket = New dbPacket(DirectCast(XmlElement().Clone, System.Xml.XmlElement))
        If Len(sNewName) > 0 Then Packet.Rename(sNewName)
        Return Packet
    End Function

#End Region

#Region "Set Field"
    Public Property Value(ByVal sField As String, Optional ByVal oDefaultOrForce As Object = Nothing) As Object
        Get
            On Error GoTo L0
            GoTo L1
L0:
            DealError(Err.Description & "  @  dbPacket.Value-Get")
            Resume Next
L1:
            If Len(sField) = 0 Then Return ""
            ' "@" is turned into an empty field name before the lookup, as the setter does too.
            If sField = "@" Then sField = ""
            Dim Packet As dbPacket = SubPacket(sField, False)
            If Packet.m_xNode Is Nothing Then
                ' A missing field gives oDefaultOrForce when one is supplied, otherwise "", so
                ' callers cannot tell a missing field from an empty one unless they pass a
                ' default.
                If oDefaultOrForce Is Nothing Then Return ""
                Return oDefaultOrForce
            End If

            ' The Type attribute written by the setter picks the return type: "Number" gives a
            ' Double, "Date" gives a Date, and anything else gives the text.
            Select Case Packet.VarType
                Case VariantType.Double : Return Packet.ToDouble()
                Case VariantType.Date : Return Packet.ToDate()
                Case Else : Return Packet.InnerText()
            End Select
        End Get
        Set(ByVal value As Object)
            On Error GoTo L0
            GoTo L1
L0:
            DealError(Err.Description & "  @  dbPacket.Value-Set")
            Resume Next
L1:
            If Len(sField) = 0 Then Exit Property
            If sField = "@" Then sField = ""

            ' On the setter, oDefaultOrForce acts as a force flag. Nothing is ignored unless force
            ' is True, in which case it is stored as an empty string.
            If value Is Nothing Then
                If oDefaultOrForce Is Nothing Then Exit Property
                If CBool(oDefaultOrForce) = False Then Exit Property
                value = ""
            End If
            ' Creation is asked for only when forced or when the value has text, so clearing a
            ' missing field with "" adds nothing and the next line exits.
            Dim Element As System.Xml.XmlElement = XmlHelper.GetElement(m_xNode, sField, oDefaultOrForce Or Len(value.ToString & "") > 0)
            If Element Is Nothing Then Exit Property
            Select Case Information.VarType(value)
                Case VariantType.Date
                    ' Dates are stored as yyyy/MM/dd HH:mm:ss, the layout the non-slash branch of
                    ' ToDate reads back by position.
                    Element.InnerText = Format(value, "yyyy\/MM\/dd HH\:mm\:ss")
                    Element.SetAttribute("Type", "Date")
                Case VariantType.Integer, VariantType.Single, VariantType.Double, VariantType.Currency, VariantType.Decimal, VariantType.Long
                    Element.InnerText = value.ToString & ""
                    Element.SetAttribute("Type", "Number")
                Case Else
                    ' An empty string without force deletes the existing field rather than leaving
                    ' an empty element. With force the empty element is kept and any Type mark is
                    ' removed.
                    If Len(value.ToString & "") = 0 And CBool(oDefaultOrForce) = False Then
                        Element.ParentNode.RemoveChild(Element)
                    Else
                        Element.InnerText = value.ToString & ""
                        Element.RemoveAttribute("Type")
                    End If
            End Select
        End Set
    End Property

    Public Property Data() As Byte()
        Get
            On Error GoTo L0
            GoTo L1
L0:
            DealError(Err.Description & "  @  dbPacket.Data.Get")
            Resume Next
L1:
            ' The element text is read as Base64. Text that is not valid Base64 raises an error
            ' that goes to DealError, and no array is returned.
            Return Convert.FromBase64String(InnerText)
        End Get
        Set(ByVal value As Byte())
            On Error GoTo L0
            GoTo L1
L0:
            DealError(Err.Description & "  @  dbPacket.Data.Set")
            Resume Next
L1:
            ' Nothing clears the text instead of storing an empty Base64 string.
            If value Is Nothing Then
                InnerText = ""
            Else
                InnerText = Convert.ToBase64String(value)
            End If
        End Set
    End Property
#End Region

#Region "Navigate Attributes"
    Public Property Attribute(ByVal sField As String, Optional ByVal oDefault As Object = Nothing) As String
        Get
            On Error GoTo L0
            GoTo L1
L0:
            DealError(Err.Description & "  @  dbPacket.Attribute.Get")
            Resume Next
L1:
            ' oDefault is given back when the packet has no element or no attribute matches, so
            ' with no default supplied the result is Nothing, not "".
            Dim sReturn As String = oDefault
            If m_xNode Is Nothing Then Return sReturn
            Dim xa As System.Xml.XmlAttribute
            For Each xa In m_xNode.Attributes
                ' Attribute names are matched without regard to case, so "type" finds Type.
                If UCase(xa.Name) = UCase(sField) Then Return xa.Value
            Next
            Return sReturn
        End Get
        Set(ByVal value As String)
            m_xNode.SetAttribute(sField, value & "")
        End Set
    End Property
#End Region

#Region "Modify Packet"
    ''' <summary>
    ''' A bubble sort over the child nodes. Each adjacent pair may be swapped, and passes repeat
    ''' while the previous pass swapped anything, up to 500 passes. With no sNodeName, children are
    ''' ordered by element name. With a name, they are ordered by that child's text, or by their own
    ''' text when the name is INNERTEXT or INNERNUMBER.
    ''' </summary>
    Public Sub Sort(Optional ByVal sNodeName As String = "", Optional ByVal bAscending As Boolean = True)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Sort")
        Resume Next
L1:
        Dim i As Integer
        Dim cycle As Integer = 0
        Dim bDone As Boolean

        If m_xNode Is Nothing Then Exit Sub

        bDone = True
        Dim bSwap As Boolean
        Dim bCareAboutNodeName As Boolean = Len(sNodeName) > 0
        ' When sorting by Inner Text, use ToDouble otherwise we get "21" following "211"
        ' Instead sort "2" then "1" followed by "11" then "21"
        Dim bSortByInnerText As Boolean = (UCase(sNodeName) = "INNERTEXT")
        Dim bSortByInnerNumber As Boolean = (UCase(sNodeName) = "INNERNUMBER")
        Dim n1 As System.Xml.XmlNode
        Dim n2 As System.Xml.XmlNode
        ' bDone is set again whenever a pass swaps, so the loop stops after the first pass with no
        ' swap, or at the cap. A list that needs more than 500 passes is left partly sorted.
        While bDone And cycle < 500
            bDone = False
            cycle = cycle + 1
            For i = 1 To (m_xNode.ChildNodes.Count() - 1)
                bSwap = False
                ' If you are sorting by elementname, it can be slow
                If bCareAboutNodeName Then
                    If bSortByInnerText Or bSortByInnerNumber Then
                        n1 = m_xNode.ChildNodes(i - 1)
                        n2 = m_xNode.ChildNodes(i)
                    Else
                        n1 = XmlHelper.GetElement(m_xNode.ChildNodes(i - 1), sNodeName, False)
                        n2 = XmlHelper.GetElement(m_xNode.ChildNodes(i), sNodeName, False)
                    End If
                    If n1 Is Nothing Then
                    ElseIf n2 Is Nothing Then
                        ' A row missing the sort field sinks below its neighbour only when that
                        ' neighbour has text, so rows without the field gather at the end of an
                        ' ascending or descending sort.
                        bSwap = (Len(n1.InnerText) > 0)
                    ElseIf n1.NodeType <> Xml.XmlNodeType.Element Then
                    ElseIf n2.NodeType <> Xml.XmlNodeType.Element Then
                    ElseIf bSortByInnerNumber Then
                        ' With INNERNUMBER, two non-numeric texts are compared as text, and a lone
                        ' non-numeric text is pushed toward the end. For example, ascending "21"
                        ' before "3" swaps because Val gives 21 > 3.
                        If Not IsNumeric(n1.InnerText) And Not IsNumeric(n2.InnerText) Then
                            GoTo otext
                        ElseIf bAscending Then
                            If Not IsNumeric(n1.InnerText) Then bSwap = True
                            If Val(n1.InnerText) > Val(n2.InnerText) Then
                                bSwap = True
                            End If
                        Else
                            If Not IsNumeric(n2.InnerText) Then bSwap = True
                            If Val(n1.InnerText) < Val(n2.InnerText) Then
                                bSwap = True
                            End If
                        End If
                    Else
                        If bAscending Then
otext:
                            ' CompareMethod.Text ignores letter case, so "b" and "B" are treated
                            ' as equal and never swapped.
                            If StrComp(n1.InnerText, n2.InnerText, CompareMethod.Text) > 0 Then
                                bSwap = True
                            End If
                        Else
                            If StrComp(n1.InnerText, n2.InnerText, CompareMethod.Text) < 0 Then
                                bSwap = True
                            End If
                        End If
                    End If
                Else
                    If bAscending Then
                        bSwap = StrComp(m_xNode.ChildNodes(i - 1).Name, m_xNode.ChildNodes(i).Name, CompareMethod.Text) > 0
                    Else
                        bSwap = StrComp(m_xNode.ChildNodes(i - 1).Name, m_xNode.ChildNodes(i).Name, CompareMethod.Text) < 0
                    End If
                End If
                If bSwap Then
                    ' Moving the earlier node after the later one swaps the pair in place. Holders
                    ' of either node keep a valid reference.
                    m_xNode.InsertAfter(m_xNode.ChildNodes(i - 1), m_xNode.ChildNodes(i))
                    bDone = True
                End If
            Next i
        End While
    End Sub


    ''' <summary>
    ''' Orders the direct child elements by the text of their sNodeName child, compared as strings
    ''' (so "10" comes before "9"), using LINQ to XML on a parsed copy.
    ''' </summary>
    Public Sub FastSort(ByVal sNodeName As String)
        Try
            ' If any child lacks sNodeName, reading .Value throws while ReplaceAll runs the query.
            ' The Catch then leaves m_xNode unchanged, because the swap happens only after sorting
            ' succeeds.
            Dim xDoc As XDocument = XDocument.Parse(m_xNode.OuterXml)
            ' Compound Query with inlined sort definition
            Dim root As XElement = xDoc.Root
            Dim query = (From m In xDoc.Root.Elements()
                        Order By m.Element(sNodeName).Value)

            ' Replace source content to effectively re-order
            root.ReplaceAll(From q In query Select q)

            ' Create the sorted packet, in its parent's tree where it has one
            Dim xSorted As System.Xml.XmlElement = XmlHelper.StringToElement(xDoc.ToString())
            ' The sorted copy is a new element. It takes the old element's place in the parent,
            ' and this packet is repointed to it, but other packets still holding the old element
            ' keep the unsorted one.
            If m_xNode.ParentNode IsNot Nothing Then m_xNode.ParentNode.ReplaceChild(xSorted, m_xNode)
            m_xNode = xSorted
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Copies the values of Packet into this packet. A new or different value replaces this one, a
    ''' nested packet merges into the one of the same name or is added whole, and values that
    ''' Packet lacks are kept. Returns the changed values as a comma list of paths, e.g.
    ''' "State,Call\Missed", or "" when nothing changed. With bListChanges False every value is
    ''' copied without comparing, and "" is returned.
    ''' </summary>
    Public Function Merge(ByVal Packet As dbPacket, Optional ByVal bListChanges As Boolean = True) As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Merge")
        Resume Next
L1:
        Dim sChanges As String = ""
        Dim sChange As String
        Dim xTarget As dbPacket
        If Packet Is Nothing OrElse Packet.m_xNode Is Nothing Then Return ""
        ' An empty target takes the source's name so the merged fields have an element to go into.
        If m_xNode Is Nothing Then m_xNode = XmlHelper.CreateElement(Packet.Name)
        For Each xSource As dbPacket In Packet.SubPackets
            xTarget = SubPacket(xSource.Name)
            ' Recursion happens only when both sides have element content. If either side is a
            ' leaf, the whole source node replaces the target.
            If xSource.HasSubPacket() AndAlso xTarget.HasSubPacket() Then
                For Each sChange In Split(xTarget.Merge(xSource, bListChanges), ",")
                    ' A child merge's change paths get this field's name as a prefix. A nested
                    ' result of "Missed" under "Call" becomes ",Call\Missed".
                    If Len(sChange) > 0 Then sChanges &= "," & xSource.Name & "\" & sChange
                Next
            ElseIf Not bListChanges OrElse xTarget.OuterXml <> xSource.OuterXml Then
                If xTarget.Valid Then
                    ' The source is deep-imported into gxDoc before replacing the target, so
                    ' Packet itself is never moved out of its own tree.
                    m_xNode.ReplaceChild(XmlHelper.gxDoc.ImportNode(xSource.m_xNode, True), xTarget.m_xNode)
                Else
                    Append(xSource)
                End If
                sChanges &= "," & xSource.Name
            End If
        Next
        If Not bListChanges Then Return ""
        ' Mid from 2 drops the leading comma. An empty list stays "".
        Return Mid(sChanges, 2)
    End Function

    Public Sub Rename(ByVal sNewName As String)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Rename")
        Resume Next
L1:
        If m_xNode Is Nothing Then Exit Sub
        ' The names are compared without regard to case, so a rename that only changes letter case
        ' does nothing.
        If UCase(m_xNode.Name) = UCase(sNewName) Then Exit Sub
        ' An XML element's name cannot be changed, so a new element is built, given the old one's
        ' content by CopyElement, and put in its place. Other packets that hold the old element
        ' are not repointed.
        Dim oNew As System.Xml.XmlElement = XmlHelper.CreateElement(sNewName)
        XmlHelper.CopyElement(oNew, m_xNode)
        If Not (m_xNode.ParentNode Is Nothing) Then
            m_xNode.ParentNode.ReplaceChild(oNew, m_xNode)
        End If
        m_xNode = oNew
    End Sub

    Public Sub Append(ByVal Packet As dbPacket)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Append-Packet")
        Resume Next
L1:
        If Packet Is Nothing Then Exit Sub
        ' Appends a copy through the element overload, so Packet stays where it was.
        Append(Packet.m_xNode)
    End Sub

    Public Sub AppendValues(ByVal sValues As String)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.AppendValues")
        Resume Next
L1:
        Dim Lines() As String
        Dim sProperty As String
        Dim sParts() As String
        Dim xChild As System.Xml.XmlElement
        ' Height=23.3472,Uri=http://localhost:2840/ActionQueue.aspx,ExternalId=b99f4e70-c19d-4265-b9b3-b8a68ef06c53,Enabled=1
        Lines = Split(sValues, ",")
        For Each sProperty In Lines
            If Len(sProperty) > 0 Then
                sParts = Split(sProperty, "=")
                If UCase(sParts(0)) = "INNERTEXT" Then
                    InnerText = sParts(1)
                Else
                    xChild = XmlHelper.CreateElement(Replace(WordsOnly(Trim(sParts(0)), False), ",", "_"))
                    If sParts.Length() < 2 Then
                    Else
                        xChild.InnerText = Replace(sParts(1), "||", ",")
                    End If
                    Append(xChild)
                End If
            End If
        Next
    End Sub

    Public Sub Append(ByVal Element As System.Xml.XmlElement)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Append-Xml")
        Resume Next
L1:
        If Element Is Nothing Then Exit Sub
        If m_xNode Is Nothing Then m_xNode = XmlHelper.CreateElement("xml")
        ' Appends a clone, so repeated appends of the same element add separate copies, and later
        ' edits to the source do not reach this packet.
        m_xNode.AppendChild(Element.Clone())
    End Sub

    Public Sub Insert(ByVal iLocation As Integer, ByVal Packet As dbPacket)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Insert")
        Resume Next
L1:
        If Packet Is Nothing Then Exit Sub
        If Packet.XmlElement() Is Nothing Then Exit Sub
        ' Unlike Append, the packet's own element is inserted, so it moves out of its current
        ' parent. An iLocation at or past the end gives Nothing from ChildNodes, and InsertBefore
        ' then appends at the end.
        XmlElement().InsertBefore(Packet.XmlElement(), XmlElement.ChildNodes(iLocation))
    End Sub
    Public Sub RemoveFromParent()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.RemoveFromParent")
        Resume Next
L1:
        If m_xNode Is Nothing Then Exit Sub
        ' The packet keeps its element after removal, so it can be changed further or appended
        ' somewhere else.
        m_xNode.ParentNode.RemoveChild(m_xNode)
    End Sub

    Public Sub Remove(ByVal Packet As dbPacket)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Remove")
        Resume Next
L1:
        If Packet Is Nothing Then Exit Sub
        If Packet.XmlElement() Is Nothing Then Exit Sub
        ' The element must be a direct child of this packet's element.
        XmlElement().RemoveChild(Packet.XmlElement())
    End Sub

    Public Sub Remove(ByVal sPacket As String)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.Remove2")
        Resume Next
L1:
        ' Checks first so that a missing name is neither created by the lookup nor passed on to
        ' Remove.
        If Not HasSubPacket(sPacket) Then Exit Sub
        Remove(SubPacket(sPacket, False))
    End Sub

    Public Property XmlElement(Optional ByVal sPacket As String = "") As System.Xml.XmlElement
        Get
            If Len(sPacket) = 0 Then
                Return m_xNode
            Else
                ' A missing child gives Nothing.
                Return SubPacket(sPacket, False).m_xNode
            End If
        End Get
        Set(ByVal value As System.Xml.XmlElement)
            On Error GoTo L0
            GoTo L1
L0:
            DealError(Err.Description & "  @  dbPacket.XmlElement-Set")
            Resume Next
L1:
            If value Is Nothing Then Exit Property
            If Len(sPacket) = 0 Then
                ' The element is taken as given, with no import into gxDoc, unlike the
                ' constructor.
                m_xNode = value
            Else
                ' The named child is created if needed, then swapped for an imported copy of
                ' value, so value itself stays in its own tree.
                Dim xOld As System.Xml.XmlElement = SubPacket(sPacket, True).m_xNode
                xOld.ParentNode.ReplaceChild(XmlHelper.gxDoc.ImportNode(value, True), xOld)
            End If
        End Set
    End Property

#End Region

#Region "Translation"
    Public Function ToObject() As Object
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.ToObject")
        Resume Next
L1:
        ' Gives the same typed result as the Value getter, but for this packet itself.
        Select Case VarType
            Case VariantType.Double : Return ToDouble()
            Case VariantType.Date : Return ToDate()
            Case Else : Return InnerText()
        End Select
        ' Could expand to recognize "True" and "False" as boolean values?
    End Function
    Public Overrides Function ToString() As String
        If Len(m_ToStringName) > 0 Then
            ' Reads the field named by ToStringName from this packet's children. A missing field
            ' gives "", since Value then returns "".
            Return Value(ToStringName).ToString
        Else
            Return InnerText()
        End If
    End Function
    ''' <summary>
    ''' Read as text, a packet gives its text, so Packet("Event") reads like Value("Event"); text
    ''' written to Packet("Id") becomes that element's text.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal Packet As dbPacket) As String
        If Packet Is Nothing Then Return ""
        Return Packet.ToString
    End Operator
    ''' <summary>
    ''' The new packet is a detached element named "xml" holding only the text.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal sText As String) As dbPacket
        Dim Packet As New dbPacket("xml")
        Packet.InnerText = sText
        Return Packet
    End Operator
    Public Function ToDate() As Date
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.ToDate")
        Resume Next
L1:
        Dim sDate As String = InnerText()
        Dim DateValue As Date
        ' Empty text or a zero year gives Date.MinValue instead of an error.
        If Len(sDate) = 0 Then Return Date.MinValue
        ' A slash as the third character picks the day-first layout: day at characters 1-2, month
        ' at 4-5, year at 7-10. Otherwise the year is at 1-4, the month at 6-7 and the day at
        ' 9-10. Both layouts take hours, minutes and seconds from 12-13, 15-16 and 18-19, so a
        ' value without a time part fails at the TimeSpan step and goes to DealError.
        If Mid(sDate, 3, 1) = "/" Then       ' "dd/MM/yyyy HH:mm:ss"
            DateValue = DateSerial(CInt(Mid(sDate, 7, 4)), CInt(Mid(sDate, 4, 2)), CInt(Mid(sDate, 1, 2)))
            Return DateValue.Add(New TimeSpan(CInt(Mid(sDate, 12, 2)), CInt(Mid(sDate, 15, 2)), CInt(Mid(sDate, 18, 2))))
        Else                       ' "yyyy/MM/dd HH:mm:ss"
            If Val(sDate) = 0 Then Return Date.MinValue
            DateValue = DateSerial(CInt(Left(sDate, 4)), CInt(Mid(sDate, 6, 2)), CInt(Mid(sDate, 9, 2)))
            Return DateValue.Add(New TimeSpan(CInt(Mid(sDate, 12, 2)), CInt(Mid(sDate, 15, 2)), CInt(Mid(sDate, 18, 2))))
        End If

    End Function

    Public Function ToDouble() As Double
        ' Val reads the leading number and ignores the rest, so "12abc" gives 12 and "" gives 0.
        ' It always takes "." as the decimal point.
        Return CDbl(Val(InnerText()))
    End Function

    Public Function ToInteger() As Integer
        ' CInt has no error handler here. Non-numeric text raises to the caller, and "2.5" rounds
        ' to the even 2.
        Return CInt(InnerText())
    End Function

#End Region

#Region "Output"
    Public ReadOnly Property OuterXml() As String
        Get
            If m_xNode Is Nothing Then
                Return ""
            Else
                Return m_xNode.OuterXml()
            End If
        End Get
    End Property
    Public ReadOnly Property InnerXml() As String
        Get
            If m_xNode Is Nothing Then
                Return ""
            Else
                Return m_xNode.InnerXml()
            End If
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            If m_xNode Is Nothing Then Return ""
            Return m_xNode.Name()
        End Get
    End Property

    Public ReadOnly Property VarType() As VariantType
        Get
            On Error GoTo L0
            GoTo L1
L0:
            DealError(Err.Description & "  @  dbPacket.VarType-Get")
            Resume Next
L1:
            ' The Type attribute is read without regard to case. A missing or unknown type counts
            ' as String.
            Select Case UCase(Attribute("Type"))
                Case "DATE" : Return VariantType.Date
                Case "NUMBER" : Return VariantType.Double
                Case Else : Return VariantType.String
            End Select
        End Get
    End Property
#End Region

#Region "Converters"
    Public Shared Function FromJson(sJson As String) As dbPacket
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  FromJson")
        Resume Next
L1:
        ' Starts from a packet with no element and lets ParseJson fill it with no name prefix.
        Dim Packet As New dbPacket
        ParseJson(sJson, "", Packet)
        Return Packet
    End Function

    ''' <summary>
    ''' Reads a JSON object, as ToJson writes it, into Packet: each "name":"value" pair becomes
    ''' the value sParent & name, and a nested object is read under sParent & name & "\".
    ''' Numbers, true, false and null are kept as their text. Returns the position of the
    ''' object's closing brace.
    ''' </summary>
    Public Shared Function ParseJson(ByVal sJson As String, ByVal sParent As String, ByVal Packet As dbPacket) As Integer
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  dbPacket.ParseJson")
        Resume Next
L1:
        ' Parsing starts just after the first "{". Text with no brace is skipped and its length is
        ' returned, so a caller jumps past it.
        Dim i As Integer = InStr(sJson, "{") + 1
        Dim sName As String = Nothing
        Dim sValue As String
        Dim sChar As String
        ' InStr gives 0 when there is no brace, so i is 1 only in that case.
        If i = 1 Then Return Len(sJson)
        Do While i <= Len(sJson)
            sChar = Mid(sJson, i, 1)
            i += 1
            Select Case sChar
                Case "}"
                    Return i - 1
                Case "{"
                    ' The nested call gets the text starting at this "{" and returns its closing
                    ' brace's position within that text. Adding that minus 1 places i just past
                    ' the brace. For example, {"a":{"b":"c"}} stores "a\b" = "c".
                    i += ParseJson(Mid(sJson, i - 1), sParent & sName & "\", Packet) - 1
                    sName = Nothing
                ' Separators and whitespace are skipped. Names and values are told apart only by
                ' the order they arrive in, through sName.
                Case ",", ":", " ", vbTab, vbCr, vbLf
                Case Else
                    sValue = sChar
                    If sChar = """" Then
                        ' A string runs to the next quote that no backslash escapes.
                        sValue = ""
                        Do While i <= Len(sJson) AndAlso Mid(sJson, i, 1) <> """"
                            sChar = Mid(sJson, i, 1)
                            If sChar = "\" Then
                                i += 1
                                sChar = Mid(sJson, i, 1)
                                If sChar = "n" Then sChar = vbLf
                                If sChar = "t" Then sChar = vbTab
                                If sChar = "u" Then sChar = ChrW(CInt("&H" & Mid(sJson, i + 1, 4))) : i += 4
                            End If
                            sValue &= sChar
                            i += 1
                        Loop
                        ' Steps past the closing quote.
                        i += 1
                    Else
                        ' An unquoted token runs to the next comma, brace or whitespace, so 12,
                        ' true and null are stored as plain text with no Type mark.
                        Do While i <= Len(sJson) AndAlso InStr(",} " & vbTab & vbCr & vbLf, Mid(sJson, i, 1)) = 0
                            sValue &= Mid(sJson, i, 1)
                            i += 1
                        Loop
                    End If
                    If sName Is Nothing Then
                        sName = sValue
                    Else
                        ' Forcing the set means an empty string still creates the field instead of
                        ' being skipped.
                        Packet.Value(sParent & sName, True) = sValue
                        sName = Nothing
                    End If
            End Select
        Loop
        Return Len(sJson)
    End Function
#End Region

End Class
