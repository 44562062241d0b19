' Answers property queries for the composite device by taking the part of the property name before
' the first colon, upper-casing it, and choosing a branch. Some branches return fixed text or the
' device's own fields. Others poll the registered accounts and either merge every answer
' (Configuration, Capabilities, PeerTypes, Data, Log) or return the first usable one. Telephony
' states come from the dial device, or from the "MakeCall" device when no dial device is found.
' Location and Capabilities also store their result in m_Location and m_Capabilities, and runtime
' errors go to DealError instead of reaching the caller.
Option Strict Off
Option Explicit On

Imports Interfaces

Partial Public Class Device
    Inherits MarshalByRefObject
    Implements IDevice, IDeviceCalendar, IDeviceContacts, IDeviceMessaging, IDeviceChat, IDeviceTasks, IDeviceTelephony, IDevicePeers, IDeviceMeeting, IDeviceVideo

    Public Function GetProperty(ByVal sProperty As String) As Object Implements IDevice.GetProperty
        ' Any runtime error is reported through DealError, and Resume Next continues after the
        ' failing statement, so one failing account leaves a partly built result rather than an
        ' exception.
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Accounts.GetProperty")
        Resume Next
L1:
        ' Example: "AvailabilityText:Away" becomes "AvailabilityText:Away:", the first colon is at
        ' 17, and Left keeps 16 characters, giving "AVAILABILITYTEXT". A name with no colon, such
        ' as "Name", gives "NAME".
        Select Case UCase(Left(sProperty, InStr(sProperty & ":", ":") - 1))
            Case "CONFIGURATION"
                Dim oConfig As New dbPacket("Configuration")
                ' Each account's configuration packet is renamed to Account and tagged with that
                ' account's ShortName and Name before it is appended, so the merged packet keeps
                ' track of which account each entry came from.
                For Each oAccount As IDevice In Accounts("IDevice")
                    Dim xAccount As dbPacket = oAccount.GetProperty("Configuration")
                    xAccount.Rename("Account")
                    xAccount.Value("ShortName", Nothing) = oAccount.GetProperty("ShortName")
                    xAccount.Value("Name", Nothing) = oAccount.GetProperty("Name")
                    oConfig.Append(xAccount)
                Next
                Return oConfig
            Case "CONNECTIONS"
                Dim oConnections As New dbPacket("Connections")
                SyncLock Connections.SyncRoot
                    For Each oConnection As Connection In Connections
                        ' Null entries and connections with an empty Id are skipped, and the whole
                        ' walk runs under the collection's SyncRoot.
                        If Not oConnection Is Nothing AndAlso Len(oConnection.Id) > 0 Then
                            Dim oCon As dbPacket = oConnection.Clone("")
                            AddCallActions(oCon)
                            oConnections.Append(oCon)
                        End If
                    Next
                End SyncLock
                Return oConnections
            Case "LOCALINFORMATION"
                Return New dbPacket("LocalInformation")
            Case "FEATURES"
                Return New dbPacket("Features")
            Case "LOCATION"
                ' m_Location is reset first, so when no account answers it stays an empty Location
                ' packet, and a separate empty packet is returned.
                m_Location = New dbPacket("Location")
                For Each oAccount As IDevice In Accounts("IDevice")
                    Dim oProp As dbPacket = oAccount.GetProperty("Location")
                    If Not oProp Is Nothing Then m_Location = oProp : Return oProp
                Next
                Return New dbPacket("Location")
            Case "AREA"
                For Each oAccount As IDevice In Accounts("IDevice")
                    ' Unlike Location, the full property string is passed on, including any text
                    ' after the colon.
                    Dim oProp As dbPacket = oAccount.GetProperty(sProperty)
                    If Not oProp Is Nothing Then Return oProp
                Next
                Return Nothing
            Case "CAPABILITIES"
                ' Merge rule: a capability that any account reports as true becomes "Yes" whatever
                ' order the accounts come in, and otherwise the first non-true value seen is kept.
                ' Example: A reports Video=No and B reports Video=Yes, so the result is Yes. Valid
                ' is set only when at least one account exists.
                m_Capabilities = New dbPacket("Capabilities")
                For Each oAccount As IDevice In Accounts("IDevice")
                    m_Capabilities.Value("Valid", Nothing) = "Yes"
                    Dim oProperty As dbPacket = oAccount.GetProperty("Capabilities")
                    If oProperty Is Nothing Then Continue For
                    For Each oCapability As dbPacket In oProperty.SubPackets
                        If IsTrue(oCapability.InnerText) Then
                            m_Capabilities.Value(oCapability.Name, Nothing) = "Yes"
                        ElseIf Not m_Capabilities.HasValue(oCapability.Name) Then
                            m_Capabilities.Value(oCapability.Name, Nothing) = oCapability.InnerText
                        End If
                    Next
                Next
                m_Capabilities.Value("Configuration", Nothing) = "Yes"
                m_Capabilities.Value("LocalInfo", Nothing) = "Yes"
                Return m_Capabilities
            Case "PEERTYPES"
                Dim oPeerTypes As New dbPacket("PeerTypes")
                Dim bCom As Boolean = False
                For Each oAccount As IDevicePeers In Accounts("IDevicePeers")
                    ' Type names are matched as substrings of this list, and only the first
                    ' account of these types adds peer types. Later ones are skipped through bCom.
                    If InStr("devUC.device,devSip.device,devItp.device", oAccount.GetType.ToString, CompareMethod.Text) > 0 Then
                        If bCom Then Continue For
                        bCom = True
                    End If
                    Dim oPeerType As dbPacket = oAccount.GetProperty("PeerTypes")
                    For Each oType As dbPacket In oPeerType.SubPackets
                        ' Prefixes each short name with the owning account's Id, for example Id 3
                        ' and ShortName Sip become "3:Sip", which keeps names from different
                        ' accounts apart.
                        oType.Value("ShortName", Nothing) = oAccount.Id & ":" & oType.Value("ShortName", Nothing)
                        oPeerTypes.Append(oType)
                    Next
                Next
                Return oPeerTypes
            Case "LOCALVIDEOCONTROL", "REMOTEVIDEOCONTROL"
                SyncLock Accounts(Nothing).SyncRoot
                    For Each oAccount As IDevice In Accounts(Nothing)
                        Dim oControl As Control = oAccount.GetProperty(sProperty)
                        If Not oControl Is Nothing Then Return oControl
                    Next
                End SyncLock
                Return Nothing
            Case "DNDSTATE", "FORWARDSTATE", "MESSAGESTATE", "AGENTSTATE", "REASON"
                Dim oPhone As IDeviceTelephony = GetDevice(m_DialDeviceId)
                If oPhone Is Nothing Then oPhone = GetDevice("MakeCall", "0")
                If Not oPhone Is Nothing Then
                    Dim sState As String = oPhone.GetProperty(sProperty)
                    ' Reason is returned exactly as the phone gives it, even when empty. Other
                    ' states are upper-cased when non-empty, and otherwise fall through to the
                    ' defaults below.
                    If UCase(sProperty) = "REASON" Then Return sState
                    If Len(sState) > 0 Then Return UCase(sState)
                End If
                If UCase(sProperty) = "AGENTSTATE" Then Return "LOGGEDOUT"
                Return "OFF"
            Case "USERSTATE", "AVAILABILITY", "LICENSE", "DIRECTIONSTATE", "LOCKEDSTATES", "AVAILABILITYTEXT", "AGENTSTATETEXT", "ABSENCETEXT", "SIPLOG"
                SyncLock Accounts(Nothing).SyncRoot
                    ' Returns the first non-empty string any account gives, while holding the
                    ' account collection's lock.
                    For Each oAccount As IDevice In Accounts(Nothing)
                        Dim sState As String = oAccount.GetProperty(sProperty)
                        If Len(sState) > 0 Then Return sState
                    Next
                End SyncLock
                Select Case UCase(Left(sProperty, InStr(sProperty & ":", ":") - 1))
                    Case "USERSTATE" : Return "ONLINE"
                    Case "DNDSTATE", "FORWARDSTATE", "MESSAGESTATE" : Return "OFF"
                    ' With no account answer, the text after the colon is echoed back, for example
                    ' "AvailabilityText:Away" returns "Away". With no colon, Mid starts past the
                    ' end and returns "".
                    Case "AVAILABILITYTEXT" : Return Mid(sProperty, InStr(sProperty & ":", ":") + 1)
                    Case "AGENTSTATETEXT" : Return Mid(sProperty, InStr(sProperty & ":", ":") + 1)
                    Case "AGENTSTATE" : Return "LOGGEDOUT"
                End Select
                Return ""
            Case "SHORTNAME" : Return "ElviTor.CommonDevice"
            Case "TYPE" : Return "Device"
            Case "NAME" : Return "Common System device"
            Case "DATA"
                Dim oData As New dbPacket("Data")
                SyncLock Accounts(Nothing).SyncRoot
                    For Each oAccount As IDevice In Accounts(Nothing)
                        ' All accounts' Data packets are merged first. The fields written
                        ' afterwards are set on top of the merged result.
                        oData.Merge(oAccount.GetProperty("Data"), False)
                    Next
                End SyncLock
                oData.Value("State", Nothing) = m_State

                ' Defaults are written before the phone is asked, so they remain when there is no
                ' phone or when it returns empty strings. AbsenceText is added only when the phone
                ' gives a non-empty value.
                oData.Value("DndState", Nothing) = "OFF"
                oData.Value("ForwardState", Nothing) = "OFF"
                oData.Value("AgentState", Nothing) = "LOGGEDOUT"
                oData.Value("DirectionState", Nothing) = ""

                Dim oPhone As IDeviceTelephony = GetDevice(m_DialDeviceId)
                If oPhone Is Nothing Then oPhone = GetDevice("MakeCall", "0")
                If Not oPhone Is Nothing Then
                    Dim sState As String = oPhone.GetProperty("DndState")
                    If Len(sState) > 0 Then oData.Value("DndState", Nothing) = sState
                    sState = oPhone.GetProperty("ForwardState")
                    If Len(sState) > 0 Then oData.Value("ForwardState", Nothing) = sState
                    sState = oPhone.GetProperty("AgentState")
                    If Len(sState) > 0 Then oData.Value("AgentState", Nothing) = sState
                    sState = oPhone.GetProperty("DirectionState")
                    If Len(sState) > 0 Then oData.Value("DirectionState", Nothing) = sState
                    sState = oPhone.GetProperty("AbsenceText")
                    If Len(sState) > 0 Then oData.Value("AbsenceText", Nothing) = sState
                End If
                Return oData
            Case "ACTIVECONNECTIONID" : Return m_ActiveConnectionId
            Case "DIALDEVICEID" : Return m_DialDeviceId
            Case "SESSION"
                Return m_Session
            Case "USER"
                For Each oAccount As IDevice In Accounts(Nothing)
                    Dim oUser As dbPacket = oAccount.GetProperty("User")
                    If Not oUser Is Nothing Then Return oUser
                Next
                Return Nothing
            Case "LICENSED"
                For Each oDevice As IDevice In Accounts(Nothing)
                    ' The licence answer comes from the first account whose type is DevCore.Device
                    ' or DevEquipment.Device. False is returned when there is none.
                    If UCase(oDevice.GetType.FullName) = "DEVCORE.DEVICE" _
                        Or UCase(oDevice.GetType.FullName) = "DEVEQUIPMENT.DEVICE" _
                        Then Return oDevice.GetProperty("Licensed")
                Next
                Return False
            Case "LOG"
                ' Starts from the device's own log, then appends each account's events, filling a
                ' blank Device field with that account's Name so entries stay attributable, and
                ' finally sorts the combined list by Time.
                Dim oLog As dbPacket = m_Log.Clone("")
                For Each oAccount As IDevice In Accounts(Nothing)
                    Dim sName As String = oAccount.GetProperty("Name")
                    Dim oData As dbPacket = Nothing
                    oData = oAccount.GetProperty("Log")
                    If oData Is Nothing Then Continue For
                    For Each oEvent As dbPacket In oData.SubPackets
                        If Len(oEvent.Value("Device", Nothing)) = 0 Then
                            oEvent.Value("Device", Nothing) = sName
                        End If
                        oLog.Append(oEvent.Clone(""))
                    Next
                Next
                oLog.Sort("Time", True)
                Return oLog
            Case "CALLCENTERS", "OUTGOINGAS", "OUTGOINGS", "OUTGOINGSCONFIGURATION", "DISPOSITIONS", "REASONS", "SERVICES"
                Dim oReturn As dbPacket = Nothing
                SyncLock Accounts(Nothing).SyncRoot
                    For Each oAccount As IDevice In Accounts(Nothing)
                        ' Returns the first non-null packet from any account. Nothing is returned
                        ' when no account supplies one.
                        oReturn = oAccount.GetProperty(sProperty)
                        If Not oReturn Is Nothing Then Return oReturn
                    Next
                End SyncLock
                Return Nothing
        End Select
        ' Property names that match no branch return Nothing.
        Return Nothing
    End Function

End Class
