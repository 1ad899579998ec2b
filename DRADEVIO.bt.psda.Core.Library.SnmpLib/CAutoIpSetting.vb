' Pushes a new subnet, gateway, boot-protocol value and IP address to one device over SNMPv1, then
' reads settings back to decide success. Execute owns one Snmpmgr for the whole run. It sends four
' separate SetRequests, and m_Snmpmgr_OnSetipResponse interrupts the session on an error status.
' It then reads sysObjectID, picks an IGetSysNameSetting through createGetRequest, lets that
' object prepare and handle a final GetRequest, and returns its Result.
Imports nsoftware.IPWorksSSNMP

Public Class CAutoIpSetting

#Region "Member Variables"
    ''' <summary>
    ''' Table column OIDs, always used with sIfIndex appended, both when writing and when matching
    ''' read-back OIDs.
    ''' </summary>
    Private Const OID_KM_IPADDRESS As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3"
    Private Const OID_KM_SUBNET As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4"
    Private Const OID_KM_GATEWAY As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5"
    Private Const OID_KM_BOOT_PROTOCOL_ENABLE As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7" '1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7.1 = 17(autoip)
    ''' <summary>
    ''' Written to the boot-protocol column as an integer, and expected back unchanged in
    ''' m_Snmpmgr_OnGetIpResponse.
    ''' </summary>
    Private Const KM_BOOT_PROTOCOL_ENABLE_VAL As Integer = 17

    Private Const sIfIndex As String = ".1"

    Private m_SourceIP As String
    Private m_WriteCommunityName As String
    Private m_NewIP As String
    Private m_NewSubnet As String
    Private m_NewGateway As String

    '端末のsysobjectID取得用
    Private m_getSysOID As String

    Private oGetSysNameSetting As IGetSysNameSetting

    ''' <summary>
    ''' Set only by m_Snmpmgr_OnGetIpResponse; Execute returns the selected reader's Result instead
    ''' of this field.
    ''' </summary>
    Private m_Result As Boolean = False
#End Region
    Public Sub New(ByVal sourceIP As String, _
                   ByVal writeCommunityName As String, _
                   ByVal NewIp As String, _
                   ByVal NewSubnet As String, _
                   ByVal NewGateway As String)
        m_SourceIP = sourceIP
        m_WriteCommunityName = writeCommunityName
        m_NewIP = NewIp
        m_NewSubnet = NewSubnet
        m_NewGateway = NewGateway
    End Sub

    ''' <summary>
    ''' 処理の実行
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Execute() As Boolean
        Dim m_Snmpmgr As Snmpmgr = Nothing
        Try

            m_Snmpmgr = New Snmpmgr()
            'DHCPのsnmpと機種依存を回避する
            m_Snmpmgr.Config("ShareLocalPort=True")

            'Snmp設定
            m_Snmpmgr.RemoteHost = m_SourceIP
            m_Snmpmgr.Community = m_WriteCommunityName
            m_Snmpmgr.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
            ' Covers the SetRequests and the sysObjectID read; a reader may change it before the
            ' final GetRequest, as CGetSysNameSettingFiery.SetRequest does with 3.
            m_Snmpmgr.Timeout = 1
            AddHandler m_Snmpmgr.OnResponse, AddressOf m_Snmpmgr_OnSetipResponse

            ' Each value goes out in its own SetRequest with the list cleared first, so each is
            ' accepted or rejected on its own; the IP address is sent last.
            Dim o As New SNMPObject
            o.Oid = OID_KM_SUBNET + sIfIndex
            o.Value = m_NewSubnet
            o.ObjectType = SNMPObjectTypes.otIPAddress
            m_Snmpmgr.Objects.Clear()
            m_Snmpmgr.Objects.Add(o)
            m_Snmpmgr.SendSetRequest()

            o = New SNMPObject()
            o.Oid = OID_KM_GATEWAY + sIfIndex
            o.Value = m_NewGateway
            o.ObjectType = SNMPObjectTypes.otIPAddress
            m_Snmpmgr.Objects.Clear()
            m_Snmpmgr.Objects.Add(o)
            m_Snmpmgr.SendSetRequest()

            '対象端末をオートIPにするために、BOOT_PROTOCOL_ENABLEを17に設定する
            o = New SNMPObject()
            o.Oid = OID_KM_BOOT_PROTOCOL_ENABLE + sIfIndex
            o.Value = KM_BOOT_PROTOCOL_ENABLE_VAL.ToString()
            o.ObjectType = SNMPObjectTypes.otInteger
            m_Snmpmgr.Objects.Clear()
            m_Snmpmgr.Objects.Add(o)
            m_Snmpmgr.SendSetRequest()

            o = New SNMPObject
            o.Oid = OID_KM_IPADDRESS + sIfIndex
            o.Value = m_NewIP
            o.ObjectType = SNMPObjectTypes.otIPAddress

            m_Snmpmgr.Objects.Clear()
            m_Snmpmgr.Objects.Add(o)
            m_Snmpmgr.SendSetRequest()


            ' Detached so the set-error handler does not react to the GetRequests that follow.
            RemoveHandler m_Snmpmgr.OnResponse, AddressOf m_Snmpmgr_OnSetipResponse

            '端末のsysobjectIDを取得しておく
            m_Snmpmgr.Objects.Clear()
            m_Snmpmgr.Objects.Add(New SNMPObject With {.Oid = CMibDefine.OID_MIB2_SYSOID})
            m_Snmpmgr.SendGetRequest()
            ' An empty value passes none of the checks in createGetRequest and yields
            ' CGetSysNameSettingNDL.
            m_getSysOID = m_Snmpmgr.Objects.Item(0).Value
            oGetSysNameSetting = createGetRequest()
            ' The reader prepares the object list for the next GetRequest on this same Snmpmgr.
            oGetSysNameSetting.SetRequest(m_SourceIP, m_Snmpmgr)
            ' Attached only around this one GetRequest, so only its response reaches the reader.
            AddHandler m_Snmpmgr.OnResponse, AddressOf oGetSysNameSetting.OnGetIpResponse
            m_Snmpmgr.SendGetRequest()
            RemoveHandler m_Snmpmgr.OnResponse, AddressOf oGetSysNameSetting.OnGetIpResponse
            Return oGetSysNameSetting.Result
        Catch ex As Exception
            'Tigris以外はエラーにならない（応答なし扱い）
            Return False
        Finally
            ' Runs on both the success and the exception path.
            m_Snmpmgr.Dispose()
            m_Snmpmgr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Order matters: Tigris prefixes such as "1.3.6.1.4.1.18334.1.1.1.2.1.6." also start with
    ''' "1.3.6.1.4.1.18334.1.", so testing the broad prefix first would send those devices to
    ''' CGetSysNameSettingTougou. Tss2 prefixes begin with 1.3.6.1.4.1.2590, so they cannot collide
    ''' with it.
    ''' </summary>
    Private Function createGetRequest() As IGetSysNameSetting
        If CDefineTigris.IsTarget(m_getSysOID) Then
            Return New CGetSysNameSettingTigris()

        ElseIf m_getSysOID.StartsWith("1.3.6.1.4.1.18334.1.") Then
            Return New CGetSysNameSettingTougou()

        ElseIf CDefineTss2.IsTarget(m_getSysOID) Then
            Return New CGetSysNameSettingTss2()

        Else
            ' Any sysObjectID that matches no branch, including an empty one, falls back here.
            Return New CGetSysNameSettingNDL()
        End If
    End Function

    Private Sub m_Snmpmgr_OnSetipResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)
        Dim snmp As Snmpmgr = CType(sender, Snmpmgr)

        If e.ErrorStatus = 0 Then
            Return
        End If
        '一つの命令が失敗中断/成功後中断されると、以後のSetRequestは実行されないため、実行中断をしておく
        snmp.Interrupt()
    End Sub

    ''' <summary>
    ''' Collects the four written values, matched by OID rather than by position. m_Result is True
    ''' only when all four equal what was set. An OID absent from the response leaves its read value
    ''' at "" or 0, so a device still reporting boot protocol 0 gives False.
    ''' </summary>
    Private Sub m_Snmpmgr_OnGetIpResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)
        Dim snmp As Snmpmgr = CType(sender, Snmpmgr)

        Dim bootProtocolEnable As Integer 'KM_BOOT_PROTOCOL_ENABLE_VALと比較する

        If e.ErrorStatus = 0 Then

        Else
            '一つの命令が失敗中断/成功後中断されると、以後のSetRequestは実行されないため、実行中断をしておく
            snmp.Interrupt()
        End If

        Dim readIP As String = ""
        Dim readSubnet As String = ""
        Dim readGateway As String = ""
        Dim idx As Integer

        For idx = 0 To snmp.Objects.Count - 1
            Select Case snmp.Objects.Item(idx).Oid
                Case OID_KM_SUBNET + sIfIndex
                    readSubnet = snmp.Objects.Item(idx).Value
                Case OID_KM_GATEWAY + sIfIndex
                    readGateway = snmp.Objects.Item(idx).Value
                Case OID_KM_IPADDRESS + sIfIndex
                    readIP = snmp.Objects.Item(idx).Value
                Case OID_KM_BOOT_PROTOCOL_ENABLE + sIfIndex
                    bootProtocolEnable = Convert.ToInt32(snmp.Objects.Item(idx).Value)
            End Select
        Next

        If m_NewIP.Equals(readIP) AndAlso _
           m_NewSubnet.Equals(readSubnet) AndAlso _
           m_NewGateway.Equals(readGateway) AndAlso _
           KM_BOOT_PROTOCOL_ENABLE_VAL = bootProtocolEnable Then

            m_Result = True
        Else

            m_Result = False
        End If
    End Sub

    ''' <summary>
    ''' 解放処理
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose()
    End Sub
End Class
