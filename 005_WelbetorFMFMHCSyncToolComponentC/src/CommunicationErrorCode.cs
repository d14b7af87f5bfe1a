namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    /// <summary>
    /// 通信エラーコード
    /// </summary>
    public class CommunicationErrorCode
    {
        /// <summary>
        /// Means no result has been set yet; it is distinct from SUCCESS, which is 0.
        /// </summary>
        public const int NONE = -1;

        /// <summary>
        /// 成功
        /// </summary>
        public const int SUCCESS = 0;  

        /// <summary>
        /// ドライバ未インストールエラー
        /// </summary>
        public const int NO_INSTALL_DRIVER = 1;

        /// <summary>
        /// 通信エラー
        /// </summary>
        public const int COMMUNICATION_ERROR = 2;

        /// <summary>
        /// インスタンスエラー
        /// </summary>
        public const int INSTANCE_ERROR = 3;
    }
}
