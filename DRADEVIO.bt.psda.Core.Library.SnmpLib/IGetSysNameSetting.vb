' Contract for the device-family readers that CSysNameGet drives. CSysNameGet calls SetRequest and
' sends, then calls SetRequestForV6 and sends again only when SupportIpv6Request is True. It
' routes both replies to OnGetIpResponse and returns Result. The remaining properties hold the
' values CSysNameGet forwards to its callers.
Imports nsoftware.IPWorksSSNMP

Public Interface IGetSysNameSetting

    ''' <summary>
    ''' IPアドレス取得リクエストを設定します。
    ''' </summary>
    ''' <remarks></remarks>
    Sub SetRequest(ByVal ipAddress As String, ByVal target As Snmpmgr)

    ''' <summary>
    ''' Called on the same Snmpmgr after the IPv4 request, and only when SupportIpv6Request is True;
    ''' CSysNameGet ignores exceptions thrown here.
    ''' </summary>
    Sub SetRequestForV6(ByVal ipAddress As String, ByVal target As Snmpmgr)

    ''' <summary>
    ''' 入力されたIPアドレス取得リクエストの応答を処理する処理をインプリメントします。
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Sub OnGetIpResponse(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSNMP.SnmpmgrResponseEventArgs)

    ''' <summary>
    ''' 設定用プロパティです。
    ''' </summary>
    ''' <remarks></remarks>
    Property Result() As Boolean

    ReadOnly Property SupportIpv6Request() As Boolean

    Property SysOID() As String

    Property SysName() As String

    Property SysLocation() As String

    Property Subnet() As String

    Property Gateway() As String

    Property BootProtocolEnable() As Integer

    Property IsBootProtocolAuto() As Boolean

    Property EnableIpv6() As Boolean

    Property IsIpv6Auto() As Boolean

    Property IpV6Global() As String

    Property Ipv6Local() As String

    Property Ipv6Router() As String

    Property Ipv6Prefix() As Integer

End Interface
