' Stand-in for the SNMP object, object list and enums of the commercial nsoftware.IPWorksSSNMP
' component (not available here): only the members the SNMP library
' (DRADEVIO.bt.psda.Core.Library.SnmpLib) uses.
Imports System.Net
Imports System.Text

''' <summary>SNMP version of a manager.</summary>
Public Enum SnmpmgrSNMPVersions
    snmpverV1 = 1
    snmpverV2c = 2
End Enum

''' <summary>Type of an object's value; each member is its BER tag.</summary>
Public Enum SNMPObjectTypes
    otInteger = &H2
    otOctetString = &H4
    otNull = &H5
    otObjectId = &H6
    otIPAddress = &H40
    otCounter32 = &H41
    otGauge32 = &H42
    otTimeTicks = &H43
End Enum

''' <summary>
''' One variable binding. Value is the text form, ValueB the raw bytes; whichever was set last is
''' what a set request sends.
''' </summary>
Public Class SNMPObject
    Private m_Oid As String = ""
    Private m_sValue As String
    Private m_abValue As Byte()
    Private m_eType As SNMPObjectTypes = SNMPObjectTypes.otOctetString

    Public Property Oid() As String
        Get
            Return m_Oid
        End Get
        Set(ByVal value As String)
            m_Oid = value
        End Set
    End Property

    Public Property ObjectType() As SNMPObjectTypes
        Get
            Return m_eType
        End Get
        Set(ByVal value As SNMPObjectTypes)
            m_eType = value
        End Set
    End Property

    Public Property Value() As String
        Get
            If m_sValue IsNot Nothing Then
                Return m_sValue
            End If
            If m_abValue Is Nothing Then
                Return ""
            End If
            Return Ber.ContentToText(CInt(m_eType), m_abValue)
        End Get
        Set(ByVal value As String)
            m_sValue = value
            m_abValue = Nothing
        End Set
    End Property

    Public Property ValueB() As Byte()
        Get
            If m_abValue IsNot Nothing Then
                Return m_abValue
            End If
            Return Ber.TextToContent(CInt(m_eType), m_sValue)
        End Get
        Set(ByVal value As Byte())
            m_abValue = value
            m_sValue = Nothing
        End Set
    End Property

    ''' <summary>Fills the object from a received binding.</summary>
    Friend Sub SetReceived(ByVal sOid As String, ByVal nTag As Integer, ByVal abContent As Byte())
        m_Oid = sOid
        m_eType = CType(nTag, SNMPObjectTypes)
        m_abValue = abContent
        m_sValue = Nothing
    End Sub
End Class

''' <summary>The objects of a request; after a response they are the response's bindings.</summary>
Public Class SNMPObjectList
    Private ReadOnly m_List As New List(Of SNMPObject)

    Public Sub Add(ByVal obj As SNMPObject)
        SyncLock m_List
            m_List.Add(obj)
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock m_List
            m_List.Clear()
        End SyncLock
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            SyncLock m_List
                Return m_List.Count
            End SyncLock
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As SNMPObject
        Get
            SyncLock m_List
                Return m_List(index)
            End SyncLock
        End Get
    End Property

    Friend Function ToArray() As SNMPObject()
        SyncLock m_List
            Return m_List.ToArray()
        End SyncLock
    End Function

    Friend Sub Replace(ByVal aObjects As IEnumerable(Of SNMPObject))
        SyncLock m_List
            m_List.Clear()
            m_List.AddRange(aObjects)
        End SyncLock
    End Sub
End Class
