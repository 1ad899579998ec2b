''' <summary>
''' Classifies a device by sysObjectID prefix against three entries built in the shared constructor;
''' Nothing or empty gives False.
''' </summary>
Public Class CDefineTss2

    '対象OIDのリスト
    Private Shared m_TargetOidList As System.Collections.Specialized.StringCollection

    Shared Sub New()
        m_TargetOidList = New System.Collections.Specialized.StringCollection()
        ' These entries have no trailing dot, so "1.3.6.1.4.1.2590.1.1.1.2.1.950" would also match
        ' this one.
        m_TargetOidList.Add("1.3.6.1.4.1.2590.1.1.1.2.1.95")
        m_TargetOidList.Add("1.3.6.1.4.1.2590.1.1.1.2.1.36")
        m_TargetOidList.Add("1.3.6.1.4.1.2590.1.1.1.2.1.37")
    End Sub

    Public Shared Function IsTarget(ByVal sysOID As String) As Boolean
        If sysOID Is Nothing OrElse sysOID.Length = 0 Then
            Return False
        End If

        For Each value As String In m_TargetOidList
            If sysOID.StartsWith(value) Then
                Return True
            End If
        Next

        Return False
    End Function
End Class
