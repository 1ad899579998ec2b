' Sends one SNMP v1 set request that writes a fixed integer to the boot-protocol-enable OID of
' interface .1 on the device at the constructor's address, using the write community. Execute
' reports True when the device answers with a zero error status. Any exception raised while
' configuring or sending is reported as False.
Imports nsoftware.IPWorksSSNMP

Public Class CNetworkSetup
    ' OID
    Const OID_KM_IPADDRESS = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3"
    Const OID_KM_SUBNET = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4"
    Const OID_KM_GATEWAY = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5"
    Const OID_KM_BOOT_PROTOCOL_ENABLE = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7"
    Const KM_BOOT_PROTOCOL_ENABLE_VAL = 29
    Const sIfIndex = ".1"

    Private m_SourceIP As String
    Private m_WriteCommunityName As String
    ''' <summary>
    ''' Changed only by the response handler and read by Execute after SendSetRequest returns.
    ''' </summary>
    Private m_Result As Boolean = False

    Public Sub New(ByVal sourceIP As String, ByVal writeCommunityName As String)
        m_SourceIP = sourceIP
        m_WriteCommunityName = writeCommunityName
    End Sub

    Public Function Execute() As Boolean
        Using m_Snmpmgr As New Snmpmgr()
            Try
                ' Shares the manager's local port so that other Snmpmgr instances can be open at
                ' the same time.
                m_Snmpmgr.Config("ShareLocalPort=True")
                m_Snmpmgr.RemoteHost = m_SourceIP
                m_Snmpmgr.Community = m_WriteCommunityName
                m_Snmpmgr.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
                m_Snmpmgr.Timeout = 1

                ' The handler is attached only around the send, so the response to this request is
                ' what sets m_Result.
                AddHandler m_Snmpmgr.OnResponse, AddressOf m_Snmpmgr_OnSetipResponse

                Dim ConfigObject As New SNMPObject()
                ConfigObject.Oid = OID_KM_BOOT_PROTOCOL_ENABLE & sIfIndex
                ConfigObject.Value = KM_BOOT_PROTOCOL_ENABLE_VAL.ToString()
                ConfigObject.ObjectType = SNMPObjectTypes.otInteger
                m_Snmpmgr.Objects.Clear()
                m_Snmpmgr.Objects.Add(ConfigObject)

                m_Snmpmgr.SendSetRequest()

                RemoveHandler m_Snmpmgr.OnResponse, AddressOf m_Snmpmgr_OnSetipResponse

                Return m_Result

            Catch ex As Exception
                Return False
            End Try
        End Using

    End Function

    ''' <summary>
    ''' A non-zero error status marks the result False and interrupts the manager, and any other
    ''' response marks it True.
    ''' </summary>
    Private Sub m_Snmpmgr_OnSetipResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)
        Dim mgr As Snmpmgr = CType(sender, Snmpmgr)
        If e.ErrorStatus <> 0 Then
            m_Result = False
            mgr.Interrupt()
        Else
            m_Result = True
        End If
    End Sub

    Public Sub Dispose()
    End Sub

End Class
