/*
 * Represents FMDB device data that a parser can fill either from a file path or from an already
 * loaded DCF node, and that can then be written out through the same parser. Both Read overloads
 * pass a successful parse to ReadData, which copies identifying and HART values from the parser
 * into the inherited properties. Failures are logged, and the parser's code is returned. Write
 * first makes sure three directories, resolved through the local communicator proxy, exist. It
 * then asks the parser to write and, on failure, removes only the directories it created itself.
 * Those paths are built from the protocol, ids and DB key, so Write relies on ReadData having run
 * first.
 */
using System;
using Welbetor.FM.FMHCSyncToolLib;
using System.IO;
using Welbetor.FM.FMHCSyncTool.Component.Comm;

namespace Welbetor.FM.FMHCSyncTool.Component.FMHCSyncData
{
    /// <summary>
    /// FMDBのFMHCSyncData
    /// </summary>
    internal class FMHCSyncDataFMDB : FMHCSyncDataComposite
    {
        /// <summary>
        /// Null when the constructor received a parser of another type; all reads and writes go
        /// through it.
        /// </summary>
        private CManagedFMDBDataParser m_parser;    //パーザー
        /// <summary>
        /// Supplies the directory lookup used by Write and is exposed through ComProxy.
        /// </summary>
        private CommunicatorProxy m_localComProxy;  //通信プロキシ

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="_dataId">ユニークID</param>
        /// <param name="_parentId">親ID</param>
        /// <param name="_dataParser">データパーサー</param>
        public FMHCSyncDataFMDB(Guid _dataId, Guid _parentId, IManagedFMHCSyncDataParser _dataParser, CommunicatorProxy _localComProxy)
            : base(_dataId, _parentId)
        {
            //種別にFMDB設定
            DataType = 1003;

            //パーサー設定。失敗時はnull
            m_parser = _dataParser as CManagedFMDBDataParser;

            //通信プロキシ設定
            m_localComProxy = _localComProxy;
        }

        /// <summary>
        /// 機器データ保持クラスの参照
        /// </summary>
        public override IManagedFMHCSyncDataParser MyParser
        {
            get { return m_parser; }
        }

        /// <summary>
        /// 通信プロキシの取得
        /// </summary>
        public override CommunicatorProxy ComProxy
        {
            get { return m_localComProxy; }
        }

        /// <summary>
        /// FMDB読込み
        /// </summary>
        /// <param name="_sourceFileName">読込み対象</param>
        /// <returns>成否</returns>
        public override int Read(string _sourceFileName)
        {
            int retcode = ErrorCode.FailToReadFile; 

            retcode = m_parser.Read(_sourceFileName);
            if (retcode == ErrorCode.SuccessToReadFile)
            {
                ReadData();
            }
            else
            {
                //エラーログ作成
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string message = "";
                logger.CreateLogMessage4FileOperation(retcode, out message);
                message += FileName;
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, message);
            }
            return retcode;
        }

        /// <summary>
        /// FMDB読込み
        /// </summary>
        /// <param name="_sourceData">読込み対象</param>
        /// <returns>成否</returns>
        public override int Read(IFMHCSyncData _sourceData)
        {
            int retcode = ErrorCode.FailToReadFile;

            // The source must carry a parser that reports the DCF file type. In every other case,
            // including a source with no parser, nothing is parsed, retcode stays FailToReadFile,
            // and the error branch is taken.
            if (_sourceData.MyParser != null)
            {
                if (_sourceData.MyParser.GetFileType() == SyncFileType.DCF)
                {
                    // The DCF parser itself is passed in, so the FMDB parser reads from data
                    // already loaded rather than from a path.
                    retcode = m_parser.Read(_sourceData.MyParser);
                }
            }

            if (retcode == ErrorCode.SuccessToReadFile)
            {
                ReadData();
            }
            else
            {
                //エラーログ作成
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string message = "";
                logger.CreateLogMessage4FileOperation(retcode, out message);
                message += FileName;
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, message);
            }
            return retcode;
        }

        /// <summary>
        /// パーズデータをクラスメンバに移行
        /// </summary>
        private void ReadData()
        {
            // Only device identity, addressing, DB key and HART text are copied; file name,
            // version, size, time and attribute stay as Initialize left them. DBKey is set here
            // because the directory lookup in Write needs it.
            ManufactureId = m_parser.GetManufactureID();
            DeviceType = m_parser.GetDeviceType();
            DeviceRevision = m_parser.GetDeviceRevision();

            ProtocolType = m_parser.GetProtocolType();
            DeviceID = m_parser.GetDeviceID();
            DeviceTag = m_parser.GetDeviceTag();
            DeviceLongTag = m_parser.GetDeviceLongTag();
            Address = m_parser.GetAddress();

            DBKey = m_parser.GetDBKey();
            HARTProtocolRev = m_parser.GetHARTProtocolRev();
            HARTDescriptor = m_parser.GetHARTDescriptor();
            HARTMessage = m_parser.GetHARTMessage();

        }

        /// <summary>
        /// FMDB書込み
        /// </summary>
        /// <param name="_fileName">書き込みファイル名</param>
        /// <param name="_fileType">ファイルのタイプ</param>
        /// <returns>成否</returns>
        public override int Write(string _fileName, int _fileType)
        {
            int retcode = ErrorCode.FailToWriteFile;

            //あらかじめ作ってあげる
            bool fmCreated = CreateDirectory("FM");
            bool dtmCreated = CreateDirectory("DTM");
            bool pmCreated = CreateDirectory("PM");

            //ファイルの書込み
            retcode = m_parser.Write(_fileName);

            // On failure, only the directories this call created are removed, so a directory that
            // existed beforehand is left in place.
            if (retcode != ErrorCode.SuccessToWriteFile)
            {
                //作ったディレクトリを削除する
                if (fmCreated) DeleteDirectory("FM");
                if (dtmCreated) DeleteDirectory("DTM");
                if (pmCreated) DeleteDirectory("PM");

                //エラーログ作成
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string message = "";
                logger.CreateLogMessage4FileOperation(retcode, out message);
                message += FileName;
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, message);
             }
            return retcode;

        }

        /// <summary>
        /// 指定のドライブ以下にディレクトリを作成
        /// </summary>
        /// <param name="_createPath">作成するディレクトリ</param>
        /// <returns>新たに作成したか</returns>
        private bool CreateDirectory(string _createPath)
        {
            // The proxy resolves the path from the category name plus this node's protocol, ids
            // and DB key. Only the first returned path is used, and the ushort ids are widened to
            // int for the call.
            string[] searchPath = m_localComProxy.GetDirectories(_createPath, ProtocolType,(int)ManufactureId, (int)DeviceType, (int)DeviceRevision, DBKey);
            if (!System.IO.Directory.Exists(searchPath[0]))
            {
                System.IO.Directory.CreateDirectory(searchPath[0]);
                return true;
            }
            return false;
        }

        /// <summary>
        /// 指定したドライブ以下のディレクトリを削除
        /// </summary>
        /// <param name="_deletePath">削除するディレクトリ</param>
        private void DeleteDirectory(string _deletePath)
        {
            // Resolved with the same arguments as CreateDirectory, so it targets the same path as
            // long as those properties have not changed in between.
            string[] searchPath = m_localComProxy.GetDirectories(_deletePath, ProtocolType, (int)ManufactureId, (int)DeviceType, (int)DeviceRevision, DBKey);
            if (System.IO.Directory.Exists(searchPath[0]))
            {
                System.IO.Directory.Delete(searchPath[0]);
            }
        }

    }


}
