''' <summary>
''' SNMPを用いて処理を行う対象の機器情報を保持するためのクラス
''' </summary>
Public Class CSNMPDevice

    ''' <summary>IPアドレス</summary>
    Public IPAddress As String
    ''' <summary>sysOID</summary>
    Public SysOID As String
    ''' <summary>sysName</summary>
    Public SysName As String
    ''' <summary>Description</summary>
    Public SysDescription As String
    ''' <summary>MACアドレス</summary>
    Public MacAddress As String

    ''' <summary>
    ''' Created in the constructor, so a new instance never starts with this field as Nothing.
    ''' </summary>
    Public MibData As Hashtable

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New()
        MibData = New Hashtable()
    End Sub

    Public Overrides Function ToString() As String
        ' Unset fields format as empty, so a blank device gives "()".
        Return String.Format("{0}({1})", Me.IPAddress, Me.MacAddress)
    End Function

    ''' <summary>OAP 側で定義している有効なポート番号</summary>
    Public OapPortNo As Integer

    ''' <summary>OAP 側で定義している 有効な SSL True / 無効 False (デフォルト)</summary>
    Public OapIsSsl As Boolean

    ''' <summary>OpenAPI対応バージョン文字列</summary>
    Public OpenApiVersionList As String

    ''' <summary>SNMP の設置場所を表す値</summary>
    Public SysLocation As String

End Class
