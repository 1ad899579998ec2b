' Contract for an indexed series of IP-setting requests. SetCount gives the number of items; each
' item is sent by index through SetIpRequest and named by GetItemName. A separate
' boot-protocol-auto request exists, and replies go to OnSetIpResponse.
Imports nsoftware.IPWorksSSNMP

Public Interface ISetIpSetting

    Property Result() As Boolean

    Property SysOID() As String


    Property IP() As String

    Property Subnet() As String

    Property Gateway() As String

    Property BootProtocolEnable() As Integer

    Property IsBootProtocolAuto() As Boolean

    ReadOnly Property SetCount() As Integer

    Sub SetIpRequest(ByVal index As Integer, ByVal ipAddress As String, ByVal target As Snmpmgr)
    Function GetItemName(ByVal index As Integer) As String
    Sub SetBootProtocolAutoRequest(ByVal ipAddress As String, ByVal target As Snmpmgr)

    Sub OnSetIpResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)

End Interface
