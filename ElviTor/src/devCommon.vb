' Holds a shared packet slot, a Connection view over packet data, and the event-type names used
' for devices. Connection inherits dbPacket and reads every field through the keyed Value lookup.
' Its properties normalise the raw strings: they uppercase the state, turn the one-letter
' direction code into a word, and count elapsed seconds since the start.
Imports System.Xml
Imports System.Delegate
Imports System.Runtime

Module devCommon
    ''' <summary>
    ''' Module-level, so one instance is shared by the whole project; it stays Nothing until some
    ''' code assigns it.
    ''' </summary>
    Public ConfigTemp As dbPacket = Nothing

End Module

Public Class Connection
    Inherits dbPacket

#Region " Methods "
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Builds on the given packet's XmlElement, so the properties read whatever keys that element
    ''' holds.
    ''' </summary>
    Public Sub New(ByVal Packet As dbPacket)
        MyBase.New(Packet.XmlElement)
    End Sub

#End Region
    Public ReadOnly Property State As String
        Get
            ' Uppercased so callers can compare the state without caring about case.
            Return UCase(Value("State"))
        End Get
    End Property

    Public Property HostId As String
        Get
            Return Value("HostId")
        End Get
        Set(ByVal Value As String)
            Me.Value("HostId") = Value
        End Set
    End Property

    Public ReadOnly Property Direction As String
        Get
            ' UCase makes the codes case-insensitive, so "o" gives "Outbound"; any other code,
            ' including an empty one, gives "Unknown".
            Select Case UCase(Value("Direction").ToString)
                Case "I"
                    Return "Inbound"
                Case "O"
                    Return "Outbound"
                Case "N"
                    Return "Internal"
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property

    Public ReadOnly Property DurationTotal As Integer
        Get
            ' Counts the whole seconds from the start time to the current UTC time, e.g. a start
            ' of 10:00:00 read at 10:01:30 gives 90. If Value returns the supplied current time,
            ' the result is 0.
            Return DateDiff(DateInterval.Second, CDate(Value("Start", Now.ToUniversalTime)), Now.ToUniversalTime)
        End Get
    End Property

    Private Function ToObject()
        Return Nothing
    End Function

    Private Function ToString() As String
        Return ""
    End Function

    Private Function ToDate() As Date
        Return Nothing
    End Function

    Private Function ToDouble() As Double
        Return Nothing
    End Function

    Private Function ToInteger() As Integer
        Return Nothing
    End Function

End Class

''' <summary>
''' Each value is the member name in upper case. The brackets let the keywords Error and Private
''' serve as names.
''' </summary>
Public Class DeviceEventType
    Public Const Ready As String = "READY"
    Public Const NotReady As String = "NOTREADY"
    Public Const [StateUpdate] As String = "STATEUPDATE"
    Public Const AgentStateUpdate As String = "AGENTSTATEUPDATE"
    Public Const AgentGroupUpdate As String = "AGENTGROUPUPDATE"
    Public Const ChatNew As String = "CHATNEW"
    Public Const ChatUpdate As String = "CHATUPDATE"
    Public Const MessageUpdate As String = "MESSAGEUPDATE"
    Public Const MessageRemove As String = "MESSAGEREMOVE"
    Public Const VideoStart As String = "VIDEOSTART"
    Public Const VideoStop As String = "VIDEOSTOP"
    Public Const ConnectionUpdate As String = "CONNECTIONUPDATE"
    Public Const ConnectionRemove As String = "CONNECTIONREMOVE"
    Public Const ConnectionComplete As String = "CONNECTIONCOMPLETE"
    Public Const ContactUpdate As String = "CONTACTUPDATE"
    Public Const ContactRemove As String = "CONTACTREMOVE"
    Public Const PeerRequest As String = "PEERREQUEST"
    Public Const PeerAccept As String = "PEERACCEPT"
    Public Const PeerReject As String = "PEERREJECT"
    Public Const PeerUpdate As String = "PEERUPDATE"
    Public Const PeerRemove As String = "PEERREMOVE"
    Public Const MeetingUpdate As String = "MEETINGUPDATE"
    Public Const MeetingRemove As String = "MEETINGREMOVE"
    Public Const AccountUpdate As String = "ACCOUNTUPDATE"
    Public Const DialDevice As String = "DIALDEVICE"
    Public Const OutgoingAsChange As String = "OUTGOINGASCHANGE"
    Public Const PairedEvent As String = "PAIREDEVENT"
    Public Const Info As String = "INFO"
    Public Const [Error] As String = "ERROR"
    Public Const [Private] As String = "PRIVATE"
End Class
