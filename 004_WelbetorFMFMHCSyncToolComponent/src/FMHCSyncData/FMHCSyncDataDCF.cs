/*
 * Wraps one DCF file as a leaf node of the sync data tree. The constructor keeps the parser only
 * if it is a CManagedDCFDataParser, so a parser of any other type leaves the field null. Read
 * passes the path to that parser. On success it copies every header value the parser reports into
 * the inherited properties and marks the item translatable. On failure it copies only the
 * identifying values and writes an error log line. The node has no communicator proxy, and it
 * counts its data through the parser rather than through a child list.
 */
using System;
using System.Text;
using Welbetor.FM.FMHCSyncToolLib;

namespace Welbetor.FM.FMHCSyncTool.Component.FMHCSyncData
{
    /// <summary>
    /// DCFのFMHCSyncDataクラス
    /// </summary>
    internal class FMHCSyncDataDCF : FMHCSyncDataItem
    {
        /// <summary>
        /// Set once in the constructor and used by every parser-backed member; it is null when the
        /// parser passed in is of another type.
        /// </summary>
        private CManagedDCFDataParser m_parser;    //パーサー

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="_dataId">ユニークID</param>
        /// <param name="_parentId">親ID</param>
        /// <param name="_dataParser">データパーサー</param>
        public FMHCSyncDataDCF(Guid _dataId, Guid _parentId, IManagedFMHCSyncDataParser _dataParser)
            : base(_dataId, _parentId)
        {
            //種別にDCF設定
            DataType = 1004;

            //パーサー設定。失敗時はnull
            m_parser = _dataParser as CManagedDCFDataParser;

            //ユーザチェックステータスをアンチェックにしておく
            base.UserCheckStatus = false;
        }

        /// <summary>
        /// 機器データ保持クラスの参照
        /// </summary>
        public override IManagedFMHCSyncDataParser MyParser
        {
            get { return m_parser; }
        }

        // コミュニケータープロキシ
        public override Comm.CommunicatorProxy ComProxy
        {
            get { return null; }
        }

        /// <summary>
        /// パーサーのデータ数を返す
        /// </summary>
        /// <returns>データ数</returns>
        public override int GetDataCount()
        {
            // A leaf has no child list, so the count is whatever the parser reports for the file
            // it read.
            return m_parser.GetDataCount();
        }

        /// <summary>
        /// DCF読込み
        /// </summary>
        /// <param name="_sourceFileName">読込み対象</param>
        /// <returns>成否</returns>
        public override int Read(string _sourceFileName)
        {
            int retcode = m_parser.Read(_sourceFileName);
            // The parser's return code is both the branch test and the value handed back, so
            // callers compare it with the same ErrorCode constants.
            if (retcode == ErrorCode.SuccessToReadFile)
            {
                //成功
                FileName = _sourceFileName;
                FileVersion = m_parser.GetFileVersion();
                FileSize = m_parser.GetFileSize();
                ProtocolType = m_parser.GetProtocolType();
                ManufactureId = m_parser.GetManufactureID();
                DeviceType = m_parser.GetDeviceType();
                DeviceRevision = m_parser.GetDeviceRevision();
                DeviceID = m_parser.GetDeviceID();
                DeviceTag = m_parser.GetDeviceTag();
                DeviceLongTag = m_parser.GetDeviceLongTag();
                Address = m_parser.GetAddress();
                FileTime = m_parser.GetTime();
                DataAttribute = m_parser.GetAttribute();
                HARTProtocolRev = m_parser.GetHARTProtocolRev();
                HARTDescriptor = m_parser.GetHARTDescriptor();
                HARTMessage = m_parser.GetHARTMessage();
                DDFileName = m_parser.GetDDFileName();
                CanTranslated = true;
            }
            else
            {
                //失敗
                CanTranslated = false;
                // Even on failure, the path and the identifying values the parser could supply are
                // kept, so the item can still be shown and described in the log entry built below.
                FileName = _sourceFileName;
                DeviceTag = m_parser.GetDeviceTag();
                ManufactureId = m_parser.GetManufactureID();
                DeviceType = m_parser.GetDeviceType();
                DeviceRevision = m_parser.GetDeviceRevision();
                DeviceID = m_parser.GetDeviceID();
                FileTime = m_parser.GetTime();

                //エラーログ作成
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string message = "";
                logger.CreateLogMessage4FileOperation(retcode, out message);

                StringBuilder sb = new StringBuilder(message);
                // This runs after the fields above are filled, so the DCF description in the log
                // reflects what the parser returned for this file; the tab separates it from the
                // file-operation text.
                logger.CreateLogMessage4DCFData(this, out message);
                sb.Append("\t");
                sb.Append(message);
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, sb.ToString());
            }
            return retcode;
        }

        /// <summary>
        /// DCF読込み
        /// </summary>
        /// <param name="_sourceData">読込み対象</param>
        /// <returns>成否</returns>
        public override int Read(IFMHCSyncData _sourceData)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// FMHCSyncDataからファイルへの書込は（ローカル）FMDBデータから行う
        /// </summary>
        /// <param name="_fileName">書き込みファイル名</param>
        /// <param name="_fileType">ファイルのタイプ</param>
        /// <returns>成否</returns>
        public override int Write(string _fileName, int _fileType)
        {
            throw new NotImplementedException();
        }
    }
}
