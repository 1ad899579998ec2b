namespace DRADEVIO.bt.psda.Plugin.LMU
{
    /// <summary>
    /// V4パスワード管理
    /// </summary>
    /// <remarks>
    /// V4パスワードを管理する
    /// </remarks>
    class PackPassword
    {
        /// <summary>
        /// Holds three strings exactly as given; their content is never checked.
        /// </summary>
        private string m_sOpenAPIName;
        private string m_sOpenAPIPass;
        private string m_sAdminPass;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <remarks>
        /// V4パスワードを空の値で初期化する
        /// </remarks>
        public PackPassword()
        {
            /* 一旦パスワードエリアを空にしておく */
            m_sOpenAPIName = "";
            // All three start empty, so Get returns empty strings rather than null before Set is
            // called.
            m_sOpenAPIPass = "";
            m_sAdminPass = "";
        }

        /// <summary>
        /// パスワード設定
        /// </summary>
        /// <remarks>
        /// 設定値をV4パスワードに対して設定する
        /// </remarks>
        /// <param name="sOpenAPIName">OpenAPIユーザー名</param>
        /// <param name="sOpenAPIPass">OpenAPIパスワード</param>
        /// <param name="sAdminPass">管理者パスワード</param>
        /// <returns>ture : 正常終了 false : 異常終了</returns>
        public bool Set(string sOpenAPIName, string sOpenAPIPass, string sAdminPass)
        {
            /* 指定された値をセットする */
            m_sOpenAPIName = sOpenAPIName;
            // Values are stored as passed, null included. Nothing is validated, so the method
            // always returns true.
            m_sOpenAPIPass = sOpenAPIPass;
            m_sAdminPass = sAdminPass;

            return true;
        }

        /// <summary>
        /// パスワード取得
        /// </summary>
        /// <remarks>
        /// V4パスワードから情報を取得する
        /// </remarks>
        /// <param name="sOpenAPIName">OpenAPIユーザー名</param>
        /// <param name="sOpenAPIPass">OpenAPIパスワード</param>
        /// <param name="sAdminPass">管理者パスワード</param>
        /// <returns>ture : 正常終了 false : 異常終了</returns>
        public bool Get(ref string sOpenAPIName, ref string sOpenAPIPass, ref string sAdminPass)
        {
            /* 格納されている値を返す */
            sOpenAPIName = m_sOpenAPIName;
            // Results come back through the ref parameters, and the return value is always true.
            sOpenAPIPass = m_sOpenAPIPass;
            sAdminPass = m_sAdminPass;

            return true;
        }
    }
}
