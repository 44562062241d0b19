''' <summary>
''' Turns stored codes into display text and builds packets from text. GetText maps a category name
''' (sType) and a code (Value) to a label through nested Select Case blocks, matching both without
''' regard to case; codes that no branch returns fall through to a generic "type-value" string.
''' StringToPacket parses XML through XmlHelper.StringToElement and wraps the element in a dbPacket.
''' DebugToPacket builds a "Packet" from a comma-separated "name=value" list, where dotted names
''' become nested paths. Each routine reports errors through DealError and resumes rather than
''' throwing.
''' </summary>
Public Module UCDatabase

Public Function GetText(ByVal sType As String, ByVal Value As Object) As String

    On Error GoTo ErrHandler

    ' Len of Nothing is 0, so a null or empty Value returns "" before any lookup.
    If (Len(Value) = 0) Then Return ""

    Select Case UCase(sType)

    ' Availability codes come in two sets, marked by the comments below, and both share one table.
    Case "AVAILABILITY"
        ' CISCO
        Select Case UCase(Value)
        Case "AWAY" : Return "Working away"
        Case "BUSY" : Return "Meeting"
        Case "HOLIDAY" : Return "Not at work"
        Case "IDLE" : Return "Away from desk"
        Case "NOTWORKTIME" : Return "Outside working hours"
        Case "WEBINAR" : Return "Online meeting"
        ' MS
        Case "AVAILABLE" : Return "Available"
        Case "BREAK" : Return "Break"
        Case "TRAVELING" : Return "Traveling"
        Case "UNAVAILABLE" : Return "Unavailable"
        ' Unrecognised availability codes return Common.Proper(Value, False) rather than the
        ' generic fallback at the end.
        Case Else : Return Common.Proper(Value, False)
        End Select

    ' NONE is only in this description table, so GetText("Availability", "none") goes to
    ' Common.Proper instead.
    Case "AVAILABILITYDESCRIPTION"
        Select Case UCase(Value)
        Case "AWAY" : Return "Working but not in the office"
        Case "BUSY" : Return "In a work meeting"
        Case "HOLIDAY" : Return "On holiday from work"
        Case "IDLE" : Return "Not at desk but should return soon"
        Case "NOTWORKTIME" : Return "Outside of normal working hours"
        Case "WEBINAR" : Return "In an online meeting"
        ' MS
        Case "AVAILABLE" : Return "Available to talk"
        Case "BREAK" : Return "On a short break"
        Case "TRAVELING" : Return "Traveling - may be contactable"
        Case "UNAVAILABLE" : Return "Not available to talk"
        ' returned when status not known
        Case "NONE" : Return "No state selected"
        Case Else : Return Common.Proper(Value, False)
        End Select

    ' This block has no Case Else, so an unknown code leaves the Select and reaches the fallback
    ' at the end.
    Case "ERRORTEXT"
        Select Case UCase(Value)
        Case "NOERROR" : Return "No error"
        Case "ABORTED" : Return "The command was aborted by the user."
        Case "INVALIDUSER" : Return "The user/password specified was invalid."
        Case "DUPLICATE" : Return "The supplied value is already present."
        Case "NODESTINATION" : Return "A valid destination was not provided."
        Case "NOTAVAILABLE" : Return "The requested resource is not available."
        Case "NOTHOSTED" : Return "No resource was available to service this request."
        Case "NOPERMISSION" : Return "The current user does not have sufficient privileges to perform this operation."
        Case "NOSESSION" : Return "There is no active session to use."
        Case "NOTREADY" : Return "The underlying database is not ready."
        Case "NOENTITY" : Return "A valid entity type was not supplied."
        Case "WRONGSTATE" : Return "The entity was in the wrong state to perform the operation."
        Case "WRONGTYPE" : Return "The wrong type of entity was supplied."
        Case "COMMANDNOTSUPPORTED" : Return "This command is not supported."
        Case "MISSINGPARAMETER" : Return "One of the required parameters was missing."
        Case "NODATA" : Return "No valid items were selected."
        Case "NOROWS" : Return "No matching items were found."
        Case "DATAERROR" : Return "The server was unable to process this request for data."
        Case "TIMEOUT" : Return "The operation timed out."
        Case "UNKNOWNCOMMAND" : Return "This command is unknown."
        Case "UNDERLYING" : Return "Operating system generated error. See description for more details."
        Case "UNKNOWN" : Return "Unknown error."
        End Select

    ' There is no Case Else here either: GetText("FieldType", "int") returns "FieldType-int" from
    ' the fallback.
    Case "FIELDTYPE"
        Select Case UCase(Value)
        Case "UNIQUEIDENTIFIER" : Return "Id"
        Case "STRING", "CHAR", "VARCHAR" : Return "String"
        Case "TEXT" : Return "Memo"
        Case "SMALLINT", "BIGINT", "REAL" : Return "Number"
        Case "DATETIME" : Return "Date"
        Case "BIT" : Return "Bit"
        End Select

    Case "LANGUAGE"
        Select Case UCase(Value)
        Case "ARABIC" : Return "العربية"
        Case "BRASILEIRO" : Return "Português Brasileiro"
        Case "BULGARIAN" : Return "български"
        Case "CANADIEN" : Return "Français (Canadien)"
        Case "CHINESES" : Return "中文（简体）"
        Case "CROATIAN" : Return "Hrvatski"
        Case "CESKY" : Return "Česky"
        Case "DANSK" : Return "Dansk"
        Case "NEDERLANDS" : Return "Nederlands"
        Case "ENGLISHUK" : Return "English (UK)"
        Case "ENGLISHUS" : Return "English (International)"
        Case "SUOMI" : Return "Suomi"
        Case "FRANCAIS" : Return "Français (France)"
        Case "DEUTSCH" : Return "Deutsch"
        Case "GREEK" : Return "Ελληνικά"
        Case "HEBREW" : Return "עברית"
        Case "MAGYAR" : Return "Magyar"
        Case "ICELANDIC" : Return "Íslenska"
        Case "ITALIANO" : Return "Italiano"
        Case "JAPANESE" : Return "日本語"
        Case "KOREAN" : Return "한국어"
        Case "LITHUANIAN" : Return "Lietuvių"
        Case "NORSK" : Return "Norsk"
        Case "POLSKI" : Return "Polski"
        Case "PORTUGUES" : Return "Português"
        Case "ROMANA" : Return "Română"
        Case "RUSSIAN" : Return "Русский"
        Case "SERBIAN" : Return "Cрпски"
        Case "SLOVENSKY" : Return "Slovenský"
        Case "SLOVENSCINA" : Return "Slovenščina"
        Case "ESPANOL" : Return "Español"
        Case "SVENSK" : Return "Svensk"
        Case "TURKISH" : Return "Türkçe"
        Case "CYMRAEG" : Return "Cymraeg"
        ' Unknown language codes return the code itself, unchanged.
        Case Else : Return CStr(Value)
        End Select

    End Select

    ' This fallback is reached for an unknown sType, or for an unmatched code under ERRORTEXT or
    ' FIELDTYPE, and it uses the caller's original casing.
    Return sType & "-" & Value
    Exit Function

ErrHandler:
    ' Resume Next continues after the failing statement, so callers never see an exception from
    ' here.
    DealError(Err.Description & " @ UCDatabase.GetText")
    Resume Next

End Function

Public Function StringToPacket(ByVal sXml As String) As dbPacket

    On Error GoTo ErrHandler

    ' StringToElement drops any text before the first "<", returns Nothing for empty input, and
    ' imports the last top-level node into the shared gxDoc.
    Return New dbPacket(XmlHelper.StringToElement(sXml))

    Exit Function

ErrHandler:
    DealError(Err.Description & " @ UCDatabase.StringToPacket")
    Resume Next

End Function

Public Function DebugToPacket(ByVal sText As String) As dbPacket

    On Error GoTo ErrHandler

    Dim dbp As New dbPacket("Packet")

    ' The input is "name=value" pairs separated by commas, so a value cannot itself contain a
    ' comma.
    Dim Parts() As String = sText.Split(",")
    Dim EQ() As String

    Dim sName As String

    For Each sThis As String In Parts

        EQ = sThis.Split("=")

        ' Only the name is trimmed, so in "a=1, b= 2" the value of b keeps its leading space ("
        ' 2").
        sName = Trim$(EQ(0))

        If (Len(sName) = 0) Then Continue For

        ' GetElement treats "\" as its path separator, so "Node.Sub=5" addresses a Sub element
        ' under Node.
        sName = Replace(sName, ".", "\")

        sThis = ""
        ' Only the text between the first and second "=" is kept: "a=b=c" gives "b", and a pair
        ' with no "=" gets an empty value.
        If (EQ.Length > 1) Then sThis = EQ(1)

        dbp.Value(sName, True) = sThis

    Next

    Return dbp

    Exit Function

ErrHandler:
    DealError(Err.Description & " @ UCDatabase.DebugToPacket")
    Resume Next

End Function

End Module
