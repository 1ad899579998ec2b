''' <summary>
''' Classifies a device by sysObjectID prefix against a fixed list built once in the shared
''' constructor. IsTarget returns True when the OID starts with any listed entry.
''' </summary>
Public Class CDefineTigris

    '対象OIDのリスト
    'なんだかんだで定期的に更新する必要あり。
    Private Shared m_TargetOidList As System.Collections.Specialized.StringCollection

    'カレンダー機能が使えるようになるときはTigrisじゃなくなる?
    Shared Sub New()
        ' Entries are prefixes, not full OIDs.
        m_TargetOidList = New System.Collections.Specialized.StringCollection()
        '1.3.6.1.4.1.18334.1.1.1.2.1.6. - DRPFC01
        '1.3.6.1.4.1.18334.1.1.1.2.1.7. - DRPFC02
        '1.3.6.1.4.1.18334.1.1.1.2.1.8. - DRPFC03
        '1.3.6.1.4.1.18334.1.1.1.2.1.54 - bizhub
        '1.3.6.1.4.1.18334.1.1.1.2.1.55 - bizhub
        '1.3.6.1.4.1.18334.1.1.1.2.1.56 - bizhub再
        '1.3.6.1.4.1.18334.1.1.1.2.1.2. - Colormodule21, 31
        '1.3.6.1.4.1.18334.1.1.1.2.1.16 - FC80p, 31
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.6.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.7.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.8.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.54.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.55.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.56.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.2.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.16.")

        '1.3.6.1.4.1.18334.1.2.1.2.1.6. -Bridge
        '1.3.6.1.4.1.18334.1.2.1.2.1.7. -Bridge
        '1.3.6.1.4.1.18334.1.2.1.2.1.8. -Bridge
        '1.3.6.1.4.1.18334.1.2.1.2.1.54 - bridge再
        '1.3.6.1.4.1.18334.1.2.1.2.1.55 - bridge再
        '1.3.6.1.4.1.18334.1.2.1.2.1.56 - bridge再
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.2.1.2.1.6.")
        ' The same model numbers as the first group, but under 1.3.6.1.4.1.18334.1.2 instead of
        ' 1.3.6.1.4.1.18334.1.1.
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.2.1.2.1.7.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.2.1.2.1.8.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.2.1.2.1.54.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.2.1.2.1.55.")
        m_TargetOidList.Add("1.3.6.1.4.1.18334.1.2.1.2.1.56.")
    End Sub

    Public Shared Function IsTarget(ByVal sysOID As String) As Boolean
        ' Nothing or empty returns False before the loop, so createGetRequest gets False here
        ' rather than an exception.
        If sysOID Is Nothing OrElse sysOID.Length = 0 Then
            Return False
        End If

        For Each value As String In m_TargetOidList
            If sysOID.StartsWith(value) Then
                Return True
            End If
        Next

        ' Reached only when no entry matched; the list order never changes the result.
        Return False
    End Function
End Class
