namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    /// <summary>
    /// ローカルフォルダオブジェクト要求引数
    /// </summary>
    public enum LocalRequestArgCode
    {
        /// <summary>
        /// FMデータベースパス
        /// </summary>
        GetFMDBPath,
        /// <summary>
        /// DTMパス
        /// </summary>
        GetDTMPath,
        /// <summary>
        /// FM.dtm,PM.dtm共通ファイル群
        /// </summary>
        GetFMPath,
        /// <summary>
        /// PM.dtmファイル
        /// </summary>
        GetPMPath,
        /// <summary>
        /// 機器情報フォルダパス
        /// </summary>
        GetDeviceInfoPath,
    }

}
