''' <summary>
''' Holds IPv4 settings to write, plus one flag per setting recording whether it was assigned.
''' </summary>
Public Class CIPSettingInfo

    ' If the value is updated, "true" will be set.
    Public UpdateIP As Boolean = False
    Public UpdateSubnet As Boolean = False
    Public UpdateGateway As Boolean = False
    Public UpdateBootProtocolEnable As Boolean = False
    Private m_IP As String
    Private m_Subnet As String
    Private m_Gateway As String
    Private m_BootProtocolEnable As Integer

    ''' <summary>
    ''' IP address
    ''' </summary>
    Public Property IP() As String
        Get
            Return m_IP
        End Get
        Set(ByVal value As String)
            ' The flag turns True on any assignment, even of the same value or Nothing. This class
            ' never clears it, so callers reset the public fields.
            m_IP = value
            UpdateIP = True
        End Set
    End Property

    ''' <summary>
    ''' Subnet
    ''' </summary>
    Public Property Subnet() As String
        Get
            Return m_Subnet
        End Get
        Set(ByVal value As String)
            m_Subnet = value
            UpdateSubnet = True
        End Set
    End Property

    ''' <summary>
    ''' Gateway
    ''' </summary>
    Public Property Gateway() As String
        Get
            Return m_Gateway
        End Get
        Set(ByVal value As String)
            m_Gateway = value
            UpdateGateway = True
        End Set
    End Property

    ''' <summary>
    ''' Get or set Boot Protocol Enable
    ''' </summary>
    Public Property BootProtocolEnable() As Integer
        Get
            Return m_BootProtocolEnable
        End Get
        Set(ByVal value As Integer)
            m_BootProtocolEnable = value
            UpdateBootProtocolEnable = True
        End Set
    End Property

    ''' <summary>
    ''' Get the infor number which needs to be update.
    ''' </summary>
    Public Function GetUpdateCount() As Integer
        ' Counts the set flags, from 0 to 4. For example, assigning IP twice and Gateway once
        ' gives 2.
        Dim Count As Integer = 0
        If (UpdateBootProtocolEnable) Then
            Count += 1
        End If
        If (UpdateGateway) Then
            Count += 1
        End If
        If (UpdateIP) Then
            Count += 1
        End If
        If (UpdateSubnet) Then
            Count += 1
        End If
        Return Count
    End Function
End Class
