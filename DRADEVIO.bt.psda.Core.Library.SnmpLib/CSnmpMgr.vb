' Sends SNMP v1 set and get requests through one shared IPWorks Snmpmgr component and reports the
' results through events rather than return values. SetValue and GetIP each load the component's
' Objects list, attach a response handler and send. That handler reads the reply, detaches itself,
' interrupts and disposes the shared component, and then raises OnAutoIpSetSuccess or
' OnGetIpResponse. Because a response disposes m_Snmpmgr, one reply ends the use of this
' instance's component.
Imports nsoftware.IPWorksSSNMP

Public Class CSnmpMgr

    Public Enum EObjectType
        OctetString
        IPAddress
        Oid
        IntegerData
    End Enum

    ''' <summary>
    ''' Declared WithEvents so the empty OnError handler below is wired by Handles, while the
    ''' response handlers are attached per call with AddHandler.
    ''' </summary>
    Friend WithEvents m_Snmpmgr As Snmpmgr


    Private Const OID_KM_IPADDRESS = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3"
    Private Const OID_KM_SUBNET = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4"
    Private Const OID_KM_GATEWAY = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5"
    Private Const OID_KM_BOOT_PROTOCOL_ENABLE = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7"
    ''' <summary>
    ''' Instance suffix appended to each OID, e.g. OID_KM_SUBNET plus this gives an OID ending in
    ''' 1.1.1.4.1, which is the exact string the get response is matched against.
    ''' </summary>
    Private Const sIfIndex As String = ".1"


    Public Event OnAutoIpSetSuccess(ByVal sender As Object, ByVal newAddress As String)
    Public Event OnGetIpResponse(ByVal ip As String, ByVal subnet As String, ByVal gateway As String, ByVal bootProtocolEnable As Integer)

    Public Sub New()
        m_Snmpmgr = New Snmpmgr
        ' ShareLocalPort lets this component bind a local port that other Snmpmgr instances, such
        ' as the one CSysNameGet creates, also use.
        m_Snmpmgr.Config("ShareLocalPort=True")
    End Sub

    Public Sub SetValue(ByVal IP As String, ByVal Community As String, ByVal Oid As String, ByVal Value As Object, ByVal objectType As EObjectType)
        m_Snmpmgr.RemoteHost = IP
        m_Snmpmgr.Community = Community
        m_Snmpmgr.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
        ' With Timeout 0 the send does not wait for the reply here, and completion is reported
        ' only through the OnResponse handler attached below.
        m_Snmpmgr.Timeout = 0
        Dim obj As New SNMPObject
        obj.Oid = Oid
        ' Convert.ToString turns Nothing into an empty string; how the text is interpreted comes
        ' only from the ObjectType chosen below.
        obj.Value = Convert.ToString(Value)
        Select Case objectType
            Case EObjectType.IntegerData
                obj.ObjectType = SNMPObjectTypes.otInteger
                Exit Select
            Case EObjectType.IPAddress
                obj.ObjectType = SNMPObjectTypes.otIPAddress
                Exit Select
            Case EObjectType.OctetString
                obj.ObjectType = SNMPObjectTypes.otOctetString
                Exit Select
            Case EObjectType.Oid
                obj.ObjectType = SNMPObjectTypes.otObjectId
                Exit Select
            ' Reached only by an enum value outside the four named members, which is then sent as
            ' an octet string.
            Case Else
                obj.ObjectType = SNMPObjectTypes.otOctetString
                Exit Select
        End Select

        ' Clearing first makes the set request carry exactly this one variable binding, even after
        ' an earlier GetIP filled the list.
        m_Snmpmgr.Objects.Clear()
        m_Snmpmgr.Objects.Add(obj)

        ' Attached per call rather than via Handles, so the set and get paths can use different
        ' handlers on the same component.
        AddHandler m_Snmpmgr.OnResponse, AddressOf Me.m_Snmpmgr_OnSetipResponse
        m_Snmpmgr.SendSetRequest()
        Return
    End Sub

    Private Sub m_Snmpmgr_OnSetipResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)

        Dim obj As Snmpmgr = CType(sender, Snmpmgr)
        ' Detaching before raising the event keeps a later response from reaching this handler
        ' again.
        RemoveHandler obj.OnResponse, AddressOf Me.m_Snmpmgr_OnSetipResponse

        obj.Interrupt()
        obj.Dispose()

        ' Reports the responding agent's address, not the value that was set, and is raised for
        ' any response whatever its error status.
        RaiseEvent OnAutoIpSetSuccess(Me, e.SourceAddress)
        Return
    End Sub

    Public Sub GetIP(ByVal TargetIp As String, ByVal Community As String)
        m_Snmpmgr.RemoteHost = TargetIp
        m_Snmpmgr.Community = Community
        m_Snmpmgr.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
        m_Snmpmgr.Timeout = 0
        m_Snmpmgr.Objects.Clear()

        Dim obj As New SNMPObject
        obj.Oid = OID_KM_SUBNET + sIfIndex
        m_Snmpmgr.Objects.Add(obj)

        obj = New SNMPObject
        obj.Oid = OID_KM_GATEWAY + sIfIndex
        m_Snmpmgr.Objects.Add(obj)

        obj = New SNMPObject
        obj.Oid = OID_KM_BOOT_PROTOCOL_ENABLE + sIfIndex
        m_Snmpmgr.Objects.Add(obj)

        AddHandler m_Snmpmgr.OnResponse, AddressOf Me.m_Snmpmgr_OnGetipResponse
        m_Snmpmgr.SendGetRequest()
        Return
    End Sub


    Private Sub m_Snmpmgr_OnGetipResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)
        Dim obj As Snmpmgr = CType(sender, Snmpmgr)
        Dim IP As String = ""
        Dim Subnet As String = ""
        Dim Gateway As String = ""
        Dim BootProtocolEnable As Integer

        ' The reported IP is the address the reply came from, because no IP OID is requested, only
        ' the three below.
        IP = e.SourceAddress

        Dim i As Integer = 0
        For i = 0 To obj.Objects.Count - 1

            ' Matches on the full OID including sIfIndex. Other bindings are ignored, and any of
            ' the three that is not returned stays empty or 0.
            Select Case obj.Objects.Item(i).Oid
                Case OID_KM_SUBNET + sIfIndex
                    Subnet = obj.Objects.Item(i).Value
                    Exit Select
                Case OID_KM_GATEWAY + sIfIndex
                    Gateway = obj.Objects.Item(i).Value
                    Exit Select
                Case OID_KM_BOOT_PROTOCOL_ENABLE + sIfIndex
                    ' A value that is not numeric text makes Convert.ToInt32 throw inside this
                    ' handler, before the cleanup below runs.
                    BootProtocolEnable = Convert.ToInt32(obj.Objects.Item(i).Value)
                    Exit Select

            End Select
        Next
        RemoveHandler m_Snmpmgr.OnResponse, AddressOf Me.m_Snmpmgr_OnGetipResponse
        m_Snmpmgr.Interrupt()
        m_Snmpmgr.Dispose()

        RaiseEvent OnGetIpResponse(IP, Subnet, Gateway, BootProtocolEnable)

    End Sub

    Public Sub Dispose()
        m_Snmpmgr.Interrupt()
        m_Snmpmgr.Dispose()
    End Sub

    ''' <summary>
    ''' Errors reported through OnError are received and dropped, so callers get no event for them.
    ''' </summary>
    Private Sub m_Snmpmgr_OnError(ByVal sender As Object, ByVal e As SnmpmgrErrorEventArgs) Handles m_Snmpmgr.OnError
    End Sub
End Class
