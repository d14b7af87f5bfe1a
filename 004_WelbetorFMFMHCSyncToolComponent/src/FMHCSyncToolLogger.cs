/*
 * Writes tab-separated log lines to one file per logger instance and builds the message texts that
 * the data classes log. A single shared instance is created on first request, either with a given
 * folder and user, or with a default folder under the common application data folder and the user
 * DefaultUser. Later requests return that instance and ignore their arguments. The DTM item, for
 * example, builds a message with CreateLogMessage4FileOperation and passes it, with LogFileName
 * and UserName, to WriteLog, which appends under a lock. The tag and message properties return
 * constant strings used by CreateLogTypeText and the result map.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;

using Welbetor.FM.FMHCSyncToolLib;

namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// FMHCSyncToolLogger
    /// </summary>
    public sealed class FMHCSyncToolLogger
    {
        /// <summary>
        /// FMHCSyncToolLoggerのインスタンス
        /// </summary>
        static FMHCSyncToolLogger m_instance;

        /// <summary>
        /// ログファイル名
        /// </summary>
        string m_logFileName;

        /// <summary>
        /// ユーザー名
        /// </summary>
        string m_userName;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="_logFolder">ログフォルダの指定</param>
        /// <param name="_userName">ユーザー名</param>
        private FMHCSyncToolLogger(string _logFolder, string _userName)
        {
            // フォルダがない場合は作成する。
            if (!Directory.Exists(_logFolder))
            {
                // The folder is created if missing, so WriteLog can open the file without
                // checking.
                Directory.CreateDirectory(_logFolder);
            }

            StringBuilder tmpSb = new StringBuilder();
            tmpSb.Append(_logFolder);
            tmpSb.Append("\\");

            // The file name carries the date at construction: the year, then the month and day
            // padded to two digits, so month 3 becomes 03. It is fixed for the life of the
            // instance, so a process running past midnight keeps writing to the earlier day's
            // file.
            this.m_logFileName =
                String.Format("{0}\\FMHCSyncToolLog-{1}_{2}_{3}.log",
                    tmpSb.ToString(), DateTime.Now.Year.ToString(), DateTime.Now.Month.ToString("d2"), DateTime.Now.Day.ToString("d2")
                    );

            this.m_userName = _userName;

            CFMHCSyncToolUtil util = new CFMHCSyncToolUtil();
        }

        /// <summary>
        /// インスタンスの取得
        /// </summary>
        /// <param name="_logFolder">ログフォルダ</param>
        /// <param name="_userName">ユーザー名</param>
        /// <returns>FMHCSyncToolLoggerのインスタンス</returns>
        public static FMHCSyncToolLogger GetInstance(string _logFolder, string _userName)
        {
            // Returns the existing instance whenever one exists, even if it was built with another
            // folder or user.
            if (m_instance == null)
            {
                m_instance = new FMHCSyncToolLogger(_logFolder, _userName);
            }

            return m_instance;
        }

        /// <summary>
        /// インスタンスの取得
        /// </summary>
        /// <returns>FMHCSyncToolLoggerのインスタンス</returns>
        public static FMHCSyncToolLogger GetInstance()
        {
            if (m_instance == null)
            {
                // Used when no caller has asked for a folder yet. Whichever GetInstance overload
                // runs first decides the folder and user for the whole process.
                string logFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
                logFolder += @"\WELBETOR\FMHCSyncTool\Log";                
                m_instance = new FMHCSyncToolLogger(logFolder, @"DefaultUser");
            }

            return m_instance;
        }

        /// <summary>
        /// ログファイル名の取得
        /// </summary>
        public string LogFileName
        {
            get { return m_logFileName; }
        }

        /// <summary>
        /// ユーザー名の取得
        /// </summary>
        public string UserName
        {
            get { return m_userName; }
        }

        /// <summary>
        /// header tag of log
        /// </summary>
        string INFOSTR
        {
            get { return "INFO"; }
        }

        /// <summary>
        /// header tag of log
        /// </summary>
        string WARNSTR
        {
            get { return "WARNING"; }
        }

        /// <summary>
        /// header tag of log
        /// </summary>
        string ERRORSTR
        {
            get { return "ERROR"; }
        }

        /// <summary>
        /// header tag of log
        /// </summary>
        string DCFTODNSINFOSTR
        {
            get { return "DCFTODNSINFO"; }
        }

        /// <summary>
        /// header tag of log
        /// </summary>
        string DCFTOFMDBINFOSTR
        {
            get { return "DCFTOFMDBINFO"; }
        }

        /// <summary>
        /// header tag of log
        /// </summary>
        string CREATEDBINFOSTR
        {
            get { return "CREATEDBINFO"; }
        }

        /// <summary>
        /// log message of success read file
        /// </summary>
        string MSG_SUCCESSREADFILE
        {
            get { return "Success to read file:"; }
        }

        /// <summary>
        /// log message of fail read file
        /// </summary>
        string MSG_FAILREADFILE
        {
            get { return "Fail to read file:"; }
        }

        /// <summary>
        /// log message of incorrect read file
        /// </summary>
        string MSG_INCORRECTREADFILE
        {
            get { return "Incorrect format file:"; }
        }

        /// <summary>
        /// log message of unavailable read file
        /// </summary>
        string MSG_UNAVAILABLEREADFILE
        {
            get { return "Unavailable parameter file:"; }
        }

        /// <summary>
        /// log message of no symbol file
        /// </summary>
        string MSG_NOSYMBOLFILE
        {
            get { return "Not Exist Symbol File"; }
        }

        /// <summary>
        /// log message of unavailable read language
        /// </summary>
        string MSG_UNAVAILABLEREADLANGUAGE
        {
            get { return "Not support launguage"; }
        }

        /// <summary>
        /// log message of success write file
        /// </summary>
        string MSG_SUCCESSWRITEFILE
        {
            get { return "Success to write file:"; }
        }

        /// <summary>
        /// log message of fail write file
        /// </summary>
        string MSG_FAILWRITEFILE
        {
            get { return "Fail to write file:"; }
        }

        /// <summary>
        /// log message of incorrect write file
        /// </summary>
        string MSG_INCORRECTWRITEFILE
        {
            get { return "Incorrect format file:"; }
        }

        /// <summary>
        /// log message of unavailable write file
        /// </summary>
        string MSG_UNAVAILABLEWRITEFILE
        {
            get { return "Unavailable parameter file:"; }
        }

        /// <summary>
        /// Log message of not install hc driver
        /// </summary>
        public string MSG_NOTINSTALLHCDRIVER
        {
            // These three texts are public, unlike the other messages, so callers outside this
            // class can log them directly.
            get { return "HC Driver is not Installed"; }
        }

        /// <summary>
        /// Log messaeg of not install fieldmate
        /// </summary>
        public string MSG_NOTINSTALLFIELDMATE
        {
            get { return "FieldMate is not Installed"; }
        }

        /// <summary>
        /// Log messaeg of communication error
        /// </summary>
        public string MSG_COMMUNICATIONERROR
        {
            get { return "HC can't be communicated"; }
        }

        /// <summary>
        /// ログを出力する
        /// </summary>
        /// <param name="_logtype">ログ出力タイプ</param>
        /// <param name="_fileName">出力ファイル名</param>
        /// <param name="_userName">ユーザー名</param>
        /// <param name="_logText">出力ログメッセージ</param>
        public void WriteLog(LogType _logtype, string _fileName, string _userName, string _logText)
        {
            // Locking the instance serializes writes from threads that share this logger. The file
            // is opened in append mode and closed on every call, so no handle is held between
            // writes.
            lock (this)
            {
                StreamWriter w = new StreamWriter(_fileName, true);
                string logType = null;
                // A log type the switch does not list leaves the tag as an empty string.
                CreateLogTypeText(_logtype, out logType);
                // The columns are the tag, the current UTC ticks as lowercase hex, the UTC time as
                // text, the user and the message. The clock is read separately for the two time
                // columns.
                string logText = String.Format("{0}\t{1}\t{2}\t{3}\t{4}",
                    logType,
                    DateTime.Now.ToUniversalTime().Ticks.ToString("x"), DateTime.Now.ToUniversalTime().ToString(),
                    _userName,
                    _logText);
                try
                {
                    string logMsg = logText;
                    w.WriteLine(logMsg);
                }
                finally
                {
                    // Closing in finally releases the file even if WriteLine throws.
                    w.Close();
                }
            }
        }

        /// <summary>
        /// ファイル処理時の動作結果のログ文字列を作成
        /// </summary>
        /// <param name="_operatedResult">動作結果結果</param>
        /// <param name="_logMsg">出力ログメッセージ（出力先）</param>
        public void CreateLogMessage4FileOperation(int _operatedResult, out string _logMsg)
        {
            _logMsg = "";
            // The map is rebuilt on every call. A status that is not in it makes the indexer throw
            // KeyNotFoundException, which reaches the caller.
            Dictionary<int, string> dicOperatedResult = new Dictionary<int, string>();
            dicOperatedResult.Add(ErrorCode.SuccessToReadFile, MSG_SUCCESSREADFILE);
            dicOperatedResult.Add(ErrorCode.SuccessToWriteFile, MSG_SUCCESSWRITEFILE);
            dicOperatedResult.Add(ErrorCode.FailToReadFile, MSG_FAILREADFILE);
            dicOperatedResult.Add(ErrorCode.FailToWriteFile, MSG_FAILWRITEFILE);
            dicOperatedResult.Add(ErrorCode.IncorrectReadFileFormat, MSG_INCORRECTREADFILE);
            dicOperatedResult.Add(ErrorCode.IncorrectWriteFileFormat, MSG_INCORRECTWRITEFILE);
            dicOperatedResult.Add(ErrorCode.UnavailableReadParam, MSG_UNAVAILABLEREADFILE);
            dicOperatedResult.Add(ErrorCode.UnavailableWriteParam, MSG_UNAVAILABLEWRITEFILE);
            dicOperatedResult.Add(ErrorCode.UnavailableReadLanguageCode, MSG_UNAVAILABLEREADLANGUAGE);
            dicOperatedResult.Add(ErrorCode.NoSymbolFile, MSG_NOSYMBOLFILE);
            _logMsg = dicOperatedResult[_operatedResult];
            dicOperatedResult = null;
        }

        /// <summary>
        /// ファイル処理時の動作結果のログ文字列を作成
        /// </summary>
        /// <param name="_dcfData">DCFデータ</param>
        /// <param name="_dbData">DB登録データ</param>
        /// <param name="_logMsg">出力ログメッセージ（出力先）</param>
        public void CreateLogMessage4DCFTranslate(IFMHCSyncData _dcfData, IFMHCSyncData _dbData, out string _logMsg)
        {
            _logMsg = "";
            StringBuilder logMsg = new StringBuilder();
            // Writes the DCF columns: the tag, then manufacturer, type, revision and ID as
            // uppercase hex padded to 6, 4, 2 and 6 digits. For example, manufacturer 55 gives
            // 000037 and type 81 gives 0051. Padding never truncates, so a wider ID prints all its
            // digits.
            logMsg.Append(_dcfData.DeviceTag);
            logMsg.Append("\t");
            logMsg.Append(_dcfData.ManufactureId.ToString("x6").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dcfData.DeviceType.ToString("x4").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dcfData.DeviceRevision.ToString("x2").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dcfData.DeviceID.ToString("x6").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(Path.GetFileName(_dcfData.FileName));
            logMsg.Append("\t");
            // The file time is lowercase hex with no padding.
            logMsg.Append(_dcfData.FileTime.ToString("x"));
            // Without DB data, the line ends after the file time. Otherwise the DB key, tag and
            // the same device fields follow, with the ID padded to 10 digits instead of 6.
            if (_dbData != null)
            {
                logMsg.Append("\t");
                logMsg.Append(_dbData.DBKey);
                logMsg.Append("\t");
                logMsg.Append(_dbData.DeviceTag);
                logMsg.Append("\t");
                logMsg.Append(_dbData.ManufactureId.ToString("x6").ToUpper());
                logMsg.Append("\t");
                logMsg.Append(_dbData.DeviceType.ToString("x4").ToUpper());
                logMsg.Append("\t");
                logMsg.Append(_dbData.DeviceRevision.ToString("x2").ToUpper());
                logMsg.Append("\t");
                logMsg.Append(_dbData.DeviceID.ToString("x10").ToUpper());
            }

            _logMsg = logMsg.ToString();
        }

        /// <summary>
        /// ファイル処理時の動作結果のログ文字列を作成
        /// </summary>
        /// <param name="_dbData">DB登録データ</param>
        /// <param name="_logMsg">出力ログメッセージ（出力先）</param>
        public void CreateLogMessage4CreateNewDB(IFMHCSyncData _dbData, out string _logMsg)
        {
            _logMsg = "";
            StringBuilder logMsg = new StringBuilder();
            // Same columns as the DB half of the translation message, without any DCF columns in
            // front.
            logMsg.Append(_dbData.DBKey);
            logMsg.Append("\t");
            logMsg.Append(_dbData.DeviceTag);
            logMsg.Append("\t");
            logMsg.Append(_dbData.ManufactureId.ToString("x6").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dbData.DeviceType.ToString("x4").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dbData.DeviceRevision.ToString("x2").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dbData.DeviceID.ToString("x10").ToUpper());

            _logMsg = logMsg.ToString();
        }

        /// <summary>
        /// DCFデータのログ文字列を作成
        /// </summary>
        /// <param name="_dcfData">DCFデータ</param>
        /// <param name="_logMsg">出力ログメッセージ（出力先）</param>
        public void CreateLogMessage4DCFData(IFMHCSyncData _dcfData, out string _logMsg)
        {
            _logMsg = "";
            StringBuilder logMsg = new StringBuilder();
            logMsg.Append(_dcfData.DeviceTag);
            logMsg.Append("\t");
            logMsg.Append(_dcfData.ManufactureId.ToString("x6").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dcfData.DeviceType.ToString("x4").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dcfData.DeviceRevision.ToString("x2").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(_dcfData.DeviceID.ToString("x6").ToUpper());
            logMsg.Append("\t");
            logMsg.Append(Path.GetFileName(_dcfData.FileName));
            logMsg.Append("\t");
            logMsg.Append(_dcfData.FileTime.ToString("x"));
            // Unlike the translation message, this one ends with a trailing tab.
            logMsg.Append("\t");

            _logMsg = logMsg.ToString();
        }

        /// <summary>
        /// logtypeからログメッセージを作成
        /// </summary>
        /// <param name="_logType">ログタイプ</param>
        /// <param name="_logMsg">ログメッセージ</param>
        private void CreateLogTypeText(LogType _logType, out string _logMsg)
        {
            _logMsg = "";
            // The alias members hold the values of their targets, so Failure, for example, falls
            // into the ERROR case. DebugLog gets a literal DEBUG tag instead of a property.
            switch (_logType)
            {
                case LogType.INFO:
                    _logMsg = INFOSTR;
                    break;
                case LogType.WARN:
                    _logMsg = WARNSTR;
                    break;
                case LogType.ERROR:
                    _logMsg = ERRORSTR;
                    break;
                case LogType.DCFTOFMDBINFO:
                    _logMsg = DCFTOFMDBINFOSTR;
                    break;
                case LogType.DCFTODNSINFO:
                    _logMsg = DCFTODNSINFOSTR;
                    break;
                case LogType.CREATEDBINFO:
                    _logMsg = CREATEDBINFOSTR;
                    break;
                case LogType.DebugLog:
                    _logMsg = "DEBUG";
                    break;
            }
        }
    }

    /// <summary>
    /// LogType
    /// </summary>
    public enum LogType
    {
        /// <summary>
        /// インフォメーションログ
        /// </summary>
        INFO,
        /// <summary>
        /// 操作警告ログ
        /// </summary>
        WARN,
        /// <summary>
        /// エラーログ
        /// </summary>
        ERROR,
        /// <summary>
        /// DCF→FMDB変換ログ
        /// </summary>
        DCFTOFMDBINFO,
        /// <summary>
        /// DCF→DNS変換ログ
        /// </summary>
        DCFTODNSINFO,
        /// <summary>
        /// 新規DBログ
        /// </summary>
        CREATEDBINFO,
        /// <summary>
        /// Debug log, written with its own tag
        /// </summary>
        DebugLog,
        // Names the window's code writes: each is the member it is set to, under a second name.
        Information = INFO,
        /// <summary>
        /// Because these share values with earlier members, Enum.ToString on such a value may
        /// return either name, while the written tag depends only on the value.
        /// </summary>
        WarnLog = WARN,
        ErrorLog = ERROR,
        Failure = ERROR,
        TranslateLog = DCFTOFMDBINFO,
        ExportFileLog = DCFTODNSINFO,
        FMDBCreateLog = CREATEDBINFO
    }
}
