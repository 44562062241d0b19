''' <summary>
''' A connection to the server as the data classes use it: the ClientTcpSession, with the server
''' requests that Entity and Entities make.
''' </summary>
Public Class Session
    Inherits ClientTcpSession

    Public Sub New(ByVal sServer As String, ByVal lPort As Long)
        MyBase.New(sServer, lPort)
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
