' Wraps a database packet that follows a Session. The constructor registers the entity with the
' session. HandleEvent applies UPDATE and REMOVE events by merging values or dropping the node,
' and raises the matching event. Dispose ends any monitor and unregisters the entity.
Option Strict Off
Option Explicit On

Imports ElviTor.Common

Public Class Entity
Inherits dbPacket
Implements System.IDisposable

    Public Event Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)
    Public Event Removed(ByVal sEntityId As String)

    Public MonitorId As String = ""

    Private m_Session As Session = Nothing

    Public Sub New(ByVal Packet As dbPacket, Optional ByVal _Session As Session = Nothing)
        MyBase.New(Packet.XmlElement())
        m_Session = _Session
        ' This registration is undone by Follow(Me, False) in Dispose.
        If m_Session IsNot Nothing Then m_Session.Follow(Me, True)
    End Sub
    Friend Sub HandleEvent(ByVal sEventType As String, ByVal xPacket As dbPacket)
        On Error GoTo [Catch]
        
        If sEventType = "UPDATE" Then
            ' Merge folds the incoming Values into this entity and returns a description of what
            ' changed. That description reaches Updated listeners along with the event's Id.
            Dim sChanges As String = Merge(xPacket("Values"))
            RaiseEvent Updated(CStr(xPacket.Value("Id")), Me, sChanges)
        ElseIf sEventType = "REMOVE" Then
            ' Clearing the inherited node leaves the entity without data before Removed is raised.
            ' Event types other than these two are ignored.
            m_xNode = Nothing
            RaiseEvent Removed(CStr(xPacket.Value("Id")))
        End If
        
        Exit Sub
[Catch]:  DealError(Err.Description & "  @  Entity.HandleEvent")
        Resume Next
    End Sub

#Region " IDisposable Support "

    Public Sub Dispose() Implements IDisposable.Dispose
        On Error GoTo [Catch]

        Dispose(True)
        GC.SuppressFinalize(Me)

        Exit Sub
[Catch]:  DealError(Err.Description & "  @  Entities.Dispose")
        Resume Next
    End Sub
    
    Private Sub Dispose(ByVal disposing As Boolean)
        On Error GoTo [Catch]
        ' The monitor is ended only when an id was set and a session exists. The id is cleared
        ' either way, so a second Dispose does not end it again.
        If Len(MonitorId) > 0 And m_Session IsNot Nothing Then
            m_Session.dbMonitorEnd(MonitorId)
        End If
        MonitorId = ""
        If m_Session IsNot Nothing Then m_Session.Follow(Me, False)
        Exit Sub
[Catch]:  DealError(Err.Description & "  @  Entities.Dispose2")
        Resume Next
    End Sub

#End Region

End Class
