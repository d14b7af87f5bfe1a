using System.IO;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    /// <summary>
    /// 通信ライブラリインターフェイス
    /// </summary>
    public interface ICommunicator
    {
        /// <summary>
        /// 接続要求
        /// </summary>
        /// <returns></returns>
        int Connect();

        /// <summary>
        /// 切断要求
        /// </summary>
        /// <returns></returns>
        int DisConnect();

        /// <summary>
        /// フォルダ取得
        /// </summary>
        /// <param name="_requestPath"></param>
        /// <returns></returns>
        string[] GetDirectories(string _requestPath, string _protocolType, int _manufactureId, int _devType, int _devRev, string _dbKey);

        /// <summary>
        /// Overloads without a SearchOption search only the top directory in the simulator.
        /// </summary>
        string[] GetDirectories(string _requestPath, string _wildcard, ref int _errorCode);

        /// <summary>
        /// _errorCode is set through ref; in the simulator it is SUCCESS on every return.
        /// </summary>
        string[] GetDirectories(string _requestPath, string _wildcard, SearchOption _searchOption, ref int _errorCode);

        /// <summary>
        /// ファイル取得
        /// </summary>
        /// <param name="_requestPath"></param>
        /// <returns></returns>
        string[] GetFiles(string _requestPath, string _wildcard, ref int _errorCode);

        /// <summary>
        /// The return value is used in place of an error, so callers should check _errorCode before
        /// trusting it.
        /// </summary>
        string[] GetFiles(string _requestPath, string _wildcard, SearchOption _searchOption, ref int _errorCode);

        /// <summary>
        /// ファイル取得
        /// </summary>
        /// <param name="_remotePath"></param>
        /// <param name="_localPath"></param>
        /// <returns></returns>
        int CopyFilesFromHC(string _remotePath, string _localPath);

        /// <summary>
        /// 接続状態
        /// </summary>
        bool IsConnected { get; }
    }
}
