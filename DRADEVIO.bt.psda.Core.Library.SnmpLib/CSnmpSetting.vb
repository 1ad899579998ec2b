''' <summary>
''' Holds one set of SNMP search settings and derives the subnet broadcast address from the stored
''' IP and mask.
''' </summary>
Public Class CSnmpSetting

#Region "フィールド定義"

    Public EnableV1 As Boolean = True

    Public EnableV3 As Boolean = True

    Public UserName As String

    Public CommunityName As String

    Public ContextName As String = ""

    Public IPAddress As String

    Public SubnetAddress As String

    Public Port As Int32

    Public GetConfiguration As Boolean = False

    Public SearchAutpIp As Boolean = False

#End Region

#Region "プロパティ定義"

    Public ReadOnly Property BroadCastAddress() As String
        Get
            Return IPUtility.GetBroadCastAddress(Me.IPAddress, Me.SubnetAddress)
        End Get
    End Property

#End Region

End Class
