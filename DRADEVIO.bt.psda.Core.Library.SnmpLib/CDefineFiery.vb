''' <summary>
''' Recognises devices by exact sysObjectID from a fixed list built once in the shared constructor;
''' IsFiery is a plain membership test.
''' </summary>
Public Class CDefineFiery


    '対象OIDのリスト
    'なんだかんだで定期的に更新する必要あり。
    Private Shared m_FieryOIDList As System.Collections.Specialized.StringCollection

    Shared Sub New()
        ' Because the lookup is exact, the forms with and without a trailing ".1" need separate
        ' entries.
        m_FieryOIDList = New System.Collections.Specialized.StringCollection()
        'Imagistics, Dell Bizhub Dell(bizhub1030向け)
        m_FieryOIDList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.1.4")
        m_FieryOIDList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.17.4")

        '↑に.1つけました。
        'Imagistics, Dell Bizhub Dell(bizhub1030向け)
        m_FieryOIDList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.1.4.1")
        m_FieryOIDList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.17.4.1")

        '↓のm_FieryOIDは利用するか不明です。(of 20080401)
        'Imagistics（Bizhub 向けはわかりません）
        m_FieryOIDList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.20.4.1")
        'Bizhub
        m_FieryOIDList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.20.5.1")
        'Imagistics（Bizhub 向けはわかりません）
        m_FieryOIDList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.21.4.1")
        'Bizhub
        m_FieryOIDList.Add("1.3.6.1.4.1.18334.1.1.1.2.1.21.5.1")
    End Sub

    ''' <summary>
    ''' Contains compares whole strings, so "1.3.6.1.4.1.18334.1.1.1.2.1.1.4.2" gives False even
    ''' though it starts with a listed entry.
    ''' </summary>
    Public Shared Function IsFiery(ByVal sysOID As String) As Boolean
        If m_FieryOIDList.Contains(sysOID) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
