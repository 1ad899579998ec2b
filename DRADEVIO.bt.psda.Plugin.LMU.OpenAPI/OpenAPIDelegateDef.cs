using System.Xml;

namespace DRADEVIO.bt.psda.Plugin.LMU.OpenAPI
{
    #region デリゲート
    #region OpenAPI・アプリ共通
    /// <summary>
    /// リクエストメッセージ送信通知
    /// </summary>
    /// <param name="xmlMsg">受信メッセージ</param>
    public delegate void delegateSendRequestMsg(XmlDocument xmlMsg);

    /// <summary>
    /// レスポンスメッセージ受信通知
    /// </summary>
    /// <param name="xmlMsg">受信メッセージ</param>
    public delegate void delegateRecvResponseMsg(XmlDocument xmlMsg);

    /// <summary>
    /// ニアフル通知受信通知
    /// </summary>
    /// <param name="strIpAddress">IPアドレス</param>
    /// <param name="strMacAddress">Mac address</param>
    /// <param name="strNode">node</param>
    /// <param name="strDevID">device ID</param>
    /// <param name="bFullNotify">Near-Full通知：True 画面表示、False 画面非表示</param>
    public delegate bool delegateNearFullNotify(string strIpAddress, string strMacAddress, string strNode, string strDevID, bool bFullNotify);
    #endregion

    #region LMU追加項目

    /// <summary>
    /// 通知メッセージ受信通知
    /// </summary>
    /// <param name="xmlMsg">受信メッセージ</param>
    public delegate void delegateRecvNotifyMsg(XmlDocument xmlMsg);

    /// <summary>
    /// ログファイル作成進捗通知
    /// </summary>
    /// <param name="nProgress">進捗率</param>
    public delegate bool delegateCreateLogFile(int nProgress);

    /// <summary>
    /// ログファイルダウンロード進捗通知
    /// </summary>
    /// <param name="nProgress">進捗率</param>
    public delegate bool delegateDownloadLogFile(int nProgress);
    #endregion
    #endregion
}
