''' <summary>
''' A connection to the server as the data classes use it: the ClientTcpSession, with the server
''' requests that Entity and Entities make.
''' </summary>
Public Class Session
    Inherits ClientTcpSession

    ''' <summary>
    ''' The Entities and Entity built with this session, until they are disposed.
    ''' </summary>
    Private m_Monitors As New List(Of Object)

    Public Sub New(ByVal sServer As String, ByVal lPort As Long)
        MyBase.New(sServer, lPort)
    End Sub

    Friend Sub Follow(ByVal oMonitor As Object, ByVal bFollow As Boolean)
        Dim i As Integer
        SyncLock m_Monitors
            ' Found by reference: an Entity equals any packet with the same XML.
            For i = m_Monitors.Count - 1 To 0 Step -1
                If m_Monitors(i) Is oMonitor Then m_Monitors.RemoveAt(i)
            Next
            If bFollow Then m_Monitors.Add(oMonitor)
        End SyncLock
    End Sub

    ''' <summary>
    ''' A notification for a monitor (ADD, UPDATE or REMOVE, with the MonitorId, the record's Id
    ''' and its Values) goes to the Entities or Entity that monitors under that MonitorId.
    ''' </summary>
    Private Sub Session_AsyncEvent(ByVal sEventCategory As String, ByVal sEvent As String, ByVal xPacket As dbPacket) Handles MyBase.AsyncEvent
        On Error GoTo Err_Handler
        Dim sMonitorId As String = xPacket.Value("MonitorId")
        Dim vMonitors As Object()
        Dim oList As Entities
        Dim oEntity As Entity

        If Len(sMonitorId) = 0 OrElse InStr(",ADD,UPDATE,REMOVE,", "," & sEvent & ",") = 0 Then Exit Sub
        SyncLock m_Monitors
            vMonitors = m_Monitors.ToArray
        End SyncLock
        For Each oMonitor As Object In vMonitors
            oList = TryCast(oMonitor, Entities)
            oEntity = TryCast(oMonitor, Entity)
            If oList IsNot Nothing AndAlso oList.MonitorId = sMonitorId Then oList.HandleEvent(sEvent, xPacket)
            If oEntity IsNot Nothing AndAlso oEntity.MonitorId = sMonitorId Then oEntity.HandleEvent(sEvent, xPacket)
        Next

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Session.AsyncEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Tells the server to stop sending notifications for a monitor.
    ''' </summary>
    Public Sub dbMonitorEnd(ByVal sMonitorId As String)
        On Error GoTo Err_Handler

        If Len(sMonitorId) = 0 Then Exit Sub
        Dim xPacket As New dbPacket("Packet")
        xPacket.Value("Command") = "MonitorEnd"
        xPacket.Value("MonitorId") = sMonitorId
        Send(xPacket.OuterXml)

        Exit Sub
Err_Handler:
        DealError(Err.Description & "  @  Session.dbMonitorEnd")
        Resume Next
    End Sub
End Class
