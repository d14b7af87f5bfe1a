/*
 * Turns one handheld-communicator data item into a list row and carries out its conversion. The
 * constructor derives display strings, a numeric device ID and an initial Reason, and wires a
 * command that opens the detail dialog. StartTranslateData looks for existing database data for
 * the device, asking the user through WindowMethod dialogs when needed, and ends in WriteDTMData,
 * which either lets the user pick a file to overwrite or builds a new numbered .dns name, then
 * calls TranslateDTMData. StartTranslateDataForExport writes a standalone .dns file instead. Each
 * path records its outcome in ProcessResult, which the row's view binds to.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.UI.Dlg;
using UIProp = Welbetor.FM.FMHCSyncTool.UI.Properties;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    /// <summary>
    /// Row model used by the list component; ProcessResult moves from None to Success, Skip,
    /// NoSymbolFile or Error as a conversion path ends, and the Reason setter keeps m_data.Reason
    /// equal to the shown text, so whatever the user edits is what the converter later copies into
    /// the written data.
    /// </summary>
    public class ShowDCFData4SelectedViewModel : ViewModelBase
    {
        #region 列挙リテラル

        /// <summary>
        /// なし
        /// </summary>
        private const int None = 0;

        /// <summary>
        /// 処理成功
        /// </summary>
        private const int Success = 1;

        /// <summary>
        /// 処理スキップ
        /// </summary>
        private const int Skip = 2;

        /// <summary>
        /// シンボルファイルが見つからない場合
        /// </summary>
        private const int NoSymbolFile = 3;

        /// <summary>
        /// 処理エラー
        /// </summary>
        private const int Error = 4;

        #endregion

        #region Privateフィールド

        /// <summary>
        /// IFMSyncData
        /// </summary>
        private IFMHCSyncData m_data;

        /// <summary>
        /// WindowMethod
        /// </summary>
        private WindowMethod m_windowMethod;

        /// <summary>
        /// DeviceID
        /// </summary>
        private ulong m_deviceId;

        /// <summary>
        /// ログ出力オブジェクト
        /// </summary>
        private FMHCSyncToolLogger m_logger;
        
        /// <summary>
        /// シンボルファイル詳細情報表示コマンド
        /// </summary>
        private FuncCommand m_showInfoCommand;

        /// <summary>
        /// 変換処理結果フィールド
        /// </summary>
        private int m_processResult;

        /// <summary>
        /// 理由プロパティフィールド
        /// </summary>
        private string m_reason; 

        #endregion

        #region コンストラクタ

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="_data">ArmFMHCSyncDataインスタンス</param>
        /// <param name="_windowMethod">WindowMethod</param>
        /// <param name="_isExportFilePattern">エクスポートファイル作成の処理かどうか</param>
        public ShowDCFData4SelectedViewModel(IFMHCSyncData _data, WindowMethod _windowMethod, bool _isExportFilePattern)
        {
            // The source item is kept for the pass-through properties below and as the input of
            // every Read call in the conversion methods.
            m_data = _data;
            m_logger = FMHCSyncToolLogger.GetInstance();

            // ユーティリティクラスのインスタンスを生成
            FMHCSyncDataUtility syncDataUtil = new FMHCSyncDataUtility();

            // ディスク／Fieldbus表示タグを設定する
            DeviceTag = syncDataUtil.GetExtendedTag((int)_data.HARTProtocolRev,
                                                             _data.DeviceTag,
                                                             _data.HARTDescriptor,
                                                             _data.HARTMessage,
                                                             _data.DeviceLongTag);
            

            // デバイス名ID名を設定する
            DevType = syncDataUtil.GetDeviceName((int)_data.ManufactureId, (int)_data.DeviceType);
            // DCFファイル名を設定する
            FileName = syncDataUtil.GetDCFFileName(_data.FileName);
            // 日付を文字列化する
            Date = syncDataUtil.GetDateStr(_data.FileTime);

            // 影響度ステータスを設定する
            ProcessResult = None;

            // 作成理由/エクスポートファイル名を設定する
            if (_isExportFilePattern)
            {
                // エクスポートファイル名
                string exportFileName = FileName.Replace(".dcf", ".dns");
                // In export mode Reason holds the output file name, e.g. "PT01.dcf" becomes
                // "PT01.dns"; Replace is case-sensitive and changes every occurrence, so
                // "PT01.DCF" stays unchanged. StartTranslateDataForExport later joins this name to
                // the export folder.
                Reason = exportFileName;
            }
            else
            {
                // 作成理由
                DateTime now = DateTime.Now;
                // The creation reason names the file and the current local date and time in the
                // current culture's short formats; assigning it to Reason afterwards also notifies
                // the view and writes the same text to the data again through the setter.
                _data.Reason = string.Format("{0} : Data from FieldMate Handheld Communicator on {1} {2}", FileName, now.ToShortDateString(), now.ToShortTimeString());
                Reason = _data.Reason;
            }

            // DeviceIDを設定する
            string deviceId = syncDataUtil.MakeDeviceId(_data.HARTProtocolRev,
                                                            _data.ManufactureId,
                                                            _data.DeviceType,
                                                            (uint)_data.DeviceID);
            // MakeDeviceId returns a hexadecimal string that is parsed to a number, e.g. "1A2B"
            // gives 6699; StartTranslateData compares this value with the DeviceID of existing
            // database data.
            m_deviceId = Convert.ToUInt64(deviceId, 16);

            // WindowMethod
            m_windowMethod = _windowMethod;
            // シンボルファイル詳細情報表示コマンド設定
            ShowInfoCommand = new FuncCommand(param =>
            {
                // ダイアログを表示する
                // 必要情報を追加する
                DlgDetailInfoDCFViewModel dialogViewModel = new DlgDetailInfoDCFViewModel(_data, _isExportFilePattern);
                // The detail dialog works on its own view model built from the same data; after
                // ShowDetailInfoDlg returns, the row's Reason is replaced only when UserSelected
                // is true, so a cancelled dialog leaves the text as it was. The can-execute
                // delegate always returns true.
                m_windowMethod.ShowDetailInfoDlg(dialogViewModel);

                // OKボタンが押された場合、理由を返却する
                if (dialogViewModel.UserSelected)
                {
                    Reason = dialogViewModel.Reason;
                }
            }, param => { return true; });

            // Cleared here; only WriteDTMData sets it, when the overwrite dialog's skip-next
            // option is checked, and nothing in this class clears it again.
            DoSkipSameDeviceIDItem = false;
        }
        #endregion

        #region プロパティ
        
        /// <param name="DeviceId">DeviceID</param>
        public ulong DeviceId
        {
            // Read-only; fixed in the constructor from the parsed hexadecimal ID.
            get { return m_deviceId; }
        }

        /// <param name="DoSkipSameDeviceIDItem">残りのDeviceIDが同じ選択データの影響度ステータス更新をスキップする場合、Yes</param>
        public bool DoSkipSameDeviceIDItem
        {
            get;
            private set;
        }

        /// <summary>
        /// 成功時フィールド値(XAML用)
        /// </summary>
        public int SuccessResult
        {
            // These getters expose three of the private status constants so the XAML can compare
            // ProcessResult with them; None and Error have no such property.
            get { return Success; }
        }

        /// <summary>
        /// スキップ時フィールド値(XAML用)
        /// </summary>
        public int SkipResult
        {
            get { return Skip; }
        }

        /// <summary>
        /// シンボルファイルが見つからない場合フィールド値(XAML用)
        /// </summary>
        public int NoSymbolFileResult
        {
            get { return NoSymbolFile; }
        }

        /// <param name="DDFileName">デバイスディスクリプションファイル名(接続デバイスの特定情報)</param>
        public string DDFileName
        {
            // The device-identity properties read straight from m_data on each call, so they
            // reflect the data's current values rather than a copy taken in the constructor.
            get { return m_data.DDFileName; }
        }

        /// <param name="ProtocolType">HARTのプロトコル(接続デバイスの特定情報)</param>
        public string ProtocolType
        {
            get { return m_data.ProtocolType; }
        }

        /// <param name="ManufactureId">MANUFACTURER ID(接続デバイスの特定情報)</param>
        public int ManufactureId
        {
            get { return m_data.ManufactureId; }
        }

        /// <param name="DeviceType">DEVICE TYPE(接続デバイスの特定情報)</param>
        public int DeviceType
        {
            get { return m_data.DeviceType; }
        }

        /// <param name="DeviceRev">DEVICE REVISION(接続デバイスの特定情報)</param>
        public int DeviceRev
        {
            get { return m_data.DeviceRevision; }
        }
        /// <param name="ShowInfoCommand">シンボルファイル詳細情報表示コマンド</param>
        public FuncCommand ShowInfoCommand
        {
            get { return m_showInfoCommand; }
            private set
            {
                m_showInfoCommand = value;
                OnPropertcyChanged("ShowInfoCommand");
            }
        } 

        /// <param name="Guid">IFMHCSyncDataID</param>
        public Guid DataId
        {
            get;
            private set;
        }
        /// <param name="DeviceTag">DeviceTag</param>
        public String DeviceTag
        {
            get;
            private set;
        }
        /// <param name="DevType">装置名ID</param>
        public String DevType
        {
            get;
            private set;
        }
        /// <param name="FileName">ファイル名</param>
        public String FileName
        {
            get;
            private set;
        }
        /// <param name="Date">日付</param>
        public String Date
        {
            get;
            private set;
        }
        /// <param name="ProcessResult">アイテム単位の影響度ステータス</param>
        public int ProcessResult
        {
            get { return m_processResult; }
            set
            {
                // Every assignment raises a change notification, even when the status is
                // unchanged, since the setter does not compare values.
                m_processResult = value;
                // プロパティ変更通知
                OnPropertcyChanged("ProcessResult");
            }
        }
        /// <param name="Reason">理由</param>
        public String Reason
        {
            get { return m_reason; }
            set
            {
                // Besides notifying the view, the setter writes to m_data.Reason; TranslateDTMData
                // copies that field into the converted data, so editing Reason in the detail
                // dialog changes what is written.
                m_reason = value;
                // プロパティ変更通知
                OnPropertcyChanged("Reason");

                // データ側にも設定
                m_data.Reason = m_reason;
            }
        }
        #endregion

        #region Publicメソッド

        /// <summary>
        /// 変換開始
        /// </summary>
        /// <param name="_localData">OneFMDBDataGroupオブジェクト</param>
        /// <param name="_doCreateNewFMDBData">DD選択ダイアログで、選択したDataがNew Data Create ボタンだった場合</param>
        /// <param name="_doSkipOverWrite">上書きの確認ダイアログで、ステータスがNoだった場合</param>
        public void StartTranslateData(IFMHCSyncData _localData, bool _doCreateNewFMDBData, bool _doSkipOverWrite)
        {
            // ユーティリティクラスのインスタンスを生成
            FMHCSyncDataUtility syncDataUtil = new FMHCSyncDataUtility();
            // シンボルファイル取得
            String symFileName = syncDataUtil.GetSymbolFileName((int)m_data.ManufactureId,
                                                                     (int)m_data.DeviceType,
                                                                     (int)m_data.DeviceRevision);
            // Nothing is converted without the symbol file for the device's manufacturer, type and
            // revision; a missing file sets NoSymbolFile and writes an error log entry.
            if (File.Exists(symFileName))
            {
                // DeviceID一致するDataがあるかどうか、
                // DB上の同じDeviceIDのデータを取得する
                IFMHCSyncData existDataMatchDeviceId = _localData.GetDataChildren().Find(
                        delegate(IFMHCSyncData match)
                        {
                            // DeviceIDが一致し、
                            // デバイス判定で異なるProrocolの場合は除外する
                            if (match.DeviceID == m_deviceId && match.ProtocolType == m_data.ProtocolType)
                            {
                                // An existing entry is reused only if both the parsed DeviceID and
                                // the protocol type match; Find returns the first such child, or
                                // null when none match.
                                return true;
                            }
                            return false;
                        });

                // A match goes straight to WriteDTMData; _doCreateNewFMDBData is not consulted in
                // that case.
                if (null != existDataMatchDeviceId)
                {
                    // 上書き確認ダイアログを表示する
                    // 変換処理を行う
                    WriteDTMData(existDataMatchDeviceId, _doSkipOverWrite);
                }
                // 一致しなかった場合
                else
                {
                    // 「DB新規作成する確認ダイアログ」でOKをすでに入力していた場合
                    if (_doCreateNewFMDBData)
                    {
                        // 新規のFMDB追加
                        IFMHCSyncData newData = CreateNewFMDBFile(_localData);
                        
                        // 変換処理を行う
                        WriteDTMData(newData, _doSkipOverWrite);
                    }
                    else
                    {
                        // DD情報が一致するデータを絞り込んで取得する
                        List<IFMHCSyncData> ddFitDataList = _localData.GetDataChildren().FindAll(
                            delegate(IFMHCSyncData match)
                            {
                                // DeviceIDが未確定のデータは
                                // DD情報によるフィルタ処理に追加する
                                if (match.DeviceID == 0
                                 && this.m_data.ProtocolType == match.ProtocolType // HARTのプロトコルが同じ
                                 && this.m_data.ManufactureId == match.ManufactureId
                                 && this.m_data.DeviceType == match.DeviceType
                                 && this.m_data.DeviceRevision == match.DeviceRevision)
                                {
                                    // Only children whose DeviceID is still 0 and whose protocol,
                                    // manufacturer, device type and revision all equal the source
                                    // data become candidates for the selection dialog.
                                    return true;
                                }
                                return false;
                            } );

                        // With one or more candidates the user picks one, chooses new creation, or
                        // skips; with none, the create-new confirmation dialog is shown instead.
                        if (0 != ddFitDataList.Count)
                        {
                            DlgExistingDBDataViewModel dlgDBViewModel = 
                                                    new DlgExistingDBDataViewModel(ddFitDataList, m_data);
                            m_windowMethod.ShowConfirmExistingDBDataDlg(dlgDBViewModel);

                            // The view model is read after ShowConfirmExistingDBDataDlg returns; a
                            // chosen item with DataType 1004 sends the row to CreateNewFMDBFile,
                            // any other chosen item is written into directly.
                            if (null != dlgDBViewModel.UserSelectedData)
                            {
                                // 選択されたデータがデータ新規作成だった場合
                                if (dlgDBViewModel.UserSelectedData.DataType == 1004)
                                {
                                    // 変換処理を行う
                                    IFMHCSyncData newData = CreateNewFMDBFile(_localData);
                                    WriteDTMData(newData, _doSkipOverWrite);
                                }
                                else
                                {
                                    WriteDTMData(dlgDBViewModel.UserSelectedData, _doSkipOverWrite);
                                }
                            }
                            else
                            {
                                // nullは、ダイアログで「キャンセル」ボタンが選択された
                                ProcessResult = Skip;
                            }
                        }
                        else
                        {
                            // 該当DD情報を持つFMDBがなければ、
                            // FMSCからのDBデータ新規作成するのかをユーザに確認する
                            DlgNewCreateDBDataViewModel dlgDBViewModel = new DlgNewCreateDBDataViewModel(m_data);
                            m_windowMethod.ShowCreateNewDBDlg(dlgDBViewModel);

                            // Only an explicit true from the confirmation dialog creates new data;
                            // anything else marks the row Skip.
                            if (dlgDBViewModel.UserSelected == true)
                            {
                                // 新規のFMDB追加
                                IFMHCSyncData newData = CreateNewFMDBFile(_localData);

                                // 変換処理を行う
                                WriteDTMData(newData, _doSkipOverWrite);
                            }
                            else
                            {

                                // 「New Data Create」ボタンが選択されない場合
                                // 今回のデータは、影響度ステータスのスキップ表示を行う
                                ProcessResult = Skip;
                            }
                        }
                    }
                }
            }
            else
            {
                ProcessResult = NoSymbolFile;
                CreateLogMessage4NoSymbolFile();
            }
        }
        /// <summary>
        /// 新規FMDBファイル作成
        /// </summary>
        /// <param name="_localData">FMDBファイル作成先ディレクトリファイル</param>
        /// <returns></returns>
        public IFMHCSyncData CreateNewFMDBFile(IFMHCSyncData _localData)
        {
            // When the local group already holds MAX_FMDB_DATA_COUNT entries or more, the user is
            // informed, the row is marked Skip and null is returned, which callers pass on to
            // WriteDTMData.
            if (_localData.GetDataCount() >= ProjDef.MAX_FMDB_DATA_COUNT)
            {
                m_windowMethod.ShowMessage(UIProp.Resources.Msg_FMDBOverCount, MessageBoxImage.Information);
                ProcessResult = Skip;
                return null;
            }
            
            // FMDBデータを作成する
            FMHCSyncDataFactory fmdbDataFactory = new FMHCSyncDataFactory();
            // The new entry is created under the local group's DataId and shares its ComProxy; its
            // fields are then filled by reading the source data.
            IFMHCSyncData fmdbData = fmdbDataFactory.CreateFMDBData(_localData.DataId, _localData.ComProxy);

            if (fmdbData.Read(m_data) == FunctionErrorCode.READ_SUCCESS)
            {
                // The target folder is looked up from the new entry's protocol, manufacturer,
                // device type, revision and DBKey, and the first directory returned is where it is
                // written.
                String[] directoryList = _localData.ComProxy.GetDirectories(ProjDef.GROUP_DEV_INFO, 
                                                                                     fmdbData.ProtocolType,
                                                                                    (int)fmdbData.ManufactureId,
                                                                                    (int)fmdbData.DeviceType,
                                                                                    (int)fmdbData.DeviceRevision,
                                                                                    fmdbData.DBKey);
                // The entry is returned whether or not this write succeeds; only a successful
                // write produces an FMDB creation log entry.
                if (fmdbData.Write(directoryList[0], (int)FunctionType.TRANSLATE_DCF_TO_FMDB)
                                == FunctionErrorCode.WRITE_SUCCESS)
                {
                    // ログ出力用文字列を作成する
                    String appendStr = "";
                    // ログを出力する
                    m_logger.CreateLogMessage4CreateNewDB(fmdbData, out appendStr);
                    m_logger.WriteLog(LogType.FMDBCreateLog,
                                                m_logger.LogFileName,
                                                m_logger.UserName,
                                                appendStr);
                }
            }
            else
            {
                // A failed Read yields null, which makes the following WriteDTMData call do
                // nothing.
                fmdbData = null;
            }
            

            return fmdbData;
        }

        /// <summary>
        /// DTM作成
        /// </summary>
        /// <param name="_fmdbData">FMDBデータ</param>
        /// <param name="_doSkipOverWrite">上書きをスキップする場合、true</param>
        public void WriteDTMData(IFMHCSyncData _fmdbData, bool _doSkipOverWrite)
        {
            // A null target returns at once without touching ProcessResult. An entry holding
            // exactly five items goes to the overwrite dialog; any other count, including more
            // than five, gets a new numbered file.
            if (null != _fmdbData)
            {
                // 上書きする場合
                if (_fmdbData.GetDataCount() == 5)
                {
                    // 上書きしない場合、「Skip」ステータスを立てて終了
                    if (_doSkipOverWrite)
                    {
                        // When the caller asked to skip overwriting, the row is marked Skip before
                        // any dialog, so DoSkipSameDeviceIDItem keeps its previous value.
                        ProcessResult = Skip;
                        return;
                    }

                    // ユーザに上書きするデータを選択させる
                    FMHCSyncDataUtility syncDataUtil = new FMHCSyncDataUtility();
                    // The dialog lists the entry's existing data and shows the source DCF file
                    // name; after it returns, SelectedDTMData is null on cancel, otherwise its
                    // FileName is the path TranslateDTMData writes to.
                    DlgExistingDTMDataViweModel dlgDTMViewModel = new DlgExistingDTMDataViweModel(
                                                                  _fmdbData,
                                                                  syncDataUtil.GetDCFFileName(m_data.FileName));
                    m_windowMethod.ShowConfirmOverWriteDTMDataDlg(dlgDTMViewModel);

                    // ユーザが上書きするDTMDataが得られれば、
                    if ( null != dlgDTMViewModel.SelectedDTMData )
                    {
                        // その配下に新規ファイルとして記録させる
                        bool resultTranslate = TranslateDTMData(dlgDTMViewModel.SelectedDTMData.FileName, _fmdbData);

                        if (true == resultTranslate)
                        {
                            // 成功
                            ProcessResult = Success;
                        }
                        else
                        {
                            // 失敗
                            ProcessResult = Error;
                        }
                    }
                    else
                    {
                        // ユーザがキャンセル操作したので、「Skip」を立てる
                        ProcessResult = Skip;
                    }

                    // 「Skip next item with in same DeviceID」にチェックが入っていた場合
                    if (dlgDTMViewModel.DoSkipNextItem)
                    {
                        // The skip-next choice is recorded after either outcome, so it takes
                        // effect even when the user cancelled.
                        DoSkipSameDeviceIDItem = true;
                    }
                }
                else // 新規作成の場合
                {
                    // DTMファイル名
                    // 読み込んだデータDataID名のフォルダ下に記録していく
                    String outputFileName = MakeNextDTMFileName(_fmdbData);

                    // 変換処理を行う
                    bool resultTransFlg = TranslateDTMData(outputFileName, _fmdbData);

                    // TranslateDTMData has already set Success when it returns true; this repeats
                    // it and sets Error otherwise.
                    if (true == resultTransFlg) // 成功の場合
                    {
                        ProcessResult = Success;
                    }
                    else // 処理失敗の場合
                    {
                        ProcessResult = Error;
                    }
                }
            }
        }

        /// <summary>
        /// FMDB配下に新規保存するDTMファイル名を作成する
        /// </summary>
        /// <param name="_fmdbData">FMDBデータ</param>
        private String MakeNextDTMFileName(IFMHCSyncData _fmdbData)
        {
            // 作成先DTMフォルダを取得する
            String[] contents = _fmdbData.ComProxy.GetDirectories("DTM",
                                                                            _fmdbData.ProtocolType,
                                                                            (int)_fmdbData.ManufactureId,
                                                                            (int)_fmdbData.DeviceType,
                                                                            (int)_fmdbData.DeviceRevision,
                                                                            _fmdbData.DBKey);


            // The base path is the first DTM directory found for the entry, then a backslash and
            // the entry's DBKey.
            StringBuilder joinDirName = new StringBuilder();
            joinDirName.Append(contents[0]);
            joinDirName.Append("\\");
            joinDirName.Append(_fmdbData.DBKey);

            String outputFileName = "";

            // Numbers are tried from 1 upward, padded to at least two digits, until no file of
            // that name exists, e.g. with "KEY-01.dns" and "KEY-02.dns" present the result is
            // "KEY-03.dns"; after 99 the suffix grows to three digits, as in "-100.dns".
            for(int i = 1; true; i++)
            {
                // 出力ファイルの存在チェックを行う
                StringBuilder outFileName = new StringBuilder(joinDirName.ToString());
                outFileName.Append(string.Format( "-{0}.dns", i.ToString("d2") ));
                if ( false == File.Exists(outFileName.ToString()) )
                {
                    outputFileName = outFileName.ToString();
                    break;
                }
            }

            return outputFileName;
        }

        /// <summary>
        /// DTMデータ変換
        /// </summary>
        /// <param name="_outPutFileName">出力ファイル名</param>
        /// <param name="_fmdbData">FMDBデータ</param>
        private bool TranslateDTMData(String _outPutFileName, IFMHCSyncData _fmdbData)
        {
            bool resultTransFlg = false;

            FMHCSyncDataFactory fmHCSyncDataFactory = new FMHCSyncDataFactory();
            // The converted data is created under the target entry's DataId, then filled by
            // reading the source data.
            IFMHCSyncData dtmData = fmHCSyncDataFactory.CreateDTMData(_fmdbData.DataId);
            
            if (dtmData.Read(m_data) == FunctionErrorCode.READ_SUCCESS)
            {
                // Reason is copied after Read so the row's current text, including edits made in
                // the detail dialog, is the one written.
                dtmData.Reason = m_data.Reason;
                if (dtmData.Write(_outPutFileName, (int)FunctionType.TRANSLATE_DCF_TO_FMDB)
                                == FunctionErrorCode.WRITE_SUCCESS)
                {
                    // ログ出力用のメッセージを作成する
                    String appendStr = "";
                    // The log entry describes both the source data and the target entry and goes
                    // to the translate log.
                    m_logger.CreateLogMessage4DCFTranslate(m_data, _fmdbData, out appendStr);

                    m_logger.WriteLog(LogType.TranslateLog,
                                                m_logger.LogFileName,
                                                m_logger.UserName,
                                                appendStr);
                    // After a successful write the source data is unchecked and marked as
                    // translated; when Read or Write fails none of this happens and false is
                    // returned.
                    this.ProcessResult = Success;

                    // データから選択状態を解除する
                    m_data.UserCheckStatus = false;

                    // 変換済みの情報を設定する
                    m_data.HasBeenTranslated = true;

                    
                    resultTransFlg = true;
                }
            }
            return resultTransFlg;
        }
        #endregion

        #region Publicメソッド（エクスポートファイル作成時）
        /// <summary>
        /// 変換開始（エクスポート用）
        /// エクスポートで作成する拡張子.dnsファイル用メソッド
        /// </summary>
        /// <param name="_exportDirName">エクスポート先ディレクトリ名</param>
        /// <param name="_doOverWrite"></param>
        /// <param name="_doSkip"></param>
        public void StartTranslateDataForExport(String _exportDirName,
                                                    ref bool _doOverWrite, ref bool _doSkip)
        {
            // Skip操作が行われた場合
            if (_doSkip)
            {
                // Once an earlier Cancel has set _doSkip, each later call returns here as Skip
                // without checking any file.
                ProcessResult = Skip;
                return;
            }
            //---------------------------
            // シンボルファイルがあるかどうか確認する
            //---------------------------
            // ユーティリティクラスのインスタンスを生成
            FMHCSyncDataUtility syncDataUtil = new FMHCSyncDataUtility();
            // シンボルファイル取得
            String symFileName = syncDataUtil.GetSymbolFileName((int)m_data.ManufactureId,
                                                                (int)m_data.DeviceType,
                                                                (int)m_data.DeviceRevision);
            // The export data gets a fresh Guid on each call, so it is not tied to any existing
            // database entry.
            if (File.Exists(symFileName))
            {
                // エクスポートファイル作成用のDTM CLASSを作成する
                // DataIDは都度新規に作成する
                IFMHCSyncData dtmData = new FMHCSyncDataFactory().CreateDTMData(Guid.NewGuid());


                // UIで保持した選択情報DCFファイル情報をDTM CLASSに設定する
                if (dtmData.Read(m_data) == FunctionErrorCode.READ_SUCCESS)
                {
                    // 選択DIR + 理由（ファイル名と拡張子）
                    String exportFileName = _exportDirName + "\\" + Reason;
                    // ファイル名というかフルパス
                    // 拡張子を取得し、.dnsでなかった場合は、.dnsをつける
                    if (Path.GetExtension(exportFileName) != ".dns")
                    {
                        // The path is the export folder plus Reason; the extension check is
                        // case-sensitive, so "PT01" and "PT01.txt" become "PT01.dns" and
                        // "PT01.txt.dns", while "PT01.dns" is kept.
                        exportFileName = exportFileName + ".dns";
                    }

                    // 完全な出力ファイルパスが決定し、ファイルが存在し、
                    // <DoOverWrite>がまだtrueでなければ、このメソッドを実行する
                    bool isOverWriteFlg = true;
                    // Once the user has chosen Copy and Replace with "Do this Next Item",
                    // _doOverWrite stays true and later existing files are overwritten unasked.
                    if ( ((File.Exists( exportFileName) == true) )
                        && (_doOverWrite == false)  )
                    {
                        // Skip leaves this file unwritten; Cancel additionally sets _doSkip for the
                        // remaining rows.
                        isOverWriteFlg = ExecuteConfirmOverWrite(exportFileName, ref _doOverWrite, ref _doSkip);
                    }
                    // isOverWriteFlg starts true, so a file that does not exist yet, or any file
                    // once _doOverWrite is true, is written without a dialog.
                    if (isOverWriteFlg == true) // 上書きしない場合、変換処理を行わない
                    {
                        ExecuteCreateDnsFile(exportFileName, dtmData);
                    }
                    else
                    {
                        ProcessResult = Skip;
                    }
                }
                else
                {
                    // A failed Read of the source data marks the row Error and nothing is written.
                    ProcessResult = Error;
                }
            }
            else
            {
                // NoSymbolFileResult returns the same constant that StartTranslateData assigns
                // through NoSymbolFile.
                ProcessResult = NoSymbolFileResult;
                //---------------------------
                // ログ出力を行う
                //---------------------------
                CreateLogMessage4NoSymbolFile();
            }
        }

        /// <summary>
        /// .dnsファイル生成処理
        /// </summary>
        /// <param name="_fileName"></param>
        /// <param name="_dtmData"></param>
        private void ExecuteCreateDnsFile(String _fileName, IFMHCSyncData _dtmData)
        {
            // Unlike the database path, the export writes with TRANSLATE_FMDB_TO_DTM; success is
            // logged to the export log and sets Success, failure sets Error.
            if (_dtmData.Write(_fileName, (int)FunctionType.TRANSLATE_FMDB_TO_DTM)
                == FunctionErrorCode.WRITE_SUCCESS)
            {
                // ログを作成する
                String logMsg = "";
                // ArmFMHCSyncDataにまだ前回情報が残っているため、前回情報は渡さない
                m_logger.CreateLogMessage4DCFTranslate(m_data, null, out logMsg);
                m_logger.WriteLog(LogType.ExportFileLog,
                                            m_logger.LogFileName,
                                            m_logger.UserName,
                                            logMsg);
                ProcessResult = Success;
            }
            else
            {
                ProcessResult = Error;
            }
        }

        /// <summary>
        /// 拡張子.dnsファイルの上書確認ダイアログを表示し、各ステータスを返す
        /// </summary>
        /// <param name="_fileName">拡張子.dnsのファイル名</param>
        /// <param name="_doOverWrite">出力で[Yes]を指示する場合</param>
        /// <param name="_doSkip">出力で[Cancel]を指示する場合</param>
        /// <returns></returns>
        private bool ExecuteConfirmOverWrite(String _fileName, ref bool _doOverWrite, ref bool _doSkip)
        {
            bool doOverWriteFlg = false;

            // The copy-and-replace dialog asks the question for the bare file name.
            DlgCopyReplaceFileViewModel confirmViewModel = new DlgCopyReplaceFileViewModel(Path.GetFileName(_fileName));
            m_windowMethod.ShowOverWriteFileDlg(confirmViewModel);
            // The result is read after ShowOverWriteFileDlg returns; any value other than Copy or
            // Cancel is handled like Skip.
            DlgCopyAndReplaceResult confirmResult = confirmViewModel.UserSelectedResult;
            // Only Copy returns true, and with "Do this Next Item" it sets _doOverWrite. Skip
            // returns false alone; Cancel returns false and sets _doSkip.
            if (confirmResult == DlgCopyAndReplaceResult.Copy)
            {
                doOverWriteFlg = true;
                _doOverWrite = confirmViewModel.DoSameFuncChecked;
            }
            else if (confirmResult == DlgCopyAndReplaceResult.Cancel)
            {
                _doSkip = true;
            }

            return doOverWriteFlg;
            }
        #endregion

        #region Privateメソッド

        /// <summary>
        /// No Sym File のログ生成
        /// </summary>
        private void CreateLogMessage4NoSymbolFile()
        {
            // The entry joins the generic no-symbol-file message and a description of the source
            // data, separated by ProjDef.KIKK_TAB, and goes to the error log.
            String appendStr = "";
            m_logger.CreateLogMessage4FileOperation(FunctionErrorCode.READ_NOSYMBOLFILE, out appendStr);
            StringBuilder msgStr = new StringBuilder(appendStr);

            m_logger.CreateLogMessage4DCFData(m_data, out appendStr);
            msgStr.Append(ProjDef.KIKK_TAB);
            msgStr.Append(appendStr);

            m_logger.WriteLog(LogType.ErrorLog,
                                        m_logger.LogFileName,
                                        m_logger.UserName,
                                        msgStr.ToString());

        }

        #endregion
    }
}
