''' <summary>
''' SNMP関連のMIBなどの定数など再利用項目定義
''' </summary>
''' <remarks></remarks>
Public Class CMibDefine

    'SNMPの設定

    ''' <summary>
    ''' IPアドレス設定値
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_KM_IPADDRESS As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3"
    ''' <summary>
    ''' Subnet設定値
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_KM_SUBNET As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4"
    ''' <summary>
    ''' Gateway設定値
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_KM_GATEWAY As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5"
    ''' <summary>
    ''' BootProtocol設定値
    ''' ・ON/OFF
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_KM_USE_BOOT_PROTOCOL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.6"
    ''' <summary>
    ''' BootProtocol設定値
    ''' ・ON
    ''' ・OFF(固定)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_KM_BOOT_PROTOCOL_ENABLE As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7"

    ''' <summary>
    ''' SysOID取得用(標準)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_MIB2_SYSOID As String = "1.3.6.1.2.1.1.2.0"
    ''' <summary>
    ''' SysName取得用
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_MIB2_SYSNAME As String = "1.3.6.1.2.1.1.5.0"
    ''' <summary>
    ''' SysLocation取得用
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_MIB2_SYSLOCATION As String = "1.3.6.1.2.1.1.6.0"
    ''' <summary>
    ''' お試しTissis/DDIP V5以降のMIB
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_KMIPVERSION As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.3.0"

    ''' <summary>
    ''' IPv6 自動構成用
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_IPV6AUTO As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.2.1"

    ''' <summary>
    ''' IPv6 グローバルアドレス
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_IPV6GLOBAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.3.1"

    ''' <summary>
    ''' IPv6 リンクローカルアドレス
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_IPV6LOCAL As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.4.1"

    ''' <summary>
    ''' IPv6 ルーターアドレス
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_IPV6ROUTER As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.5.1"
    ''' <summary>
    ''' IPv6 プレフィックス
    ''' </summary>
    ''' <remarks></remarks>
    Public Const OID_IPV6PREFIX As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.4.1.6.1"


End Class
