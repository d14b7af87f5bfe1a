/*
 * Represents one DTM data item as up to three files that share a base name: a udtm file holding
 * the device data, a txt file holding the reason and the DTM name, vendor and version, and an xml
 * file. Reading from a path reads the txt file first and reads the udtm file only if that
 * succeeds, copying parser values into the inherited properties. Reading from another item
 * converts from that item's parser, but only when it reports the DCF file type. Writing emits
 * either just the udtm file, or the udtm, txt and xml files in that order, stopping at the first
 * failure. The udtm parser is the hub, because the txt and xml outputs take their DTM fields, xml
 * and time from it.
 */
using System;
using System.Text;

using Welbetor.FM.FMHCSyncToolLib;
using Welbetor.FM.FMHCSyncTool.Component.Comm;

namespace Welbetor.FM.FMHCSyncTool.Component.FMHCSyncData
{
    /// <summary>
    /// fmhc sync data item dtm
    /// </summary>
    internal class FMHCSyncDataDTM : FMHCSyncDataItem
    {
        /// <summary>
        /// udtm data parser
        /// </summary>
        private CManagedUDtmDataParser m_udtmDataParser;

        /// <summary>
        /// txt data parser
        /// </summary>
        private CManagedDBTxtDataParser m_txtDataParser;

        /// <summary>
        /// xml data parser
        /// </summary>
        private CManagedDBXmlDataParser m_xmlDataParser;

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="_dataId">data id</param>
        /// <param name="_parentId">parent data id</param>
        /// <param name="_dataParser">data parser</param>
        public FMHCSyncDataDTM(Guid _dataId, Guid _parentId, IManagedFMHCSyncDataParser[] _dataParser)
            : base(_dataId, _parentId)
        {
            DataType = FMHCSyncDataType.DTM_TYPE;
            // The parser array is positional: index 0 must be the udtm parser, 1 the txt parser
            // and 2 the xml parser, which is the order the factory adds them. An array with fewer
            // than three elements throws IndexOutOfRangeException. An element of the wrong type
            // becomes null through "as", so a wrong first element fails at the
            // SetWorkSpaceFolderPath call below with a NullReferenceException.
            m_udtmDataParser = _dataParser[0] as CManagedUDtmDataParser;
            m_txtDataParser = _dataParser[1] as CManagedDBTxtDataParser;
            m_xmlDataParser = _dataParser[2] as CManagedDBXmlDataParser;

            // The udtm parser gets the workspace folder once, at construction, before any Read or
            // Write can use it.
            FMHCSyncDataUtility util = new FMHCSyncDataUtility();
            string workspace = util.GetWorkspaceFolder();
            m_udtmDataParser.SetWorkSpaceFolderPath(workspace);
        }

        /// <summary>
        /// data parser of itself
        /// </summary>
        public override IManagedFMHCSyncDataParser MyParser
        {
            // Only the udtm parser is exposed, so another item that reads from this one sees the
            // udtm data and not the txt or xml parsers.
            get { return m_udtmDataParser; }
        }

        /// <summary>
        /// comminicator proxy
        /// </summary>
        public override CommunicatorProxy ComProxy
        {
            // Returns null because this item has no communicator of its own.
            get { return null; }
        }

        /// <summary>
        /// get count of data
        /// </summary>
        /// <returns>count of data</returns>
        public override int GetDataCount()
        {
            // The count comes from the udtm parser alone.
            return m_udtmDataParser.GetDataCount();
        }

        /// <summary>
        /// read ext file(udtm file & txt file)
        /// </summary>
        /// <param name="_sourceFileName">source file name(udtm file)</param>
        /// <returns>error code</returns>
        public override int Read(string _sourceFileName)
        {
            // FileName is recorded before anything is read, so it is set even when the read fails,
            // and it is the name every later error log of this item appends.
            FileName = _sourceFileName;
            // String.Replace swaps every occurrence of the udtm extension text, giving the same
            // path with the txt extension. If the text does not appear, the name is passed on
            // unchanged.
            string txtFileName = _sourceFileName.Replace(m_udtmDataParser.GetFileExtension(), m_txtDataParser.GetFileExtension());
            // The txt file is read first. If that fails, the udtm file is not touched and all
            // properties keep their previous values.
            int readStatus = m_txtDataParser.Read(txtFileName);
            if (readStatus == ErrorCode.SuccessToReadFile)
            {
                Reason = m_txtDataParser.GetReason();
                DTMName = m_txtDataParser.GetDTMName();
                DTMVendor = m_txtDataParser.GetDTMVendor();
                DTMVersion = m_txtDataParser.GetDTMVersion();

                // The udtm status replaces the txt status as the result, so success here means
                // both files were read.
                readStatus = m_udtmDataParser.Read(_sourceFileName);
                if (readStatus == ErrorCode.SuccessToReadFile)
                {
                    ReadUDtmData();
                }

                // Size and time are copied from the udtm parser even when the udtm read failed, as
                // long as the txt read succeeded.
                FileSize = m_udtmDataParser.GetFileSize();
                FileTime = m_udtmDataParser.GetTime();
            }
            else
            {
                // The log text is the message mapped from the status followed by FileName.
                // CreateLogMessage4FileOperation throws if the status has no mapped message.
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string logMsg = "";
                logger.CreateLogMessage4FileOperation(readStatus, out logMsg);
                logMsg += FileName;
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, logMsg);
            }

            return readStatus;
        }

        /// <summary>
        /// read ext file(udtm file & txt file)
        /// </summary>
        /// <param name="_sourceData">source data(dcf data)</param>
        /// <returns>error code</returns>
        public override int Read(IFMHCSyncData _sourceData)
        {
            // Starts as a failure, so a source without a parser, or with a parser of any type
            // other than DCF, is returned and logged as FailToReadFile.
            int readStatus = ErrorCode.FailToReadFile;

            IManagedFMHCSyncDataParser sourceParser = _sourceData.MyParser;
            if (sourceParser != null && sourceParser.GetFileType() == SyncFileType.DCF)
            {
                // The udtm parser converts straight from the DCF parser. No file is read, and
                // FileName, FileSize and FileTime keep their previous values.
                readStatus = m_udtmDataParser.Read(sourceParser);
            }
            if (readStatus == ErrorCode.SuccessToReadFile)
            {
                ReadUDtmData();
            }
            else
            {
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string logMsg = "";
                logger.CreateLogMessage4FileOperation(readStatus, out logMsg);
                logMsg += FileName;
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, logMsg);
            }

            return readStatus;
        }

        /// <summary>
        /// read device data from udtm data parser
        /// </summary>
        private void ReadUDtmData()
        {
            // Runs only after a successful udtm read, so the parser holds current values. The
            // casts narrow the parser results into ushort and ulong properties; in the default
            // unchecked context an out-of-range value keeps only its low bits, for example 70000
            // becomes 4464 as a ushort.
            FileVersion = m_udtmDataParser.GetFileVersion();
            Address = m_udtmDataParser.GetAddress();
            ManufactureId = (ushort)m_udtmDataParser.GetManufactureID();
            DeviceType = (ushort)m_udtmDataParser.GetDeviceType();
            DeviceRevision = (ushort)m_udtmDataParser.GetDeviceRevision();
            DeviceID = (ulong)m_udtmDataParser.GetDeviceID();
            DeviceTag = m_udtmDataParser.GetDeviceTag();
            ProtocolType = m_udtmDataParser.GetProtocolType();
        }

        /// <summary>
        /// write dtm file(udtm file, (txt file and xml file))
        /// </summary>
        /// <param name="_fileName">file name</param>
        /// <param name="_fileType">file type</param>
        /// <returns>error code</returns>
        public override int Write(string _fileName, int _fileType)
        {
            // A file type of 1 writes only the udtm file; any other value writes the udtm, txt and
            // xml files.
            int writeStatus = ErrorCode.FailToWriteFile;
            if (_fileType == 1)
            {
                StringBuilder fileName = new StringBuilder(_fileName);
                // Contains matches the extension text anywhere in the name, so a name that holds
                // it in the middle gets nothing appended.
                if (!_fileName.Contains(m_udtmDataParser.GetFileExtension()))
                {
                    fileName.Append(m_udtmDataParser.GetFileExtension());
                }
                // The tag mode is read from the shared FMInfo instance on every write, so a change
                // there applies to the next file written.
                m_udtmDataParser.SetFMTagMode(FMInfo.GetInstance().TagMode);
                writeStatus = m_udtmDataParser.Write(fileName.ToString());

                if (writeStatus != ErrorCode.SuccessToWriteFile)
                {
                    FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                    string logMsg = "";
                    logger.CreateLogMessage4FileOperation(writeStatus, out logMsg);
                    // Error logs append FileName, which is the file last read into this item, not
                    // the file being written.
                    logMsg += FileName;
                    logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, logMsg);
                }
            }
            else
            {
                StringBuilder fileName = new StringBuilder(_fileName);
                // Path.GetExtension returns only the last extension, including its dot, so
                // appending is skipped only when that equals the parser's extension text exactly.
                if (System.IO.Path.GetExtension(_fileName) != m_udtmDataParser.GetFileExtension())
                {
                    fileName.Append(m_udtmDataParser.GetFileExtension());
                }
                // Each later file is written only if the previous one succeeded. The result is
                // therefore the status of the first failure, or success when all three were
                // written; files already written stay in place.
                writeStatus = WriteDnsFile(fileName.ToString());
                
                if (writeStatus == ErrorCode.SuccessToWriteFile)
                {
                    writeStatus = WriteTxtFile(fileName.ToString());
                }

                if (writeStatus == ErrorCode.SuccessToWriteFile)
                {
                    writeStatus = WriteXmlFile(fileName.ToString());
                }
            }
            return writeStatus;
        }

        /// <summary>
        /// write udtm file
        /// </summary>
        /// <param name="_fileName">file name</param>
        /// <returns>error code</returns>
        private int WriteDnsFile(string _fileName)
        {
            int writeStatus = ErrorCode.FailToWriteFile;

            // Same tag-mode step as the single-file branch of Write, taken just before the udtm
            // parser writes.
            m_udtmDataParser.SetFMTagMode(FMInfo.GetInstance().TagMode);
            writeStatus = m_udtmDataParser.Write(_fileName);
            
            if (writeStatus != ErrorCode.SuccessToWriteFile)
            {
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string logMsg = "";
                logger.CreateLogMessage4FileOperation(writeStatus, out logMsg);
                logMsg += FileName;
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, logMsg);
            }

            return writeStatus;
        }

        /// <summary>
        /// write txt file
        /// </summary>
        /// <param name="_fileName">file name</param>
        /// <returns>error code</returns>
        private int WriteTxtFile(string _fileName)
        {
            int writeStatus = ErrorCode.FailToWriteFile;

            // Reason comes from this item, but name, vendor, version and GUID come from the udtm
            // parser, so the udtm data must be loaded before this runs. The txt version field is
            // filled from the udtm revision.
            m_txtDataParser.SetReason(Reason);
            m_txtDataParser.SetDTMName(m_udtmDataParser.GetDTMName());
            m_txtDataParser.SetDTMVendor(m_udtmDataParser.GetDTMVendor());
            m_txtDataParser.SetDTMVersion(m_udtmDataParser.GetDTMRevision());
            m_txtDataParser.SetDTMGuid(m_udtmDataParser.GetDTMGuid());
            // new DateTime(ticks) has an unspecified kind, which ToLocalTime treats as UTC, so the
            // udtm time is shifted by the local offset before the txt parser stores it.
            m_txtDataParser.SetTime(new DateTime(m_udtmDataParser.GetTime()).ToLocalTime().Ticks);
            // Derives the txt name from the udtm name by the same text replacement that Read uses,
            // so both stay paired.
            string txtFileName = _fileName.Replace(m_udtmDataParser.GetFileExtension(), m_txtDataParser.GetFileExtension());
            writeStatus = m_txtDataParser.Write(txtFileName);

            if (writeStatus != ErrorCode.SuccessToWriteFile)
            {
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string logMsg = "";
                logger.CreateLogMessage4FileOperation(writeStatus, out logMsg);
                logMsg += FileName;
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, logMsg);
            }

            return writeStatus;
        }

        /// <summary>
        /// write xml file
        /// </summary>
        /// <param name="_fileName">file name</param>
        /// <returns>error code</returns>
        private int WriteXmlFile(string _fileName)
        {
            int writeStatus = ErrorCode.FailToWriteFile;
            // The xml content is passed on from the udtm parser as is, and the time gets the same
            // UTC-to-local shift as the txt file.
            m_xmlDataParser.SetXml(m_udtmDataParser.GetXmlData());
            m_xmlDataParser.SetTime(new DateTime(m_udtmDataParser.GetTime()).ToLocalTime().Ticks);
            string xmlFileName = _fileName.Replace(m_udtmDataParser.GetFileExtension(), m_xmlDataParser.GetFileExtension());
            writeStatus = m_xmlDataParser.Write(xmlFileName);

            if (writeStatus != ErrorCode.SuccessToWriteFile)
            {
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                string logMsg = "";
                logger.CreateLogMessage4FileOperation(writeStatus, out logMsg);
                logMsg += FileName;
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, logMsg);
            }

            return writeStatus;
        }
    }
}
