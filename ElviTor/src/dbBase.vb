Public MustInherit Class dbBase
Inherits dbPacket

Protected m_Set As Boolean
' just a flag, not persistent, set false to ignore change

Public Sub New(ByVal sType As String)

    MyBase.New(sType)

    ' Starts true so that a new object shows its XML.
    m_Set = True

End Sub

' for debugging
Public Overrides Function ToString() As String

    On Error GoTo ErrHandler

    ' Clearing m_Set makes ToString return an empty string.
    If m_Set Then
        Return OuterXml
    Else
        Return ""
    End If

    Exit Function

ErrHandler:
    DealError(Err.Description & "  @  dbBase.ToString")
    Resume Next

End Function

End Class
