Imports DRADEVIO.bt.psda.Core.Library.SnmpLib
Namespace Global.DRADEVIO.bt.psda.Core.Library
Partial Public Class FDummyA
    Inherits System.Windows.Forms.Form

#Region " コード間で使用される Windows フォーム デザイナ サポート コードです "

    '   フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    '   Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Snmpmgr1 As nsoftware.IPWorksSSNMP.Snmpmgr

    '   メモ: 以下のプロシージャは Windows フォーム デザイナで
    '   必要です。Windows フォーム デザイナを使用して変更を行うことが
    '   できます。コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Snmpmgr1 = New nsoftware.IPWorksSSNMP.Snmpmgr(Me.components)
        Me.SuspendLayout()
        '
        'Snmpmgr1
        '
        Me.Snmpmgr1.About = "IP*Works! S/SNMP V9 [Build 5638]"
        '
        'FDummyA
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.Name = "FDummyA"
        Me.Text = "FDummyA"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
