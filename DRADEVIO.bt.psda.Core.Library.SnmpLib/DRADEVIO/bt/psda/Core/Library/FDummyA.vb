Imports DRADEVIO.bt.psda.Core.Library.SnmpLib
Namespace Global.DRADEVIO.bt.psda.Core.Library
Partial Public Class FDummyA

    ''' <summary>
    ''' Hosts a designer-created Snmpmgr component; the form adds no controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '   この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        '   InitializeComponent() の呼び出しの後で初期化処理を追加します。
    End Sub

End Class
End Namespace
