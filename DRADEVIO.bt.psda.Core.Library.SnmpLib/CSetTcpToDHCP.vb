' Switches a device's boot protocol to automatic with one SNMPv1 set request, using a new Snmpmgr
' for each Execute call. Execute registers the response handler, sends the single write and
' returns the m_Result that the handler left behind.
Imports nsoftware.IPWorksSSNMP

''' <summary>
''' 対象機器のTCP/IP設定をDHCPに設定する
''' </summary>
Public Class CSetTcpToDHCP

#Region "定数"
    ' OIDを表す定数（共通）
    Private Const OID_KM_BOOT_PROTOCOL_ENABLE As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7"
    ''' <summary>
    ''' Same automatic boot-protocol value and OID as the Tougou IPv4 class uses.
    ''' </summary>
    Private Const KM_BOOT_PROTOCOL_ENABLE_VAL As Integer = 29
    Private Const sIfIndex As String = ".1"
#End Region

#Region "private変数"
    Private m_SourceIP As String
    Private m_WriteCommunityName As String
    Private m_Result As Boolean
#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New(ByVal sourceIP As String, ByVal writeCommunityName As String)
        m_Result = False
        m_SourceIP = sourceIP
        m_WriteCommunityName = writeCommunityName
    End Sub
#End Region

#Region "public"

    ''' <summary>
    ''' 実行
    ''' </summary>
    Public Function Execute() As Boolean

        Dim snmpMGR As Snmpmgr = Nothing
        Try
            snmpMGR = New Snmpmgr()
            snmpMGR.Config("ShareLocalPort=True")
            snmpMGR.RemoteHost = m_SourceIP
            snmpMGR.Community = m_WriteCommunityName
            snmpMGR.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
            snmpMGR.Timeout = 1

            'イベントハンドラを追加
            AddHandler snmpMGR.OnResponse, AddressOf Me.m_Snmpmgr_OnSetipResponse

            Dim obj As SNMPObject = New SNMPObject()

            'ブートプロトコル
            obj.Oid = OID_KM_BOOT_PROTOCOL_ENABLE & sIfIndex
            obj.Value = KM_BOOT_PROTOCOL_ENABLE_VAL.ToString()
            obj.ObjectType = SNMPObjectTypes.otInteger

            'オブジェクト追加
            snmpMGR.Objects.Clear()
            snmpMGR.Objects.Add(obj)
            ' m_Result is read right after SendSetRequest returns; if no response handler ran, the
            ' earlier value is returned, which is False after construction. Any exception,
            ' including a failed send, makes Execute return False.
            snmpMGR.SendSetRequest()

            'イベントハンドラを削除
            RemoveHandler snmpMGR.OnResponse, AddressOf Me.m_Snmpmgr_OnSetipResponse

            Return m_Result
        Catch ex As Exception
            Return False
        Finally
            snmpMGR.Dispose()
            snmpMGR = Nothing
        End Try

    End Function

    ''' <summary>
    ''' A nonzero ErrorStatus interrupts the sender and sets m_Result to False; any other response
    ''' sets it to True.
    ''' </summary>
    Private Sub m_Snmpmgr_OnSetipResponse(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSNMP.SnmpmgrResponseEventArgs)
        Dim snmp As Snmpmgr = CType(sender, Snmpmgr)

        'Exception発生していたら抜ける
        If e.ErrorStatus <> 0 Then
            snmp.Interrupt()
            m_Result = False
        Else
            m_Result = True
        End If
    End Sub

    Public Sub Dispose()

    End Sub

#End Region

End Class
