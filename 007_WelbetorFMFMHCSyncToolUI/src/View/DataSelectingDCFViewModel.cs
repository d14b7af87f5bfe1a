/*
 * Drives the screen where the user picks DCF data read from the HC. Child 0 of the root data holds
 * the files copied from the HC, and child 1 holds the local data. The constructor shows child 0 at
 * once and, if it is empty, starts a background update that connects, refreshes child 1, then
 * copies, reads and lists each .dcf file. Every list shown is built by GetMatchDataList, which
 * filters child 0 by the search category, the search word and the show-all flag kept in
 * UserOperation. IsConnecting gates the refresh menu and Next, and the cancellation source lets
 * closing the view stop a running update.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.Component.Comm;
using Welbetor.FM.FMHCSyncTool.UI.ViewComponent;
using Welbetor.FM.FMHCSyncTool.UI.Properties;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.View
{
	/// <summary>
	/// データ選択画面のビューモデル
	/// </summary>
	public class DataSelectingDCFViewModel : LayoutContentViewModel
	{
		/// <summary>
		/// The root must return at least two children from GetDataChildren, since indexes 0 and 1
		/// are read here and throughout.
		/// </summary>
		public DataSelectingDCFViewModel(IFMHCSyncData        _rootData,
										 WindowMethod         _windowMethod)
		{
			m_rootData     = _rootData;
			m_windowMethod = _windowMethod;
			
			// Search index, search word, show-all flag and data type are read from and written to
			// the object returned by GetInstance, not kept in this view model.
			m_userOperation = UserOperation.GetInstance();
			m_isConnecting  = false;
			m_cancelTokenSource = null;

			// 検索コンポーネント
			UpdateSearchViewComp();

			// 検索条件
			m_searchFunc = null;

			// メニュー
			UpdateMenuCommand();

			// ボタン
			CreateButtonMethod();

			// 更新ボタンを押さずにリストを表示
			var fieldMateData = m_rootData.GetDataChildren()[0];
			var hcData        = m_rootData.GetDataChildren()[1];
			// This must come after UpdateSearchViewComp, because GetMatchDataList builds its
			// search map from m_searchCategories. Despite the local names, child 0 is what gets
			// filtered, and child 1 is passed as the list component's third argument.
			ListViewModel     = new ListViewHasCheckButtonCompViewModel(GetMatchDataList(), 
																		MyUpdateStatus, 
																		hcData);
			// 自動更新
			if (fieldMateData.GetDataCount() == 0)
			{
				// An update starts without the user pressing refresh only when child 0 has no
				// items. The constructor returns while that update runs in the background.
				var hcCom = new CommunicatorProxyFactory().CreateHCCommunicatorProxy();
				HCUpdateRequest(hcCom);
			}
		}

		#region model
		/// <summary>
		/// 検索オブジェクト
		/// </summary>
		public SearchViewComponentViewModel SearchViewModel
		{
			get { return m_searchViewModel;  }
			set
			{
				m_searchViewModel = value;
				OnPropertcyChanged("SearchViewModel");
			}
		}

		/// <summary>
		/// リストオブジェクト
		/// </summary>
		public ListViewHasCheckButtonCompViewModel ListViewModel
		{
			get { return m_listViewModel; }
			set
			{
				m_listViewModel = value;
				OnPropertcyChanged("ListViewModel");
			}
		}

		/// <summary>
		/// 通信状況
		/// </summary>
		public bool IsConnecting
		{
			get { return m_isConnecting; }
			set
			{
				m_isConnecting      = value;
				// Next is off while connecting (IsEnableNextButton ands its value with
				// !IsConnecting) and follows the checked handheld items once the connection ends.
				IsEnableNextButton  = m_rootData.GetDataChildren()[0].GetDataChildren().Exists(match => match.UserCheckStatus);
				OnPropertcyChanged("IsConnecting");
			}
		}

		/// <summary>
		/// すべてのデータを表示するかチェックボックス
		/// </summary>
		public bool ShowAllData
		{
			get
			{
				return m_userOperation.ShowAllData;
			}
			set
			{
				m_userOperation.ShowAllData = value;
				OnPropertcyChanged("ShowAllData");
				// Changing the flag rebuilds the list at once, since GetMatchDataList reads
				// ShowAllData to decide whether translated items are hidden.
				CreateListViewModel();
			}
		}

		/// <summary>
		/// FieldMate Advanceがインストールされているか
		/// </summary>
		public bool IsFMAdvanceInstalled
		{
			get
			{
				// A new utility is created on each read, so the value is looked up again every
				// time it is asked for.
				return new FMHCSyncDataUtility().IsinstalledFMAdvance;
			}
		}

		/// <summary>
		/// ラジオボタン
		/// </summary>
		public SelectDataType SelectingDataType
		{
			get
			{
				return m_userOperation.SavetoSelectDataType;
			}
			set
			{
				m_userOperation.SavetoSelectDataType = value;
				OnPropertcyChanged("SelectingDataType");
			}
		}

		/// <summary>
		/// ボタン
		/// </summary>
		public FuncCommand OnClickNextPageButton { get; private set; }

		/// <summary>
		/// 次へボタンが押下可能かどうか
		/// </summary>
		public bool IsEnableNextButton
		{
			get { return m_isEnableNextButton; }
			set
			{
				// For example, checked items during a connection still give false. The
				// IsConnecting setter calls this again when the state changes.
				m_isEnableNextButton = value && !IsConnecting;
				OnPropertcyChanged("IsEnableNextButton");
			}
		}
		#endregion

		#region event
		/// <summary>
		/// View終了イベント
		/// </summary>
		public override void ViewModelClosing()
		{
			// m_cancelTokenSource is null when no update has started, or after the update's
			// continuation has finished.
			if(m_cancelTokenSource != null)
			{
                // Cancels the update task; a running task checks the token and stops before
                // its next file copy.
                m_cancelTokenSource.Cancel();
			}
			return;
		}
		#endregion

		#region method
		/// <summary>
		/// メニューコマンドリストを更新します
		/// </summary>
		private void UpdateMenuCommand()
		{
			// Replaces the whole list with new FuncCommand instances. It is called again after
			// each update, so the refresh command is rebuilt once IsConnecting has changed.
			MenuFuncCommands = null;
			MenuFuncCommands = new List<FuncCommand>();

			// 「更新」メニュー
			var menuRefresh = new FuncCommand(
				new Action<Object>(
							(object param) =>
							{
								// HARTCommConnectionの起動
								var commServer = new CommunicatorProxyFactory().CreateHCCommunicatorProxy();
								// HCUpdateRequest only starts the background task and returns, so
								// the two calls below run while IsConnecting is still true.
								HCUpdateRequest(commServer);

								UpdateMenuCommand();
								MyUpdateStatus();
							}
				),
				new Func<Object, Boolean>(
							(object param) =>
							{
								return !IsConnecting;
							}
				)
			);
			MenuFuncCommands.Add(menuRefresh);

			// 「言語」メニュー
			var menuCulture = new FuncCommand(
				new Action<Object>(
							(object param) =>
							{
								// The menu passes the culture name as its parameter; a non-string
								// parameter becomes null here.
								var selectedCulture = param as string;
								ChangedCultureTo(selectedCulture);
								// These are rebuilt so category names, list and button use the new
								// resource strings. The cached search map keeps working because
								// its keys are category positions, which do not change.
								UpdateSearchViewComp();
								CreateListViewModel();
								CreateButtonMethod();
							}
				),
				new Func<Object, Boolean>(
							(object param) =>
							{
								return true;
							}
				)
			);
			MenuFuncCommands.Add(menuCulture);

			return;
		}

		/// <summary>
		/// 検索コンポーネントを更新する
		/// </summary>
		private void UpdateSearchViewComp()
		{
			// 検索
			m_searchCategories = null;
			// The order fixes the search index: 0 is All, 1 to 5 are tag, type, revision, vendor
			// and ID, and 6 to 8 are file name, date and DCF file type.
			m_searchCategories = new List<string>
			{
				Resources.HeaderTitle_All,

				Resources.HeaderTitle_DeviceTag,
				Resources.HeaderTitle_DeviceType,
				Resources.HeaderTitle_DeviceRev,
				Resources.HeaderTitle_DeviceVendor,
				Resources.HeaderTitle_DeviceID,

				Resources.HeaderTitle_FileName,
				Resources.HeaderTitle_Date,
				Resources.HeaderTitle_DCFFileType
			};

			SearchViewModel = new SearchViewComponentViewModel(
													m_searchCategories,
													new Action<int, string>(
						(int selectedIndex, string word) =>
						{
							// The index is stored on every callback, but a rebuild happens only
							// when a word is passed. A null word keeps the previous word and
							// leaves the list unchanged.
							m_userOperation.SearchIndex = selectedIndex;
							if (word != null)
							{
								m_userOperation.SearchWord = word;
								CreateListViewModel();
							}
						})
									);
		}

		/// <summary>
		/// 検索関数を作成する
		/// </summary>
		/// <returns>検索リスト</returns>
		private Dictionary<int, Func<IFMHCSyncData, Boolean>> CreateSearchFunc()
		{
			var util = new FMHCSyncDataUtility();

			// Each key comes from FindIndex, so it equals the category's position; for example,
			// HeaderTitle_Date gives 7. Filters read SearchWord when they run, so a new word needs
			// no new map. Text compares are upper-cased, so "abc" matches "xABCy". An empty word
			// matches any non-null value, and a null display string never matches.
			var searchList = new Dictionary<int, Func<IFMHCSyncData, Boolean>>()
			{
				{
					// すべて
					m_searchCategories.FindIndex(
						(match) => 
						{ 
							if(match == Resources.HeaderTitle_All)
							{ 
								return true; 
							}
							return false;
						}),
					(param) => { return true; }
				},
				{ 
					// タグ
					m_searchCategories.FindIndex(
						(match) => 
						{ 
							if(match == Resources.HeaderTitle_DeviceTag)
							{
								return true;
							}
							return false;
						}), 
					(param) => 
					{
						var tag = util.GetExtendedTag((Int32)param.HARTProtocolRev,
													  param.DeviceTag,
													  param.HARTDescriptor,
													  param.HARTMessage,
													  param.DeviceLongTag);
						if(tag == null) { return false; }

						return tag.ToUpper().Contains(m_userOperation.SearchWord.ToUpper());
					}
				},
				{
					// 機器タイプ
					m_searchCategories.FindIndex(
						(match) => 
						{ 
							if(match == Resources.HeaderTitle_DeviceType)
							{
								return true;
							}
							return false;
						}), 
					(param) =>
					{
						var name = util.GetDeviceName((Int32)param.ManufactureId, (Int32)param.DeviceType);
						if(name == null) { return false; }

						return name.ToUpper().Contains(m_userOperation.SearchWord.ToUpper());
					}
				},
				{
					 // リビジョン
					m_searchCategories.FindIndex(
						(match) => 
						{ 
							if(match == Resources.HeaderTitle_DeviceRev)
							{
								return true;
							}
							return false;
						}), 
					(param) => 
					{
						// The revision is matched as its ToString text, without upper-casing.
						return param.DeviceRevision.ToString().Contains(m_userOperation.SearchWord);
					}
				},
				{
					// ベンダ名
					m_searchCategories.FindIndex(
						(match) => 
						{
							if(match == Resources.HeaderTitle_DeviceVendor)
							{
								return true;
							}
							return false;
						}), 
					(param) => 
					{
						var vendor = util.GetVendorName((Int32)param.ManufactureId);
						if(vendor == null) { return false; }

						return vendor.ToUpper().Contains(m_userOperation.SearchWord.ToUpper());
					}
				},
				{
					// 機器ID
					m_searchCategories.FindIndex(
						(match) => 
						{ 
							if(match == Resources.HeaderTitle_DeviceID)
							{
								return true;
							}
							return false;
						}), 
					(param) =>
					{
						// "x6" gives lowercase hex padded to at least six digits before
						// upper-casing, so 0x1A2B becomes "001A2B", which the word "1a" matches.
						return param.DeviceID.ToString("x6").ToUpper().Contains(m_userOperation.SearchWord.ToUpper());
					}
				},
				{
					// ファイル名
					m_searchCategories.FindIndex(
						(match) => 
						{
							if(match == Resources.HeaderTitle_FileName)
							{
								return true;
							}
							return false;
						}), 
					(param) =>
					{
						var fileName = util.GetDCFFileName(param.FileName);
						if(fileName == null) { return false; }

						return fileName.ToUpper().Contains(m_userOperation.SearchWord.ToUpper());
					}
				},
				{
					// 日時
					m_searchCategories.FindIndex(
						(match) => 
						{
							if(match == Resources.HeaderTitle_Date)
							{
								return true;
							}
							return false;
						}), 
					(param) =>
					{
						var date = util.GetDateStr(param.FileTime);
						if(date == null) { return false; }

						return date.ToUpper().Contains(m_userOperation.SearchWord.ToUpper());
					}
				},
				{
					// DCFInfoType
					m_searchCategories.FindIndex(
						(match) => 
						{
							if(match == Resources.HeaderTitle_DCFFileType)
							{
								return true;
							}
							return false;
						}), 
					(param) => 
					{
						var dcfType = util.GetDCFFieType(param.DataAttribute);
						if(dcfType == null) { return false; }

						return dcfType.ToUpper().Contains(m_userOperation.SearchWord.ToUpper());
					} 
				}
			};

			return searchList;
		}

		/// <summary>
		/// リストコンポーネントを作成する
		/// </summary>
		private void CreateListViewModel()
		{
			// もう一回呼んでリストを再作成する
			var hcData = m_rootData.GetDataChildren()[1];
			// Every rebuild replaces the list component, so filters, the show-all flag and newly
			// read files take effect through this call.
			ListViewModel = new ListViewHasCheckButtonCompViewModel(GetMatchDataList(), 
																	MyUpdateStatus, 
																	hcData);
		}

		/// <summary>
		/// ボタンイベントを作成する
		/// </summary>
		private void CreateButtonMethod()
		{
			// This command's CanExecute always returns true; whether Next is enabled is carried
			// separately by IsEnableNextButton.
			OnClickNextPageButton = new FuncCommand(
				new Action<Object>(
					(object param) =>
					{
						if(SelectingDataType == SelectDataType.File)
						{
							// FileSave
							m_windowMethod.Translate2SelectedDCFDataForExportView();
						}
						else if(SelectingDataType == SelectDataType.MaintenanceInfo)
						{
							var dataUtil = new FMHCSyncDataUtility();
							// MaintenanceInfo moves on only when IsinstalledFMAdvance is true;
							// otherwise an info message is shown and the screen stays. Any other
							// SelectDataType value does nothing.
							if(dataUtil.IsinstalledFMAdvance)
							{
								m_windowMethod.Translate2SelectedDCFDataView();
							}
							else
							{
								m_windowMethod.ShowMessage(Resources.Msg_NeedFMAdvance_Info, MessageBoxImage.Asterisk);
							}
						}
						return;
					}
				),
				new Func<Object, Boolean>(
					(object param) =>
					{
						return true;
					}
				)
			);

			return;
		}

		/// <summary>
		/// 状態を更新する
		/// </summary>
		private void MyUpdateStatus()
		{
			// Next is enabled when at least one item in child 0 is checked; UpdateStatus is then
			// called.
			var hcData = m_rootData.GetDataChildren()[0].GetDataChildren();
			IsEnableNextButton = hcData.Exists((IFMHCSyncData match) => { return match.UserCheckStatus; });

			UpdateStatus();
		}

		/// <summary>
		/// 変換済みかチェックする
		/// </summary>
		/// <param name="_dcfData">HCから取得したデータ</param>
		private void CheckTranslatedData(IFMHCSyncData _dcfData)
		{
			var fieldMateData = m_rootData.GetDataChildren()[1];
			// A file counts as translated when a child-1 entry has the same ManufactureId and
			// DeviceType and one of its children has the same FileTime. For example, maker 1, type
			// 2 and time T is marked if entry (1, 2) holds a child at T. The flag is only ever set
			// to true here, never cleared.
			var targetDataList = fieldMateData.GetDataChildren().FindAll((match) =>
				{
					if(_dcfData.ManufactureId == match.ManufactureId
						&& _dcfData.DeviceType == match.DeviceType)
					{
						return true;
					}
					return false;
				});

			if(targetDataList.Count > 0)
			{
				foreach
					(var targetData
						in targetDataList)
				{
					var dcfDataList = targetData.GetDataChildren();
					var existedInDataList = dcfDataList.Find((match) =>
						{
							if(match.FileTime != _dcfData.FileTime)
							{
								return false;
							}
							return true;
						});

					if(existedInDataList != null)
					{
						//すでに登録済み
						_dcfData.HasBeenTranslated = true;
					}

				}
			}
		}

		/// <summary>
		/// 検索条件に合致したデータリストを取得する
		/// </summary>
		/// <returns>検索条件に合致したリスト</returns>
		private List<IFMHCSyncData> GetMatchDataList()
		{
			var rootData = m_rootData.GetDataChildren();
			// The search map is built on first use and then cached for the life of this view
			// model.
			if(m_searchFunc == null)
			{
				m_searchFunc = CreateSearchFunc();
			}

			var hcList = rootData[0].GetDataChildren();
			var matchList = hcList.FindAll((match) =>
				{
					// With ShowAllData on, only the filter decides. With it off, items marked
					// HasBeenTranslated are dropped before the filter runs. A SearchIndex outside
					// 0 to 8 throws KeyNotFoundException.
					if(ShowAllData)
					{
						return m_searchFunc[m_userOperation.SearchIndex].Invoke(match);
					}
					else
					{
						if(!match.HasBeenTranslated)
						{
							return m_searchFunc[m_userOperation.SearchIndex].Invoke(match);
						}
						return false;
					}
				});
			// Next follows checked items across all of child 0, including items the filter hid.
			IsEnableNextButton = hcList.Exists((match) => { return match.UserCheckStatus; });

			return matchList;
		}

		/// <summary>
		/// Hartcommon.exeを起動し、通信が正常に終了するまで待つ
		/// </summary>
		/// <param name="_hcCom">HARTCommonの起動によるコネクションベースオブジェクト</param>
		private void HCConnectRquest(CommunicatorProxy _hcCom)
		{
			// Open connection
			Logger.WriteLog(LogType.Information, Logger.LogFileName, Logger.UserName, "Connect to HC");
			var retErrorCode = _hcCom.Connect();
			// Only COMMUNICATION_ERROR is handled here, by clearing IsConnecting, showing an error
			// and closing the window. Other results return, and the caller checks IsConnected.
			if(retErrorCode == CommunicationErrorCode.COMMUNICATION_ERROR)
			{
				Logger.WriteLog(LogType.Failure, Logger.LogFileName, Logger.UserName, Logger.MSG_COMMUNICATIONERROR);
				IsConnecting = false;

				m_windowMethod.ShowMessage(Resources.Msg_NotConnect_Error, MessageBoxImage.Error);
				m_windowMethod.CloseWindow();
			}
		}

		/// <summary>
		/// 通信を切る
		/// </summary>
		/// <param name="_hcCom">HARTCommonの起動によるコネクションベースオブジェクト</param>
		private void HCDisConnectRequest(CommunicatorProxy _hcCom)
		{
			Logger.WriteLog(LogType.Information, Logger.LogFileName, Logger.UserName, "DisConnect to HC");
			_hcCom.DisConnect();
		}

		/// <summary>
		/// 更新コマンドの処理
		/// </summary>
		private void HCUpdateRequest(CommunicatorProxy _hcCom)
		{
			// A fresh source for each update lets ViewModelClosing cancel this run. Because the
			// token also goes to StartNew, a cancel before the task starts keeps the task body
			// from running.
			m_cancelTokenSource = new CancellationTokenSource();
			var cancelToken = m_cancelTokenSource.Token;
			// Set before the task is queued, so refresh and Next are already off.
			IsConnecting = true;

			// HARTCommonからの取得
			var taskData = Task.Factory.StartNew(
				(param) =>
				{
					Logger.WriteLog(LogType.Information, Logger.LogFileName, Logger.UserName, "Update Thread Start");
					HCConnectRquest(_hcCom);
					// The connection state is taken from the proxy itself, which also covers the
					// failure path that cleared IsConnecting.
					IsConnecting = _hcCom.IsConnected;

					if(IsConnecting && !cancelToken.IsCancellationRequested)
					{
						Logger.WriteLog(LogType.Information, Logger.LogFileName, Logger.UserName, "Success to Connect");
						
						// Child 1 is refreshed before child 0 is refilled, because
						// CheckTranslatedData compares each new file against child 1.
						var fieldMateData = m_rootData.GetDataChildren()[1];
						UpdateLocalData(fieldMateData);
						Logger.WriteLog(LogType.Information, Logger.LogFileName, Logger.UserName, "Complete to get FieldMate data");

						var hcData = m_rootData.GetDataChildren()[0];
						// Child 0 is emptied so the files read below replace the earlier list
						// instead of adding to it.
						hcData.RemoveItems();
						GetHCData(_hcCom, "\\Storage Card\\HHH\\MPT\\XTR\\Library", "*.dcf", cancelToken);
						return;
					}
					else
					{
						// 失敗した場合は
						// レッドスクリーンが表示される対応をしているので、継続。
						return;
					}
				},
				null,
				cancelToken
				);

			// The continuation runs however the task ended, so the proxy is always asked to
			// disconnect. IsConnecting is reset, commands are rebuilt, Next is re-evaluated, and
			// the source is cleared so a later close has nothing to cancel.
			taskData.ContinueWith((task_x) =>
			{
				// 通信を切る
				HCDisConnectRequest(_hcCom);
				IsConnecting = false;
				UpdateMenuCommand();
				MyUpdateStatus();
				m_cancelTokenSource = null;
			});
		}

		/// <summary>
		/// HARTCommonからデータを取得する
		/// </summary>
		/// <param name="_comProxy">HARTCommonの起動によるコネクションベースオブジェクト</param>
		/// <param name="_dirName">ディレクトリ名</param>
		/// <param name="_wildcard">拡張子検索名</param>
		/// <param name="_cancelToken">画面を閉じたときの取消</param>
		private void GetHCData(CommunicatorProxy _comProxy,
											String _dirName,
											String _wildcard,
											CancellationToken _cancelToken)
		{
			// HCからのファイルリストを取得
			var retErrorCode = CommunicationErrorCode.NONE;
			// Lists matching files in the directory and all its subdirectories. retErrorCode is
			// set through ref, and only SUCCESS lets the copy loop run.
			var fileList = _comProxy.GetFiles(_dirName,
												_wildcard,
												System.IO.SearchOption.AllDirectories,
												ref retErrorCode);
			if(retErrorCode == CommunicationErrorCode.SUCCESS)
			{
				// FMHCSyncToolのファイルパスの取得
				var dirName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
				// Local copies go under the common application data folder, with each file's
				// remote directory recreated beneath this workspace.
				dirName += @"\WELBETOR\FMHCSyncTool\workspace";
				if(!System.IO.Directory.Exists(dirName))
				{
					System.IO.Directory.CreateDirectory(dirName);
				}

				var util = new FMHCSyncDataUtility();
				foreach(var file in fileList)
				{
					// Cancellation is checked once per file, so a close stops the fetch only
					// before the next file. Files already added stay in child 0.
					if(_cancelToken.IsCancellationRequested)
					{
						return;
					}

					// 不正なファイル名は対象外
					if(util.HasInvalidFileName(System.IO.Path.GetFileName(file)))
					{
						continue;
					}

					// HCからファイルをコピー
					var fileName = new StringBuilder();
					fileName.Append(dirName);
					fileName.Append(@"\");
					fileName.Append(System.IO.Path.GetDirectoryName(file));
					if(!System.IO.Directory.Exists(fileName.ToString()))
					{
						System.IO.Directory.CreateDirectory(fileName.ToString());
					}
					fileName.Append(@"\");
					fileName.Append(System.IO.Path.GetFileName(file));
					// A failed copy ends the whole fetch: later files are skipped, an error is
					// shown and the window is closed.
					retErrorCode = _comProxy.CopyFilesFromHC(file, fileName.ToString());
					if(retErrorCode != CommunicationErrorCode.SUCCESS)
					{
						Logger.WriteLog(LogType.Failure, Logger.LogFileName, Logger.UserName, String.Format("File Copy Failed={0}", file));
						m_windowMethod.ShowMessage(Resources.Msg_NotConnect_Error, MessageBoxImage.Error);
						m_windowMethod.CloseWindow();
						return;
					}

					// 取得したファイルを扱いやすい形で格納しておく
					var hcData = m_rootData.GetDataChildren()[0];
					IFMHCSyncData hcFile = new FMHCSyncDataFactory().CreateDCFData(hcData.DataId);
					var retCode = hcFile.Read(fileName.ToString());
					// A failed read skips the file without a message. Each success marks
					// translation state and rebuilds the list, so the list grows one file at a
					// time during the fetch.
					if(retCode == FunctionErrorCode.READ_SUCCESS)
					{
						hcData.AddItem(hcFile);
						CheckTranslatedData(hcFile);
						CreateListViewModel();
					}
				}
			}
			else
			{
				Logger.WriteLog(LogType.Failure, Logger.LogFileName, Logger.UserName, String.Format("Get File Failed={0}", _dirName));
				m_windowMethod.ShowMessage(Resources.Msg_NotConnect_Error, MessageBoxImage.Error);
				m_windowMethod.CloseWindow();
			}
		}
		#endregion

		#region member
		/// <summary>
		/// ルートデータ
		/// </summary>
		private IFMHCSyncData m_rootData;

		/// <summary>
		/// 画面操作用
		/// </summary>
		private WindowMethod m_windowMethod;

		/// <summary>
		/// 検索方法のマップ
		/// </summary>
		private Dictionary<int, Func<IFMHCSyncData, Boolean>> m_searchFunc;

		/// <summary>
		/// 検索カテゴリ
		/// </summary>
		private List<string> m_searchCategories;

		/// <summary>
		/// ユーザー操作用
		/// </summary>
		private UserOperation m_userOperation;

		/// <summary>
		/// 画面の自動更新用情報
		/// </summary>
		private CancellationTokenSource m_cancelTokenSource;

		/// <summary>
		/// 検索コンポーネント
		/// </summary>
		private SearchViewComponentViewModel m_searchViewModel;

		/// <summary>
		/// リストコンポーネント
		/// </summary>
		private ListViewHasCheckButtonCompViewModel m_listViewModel;

		/// <summary>
		/// 通信状況
		/// </summary>
		private Boolean m_isConnecting;

		/// <summary>
		/// 次へボタンが押下可能かどうか
		/// </summary>
		private Boolean m_isEnableNextButton;
		#endregion
	}
}
