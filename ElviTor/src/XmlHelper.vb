Imports System.Xml

Public Module XmlHelper

''' <summary>
''' Shared owner document. Elements returned by these helpers belong to it, so they can be appended
''' to one another directly.
''' </summary>
Public gxDoc As New XmlDocument
' just for creating nodes

Public Function CreateElement(ByVal sName As String) As XmlElement

    On Error GoTo ErrHandler

    ' XmlDocument rejects an empty element name, so "xml" is used instead.
    If (Len(sName) = 0) Then sName = "xml"

    Return gxDoc.CreateElement(sName)

    Exit Function

ErrHandler:
    DealError(Err.Description & " @ XmlHelper.CreateElement: " & sName)
    Resume Next

End Function

Public Function StringToElement(ByVal sXml As String) As XmlElement

    On Error GoTo ErrHandler

    Dim xDoc As New XmlDocument
    ' With no resolver, external entities and DTDs are not fetched while loading.
    xDoc.XmlResolver = Nothing

    ' Drops any text before the first "<", so "junk<a/>" becomes "<a/>". With no "<" at all, Mid
    ' starts past the end and yields "".
    If (Left(sXml & "<", 1) <> "<") Then sXml = Mid(sXml, InStr(sXml & "<", "<"))
    If (Len(sXml) = 0) Then Return Nothing

    xDoc.LoadXml(sXml)
    xDoc.PreserveWhitespace = False

    ' LastChild skips a leading declaration or comment. The import copies the element into gxDoc
    ' without attaching it anywhere.
    Return gxDoc.ImportNode(xDoc.LastChild, True)

    Exit Function

ErrHandler:
    DealError(Err.Description & " @ XmlHelper.StringToElement: " & sXml)
    Resume Next

End Function

Public Sub CopyElement(ByVal nDest As XmlElement, ByVal nSource As XmlElement)

    On Error GoTo ErrHandler

    If (nDest Is Nothing) Then Exit Sub
    ' Children and attributes are cleared first, so a Nothing source leaves the destination empty.
    nDest.RemoveAll()
    If (nSource Is Nothing) Then Exit Sub

    For Each nChild As XmlNode In nSource.ChildNodes
        If (nChild.NodeType = XmlNodeType.Element) Then
            ' Imported because nodes from another document cannot be appended directly.
            nDest.AppendChild(gxDoc.ImportNode(nChild, True))
        ElseIf (nChild.NodeType = XmlNodeType.Text) Then
            nDest.AppendChild(gxDoc.ImportNode(nChild, True))
        End If
    Next
    ' set all attributes
    For Each nAttr As XmlAttribute In nSource.Attributes
        nDest.SetAttribute(nAttr.Name, nAttr.Value)
    Next

    Exit Sub

ErrHandler:
    DealError(Err.Description & " @ XmlHelper.CopyElement")
    Resume Next

End Sub

' Get child node, optionally creating what we have to
Public Function GetElement(ByRef xNode As XmlElement, ByVal sName As String, Optional ByVal bCanCreate As Boolean = False) As XmlElement

    ' Paths use "\" between levels, e.g. "a\!7\#2". "#n" is a 1-based child position, "!x" matches
    ' an "id" attribute or an "Id" child element, and anything else matches a child name; all
    ' comparisons ignore case.
    On Error GoTo ErrHandler

    Dim nRet As XmlElement

    Dim sThis As String
    Dim sNext As String
    Dim bSearchId As Boolean = False

    Dim nChild As XmlNode
    Dim nKey As XmlNode
    Dim nAttr As XmlAttribute

    Dim lIndex As Integer = 0

    If (Len(sName) = 0) Then Return xNode

    ' cannot have spaces in xml node names
    If (InStr(sName, " ") > 0) Then sName = Replace(sName, " ", "")

    ' no top level yet? naff
    If xNode Is Nothing Then
        ' do we want to start a new tree?
        If (Not bCanCreate) Then Return Nothing

        ' xNode is ByRef, so the new "xml" root is handed back to the caller.
        xNode = CreateElement("")

    End If

    ' we exist, do we have child nodes?
    Do While Left$(sName, 1) = "\"
        sName = Mid$(sName, 2)
    Loop
    ' For "a\b" this is 2, giving sThis "a" and sNext "b". For "a" it is also 2, and sNext is "".
    lIndex = InStr(sName & "\", "\")

    ' get name limited by first "\" delimiter
    sThis = Left$(sName, lIndex - 1)

    ' get nested node down tree
    sNext = Mid$(sName, lIndex + 1)

    ' is this a numeric "#" or id "!" reference?

    If (Left$(sThis, 1) = "#") Then
        ' child node index
        lIndex = 0
        ' Val yields 0 for non-numeric text, which fails the range check below.
        Dim lVal As Integer = CInt(Val(Mid$(sThis, 2)))
        ' Positions count all child nodes, text nodes included.
        If lVal >= 1 AndAlso lVal <= xNode.ChildNodes.Count Then
            ' yes, return it
            nChild = xNode.ChildNodes.Item(lVal - 1)
            GoTo foundit
        Else
            GoTo createit
        End If

    ElseIf (Left$(sThis, 1) = "!") Then
        ' child id search
        sThis = Mid$(sThis, 2)
        bSearchId = True
        For Each nChild In xNode.ChildNodes
            If nChild.NodeType = XmlNodeType.Element Then
                nAttr = nChild.Attributes.ItemOf("id")
                If Not nAttr Is Nothing Then
                    If String.Equals(sThis, nAttr.InnerText, StringComparison.InvariantCultureIgnoreCase) Then
                        ' this is it!
                        GoTo foundit
                    End If
                End If
                nKey = GetElement(nChild, "Id", False)
                If Not nKey Is Nothing Then
                    If String.Equals(sThis, nKey.InnerText, StringComparison.InvariantCultureIgnoreCase) Then
                        ' this is it!
                        GoTo foundit
                    End If
                End If
            End If
        Next

    Else

        ' just normal child name
        For Each nChild In xNode.ChildNodes
            If nChild.NodeType = XmlNodeType.Element Then
                If String.Equals(sThis, nChild.Name, StringComparison.InvariantCultureIgnoreCase) Then
                    GoTo foundit
                End If
            End If
        Next

    End If

createit:

    '   didn't find it, create it if allowed
    If Not bCanCreate Then Return Nothing

    If bSearchId Then
        ' must create at this level
        nChild = CreateElement("item")
        CType(nChild, XmlElement).SetAttribute("id", sThis)
    ElseIf (Left$(sThis, 1) = "#") Then
        ' a position past the end adds one more item
        nChild = CreateElement("item")
    Else
        nChild = CreateElement(sThis)
    End If

    xNode.AppendChild(nChild)

foundit:

    ' The rest of the path is resolved from the found or created node, with the same create flag.
    If Len(sNext) > 0 Then
        ' recurse on down
        nRet = GetElement(nChild, sNext, bCanCreate)
    Else
        ' this is it
        nRet = CType(nChild, XmlElement)

    End If

    Return nRet

    Exit Function

ErrHandler:
    DealError(Err.Description & "  @  XmlHelper.GetElement")
    Resume Next

End Function

End Module
