/*
 * Collects helper methods used across the sync tool for display text, paths and environment
 * checks. Name lookups go through the shared FMInfo instance and fall back to a hexadecimal id
 * when it has no name. The tag, symbol, picture and device-id helpers create a new
 * CFMHCSyncToolUtil on each call and delegate to it. Other members format file times, check file
 * names, read the first line of a file and test whether named processes are running. The class
 * keeps no state, so its members can be called in any order.
 */
using System;
using System.Text;
using Welbetor.FM.FMHCSyncToolLib;
using System.IO;

namespace Welbetor.FM.FMHCSyncTool.Component
{
	/// <summary>
	/// FMHCSyncToolで使用するデータユーティリティ
	/// </summary>
	public sealed class FMHCSyncDataUtility
	{
		/// <summary>
		/// コンストラクタ
		/// </summary>
		public FMHCSyncDataUtility() : base()
		{}

	    /// <summary>
	    /// 製造者名を返します。
	    /// </summary>
	    /// <param name="_manufactureId"></param>
	    /// <returns></returns>
	    public string GetVendorName(int _manufactureId)
	    {
	        Comm.FMInfo m_fmInfo = Comm.FMInfo.GetInstance();
	        string name = m_fmInfo.GetVendorName( _manufactureId);
	        // An empty name from FMInfo means the id is unknown. For example, id 26 becomes
	        // "(0x00001a)", written as six lowercase hex digits.
	        if (name == "")
	        {
	            name = "(0x" + _manufactureId.ToString("x6") + ")";
	        }
	        return name;
	    }

	    /// <summary>
	    /// 機器の名称を返します。
	    /// </summary>
	    /// <param name="_manufactureId"></param>
	    /// <param name="_deviceTypeId"></param>
	    /// <returns></returns>
	    public string GetDeviceName(int _manufactureId, int _deviceTypeId)
	    {
	        Comm.FMInfo m_fmInfo = Comm.FMInfo.GetInstance();
	        string name = m_fmInfo.GetDeviceName(_manufactureId, _deviceTypeId);
	        if (name == "")
	        {
                // Only the device type id appears in the fallback, padded to four hex digits: type
                // 5 gives "(0x0005)".
                name = "(0x" + _deviceTypeId.ToString("x4") + ")";
            }
	        return name;
	    }

		/// <summary>
		/// 引数で与えられたファイルタイムをローカル時刻の日付形式へ変換します。
		/// </summary>
		/// <param name="_fileTime"></param>
		/// <returns></returns>
	    public string GetDateStr(long _fileTime)
	    {
            // The value is treated as DateTime ticks in UTC, and a value outside the DateTime
            // range throws. For example, 0 is 1 January of year 1 at 00:00 UTC before the local
            // conversion.
            DateTime dt = new DateTime(_fileTime, DateTimeKind.Utc);

			StringBuilder sbDate;
			sbDate = new StringBuilder(dt.ToLocalTime().ToShortDateString());
			sbDate.Append(" ");
			// Hours and minutes are padded to two digits, so 9:05 local time gives "09:05" after
			// the culture's short date; seconds are dropped.
			sbDate.Append(dt.ToLocalTime().Hour.ToString("d2"));
			sbDate.Append(":");
			sbDate.Append(dt.ToLocalTime().Minute.ToString("d2"));
			return sbDate.ToString();
	    }

	    /// <summary>
	    /// 引数で与えられたデータから、ユニークキーを作成する
	    /// </summary>
	    /// <param name="_hartRev"></param>
	    /// <param name="_deviceTag"></param>
	    /// <param name="_descriptor"></param>
	    /// <param name="_message"></param>
	    /// <param name="_longTag"></param>
	    /// <returns></returns>
	    public string GetExtendedTag(int _hartRev, string _deviceTag, string _descriptor, string _message, string _longTag)
	    {
            Comm.FMInfo m_fmInfo = Comm.FMInfo.GetInstance();

            // All spaces are removed from the tag before the key is built, so "FT 101" and "FT101"
            // give the same key; the tag mode comes from FMInfo.
            string tmpDeviceTag = _deviceTag.Replace(" ", "");
            //ユニークキー作成
            string returnTag = new CFMHCSyncToolUtil().GetExtendedTag(m_fmInfo.TagMode, _hartRev, tmpDeviceTag, _descriptor, _message, _longTag);

            //スペシャルキーを大文字にして返却
            return returnTag.ToUpper();
	    }

	    /// <summary>
	    /// ワークスペースフォルダの取得
	    /// </summary>
	    public string GetWorkspaceFolder()
	    {
	        // CommonApplicationData is the machine-wide data folder, so the workspace path is the
	        // same for every user.
	        StringBuilder baseFile = new StringBuilder(Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData));
	        baseFile.Append(@"\WELBETOR\FMHCSyncTool\workspace");

	        return baseFile.ToString();
	    }

	    /// <summary>
	    /// FieldMate が、インストールされているか判定。
	    /// </summary>
	    /// <returns></returns>
	    public bool IsinstalledFM()
	    {
	        bool installflag = false;

	        CFMHCSyncToolUtil util = new CFMHCSyncToolUtil();
	        int fmEdition = -1;
	        // Queries the library for the installed edition on every call, unlike the two
	        // properties below, which read the edition stored in FMInfo. Only the advanced and
	        // basic editions count as installed.
	        fmEdition = util.GetFMInstallEdition();
	        if (fmEdition == FMInstallVer.FM_ADVANCE ||
	            fmEdition == FMInstallVer.FM_BASIC)
	        {
	            installflag = true;
	        }


	        return installflag;
	    }
        public bool IsinstalledFMAdvance
        {
            get
            {
                Comm.FMInfo m_fmInfo = Comm.FMInfo.GetInstance();

                // True only when FMInfo reports the advanced edition; the basic check below works
                // the same way for the basic edition.
                if( m_fmInfo.FMInstallEdition != FMInstallVer.FM_ADVANCE )
                {
                    return false;
                }
                return true;
            }
        }
        public bool IsinstalledFMBasic
        {
            get
            {
                Comm.FMInfo m_fmInfo = Comm.FMInfo.GetInstance();

                if( m_fmInfo.FMInstallEdition != FMInstallVer.FM_BASIC )
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// FieldMateのプロセスが起動しているか判定
        /// </summary>
        public bool IsFieldMateRunning
        {
            get
            {
                // GetProcessesByName takes the name without the .exe extension; one or more
                // matching processes make this true.
                if(System.Diagnostics.Process.GetProcessesByName("FMFieldMate").Length < 1)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// FieldMateセットアップツールのプロセスが起動しているか判定
        /// </summary>
        public bool IsFieldMateSetupRunning
        {
            get
            {
                if (System.Diagnostics.Process.GetProcessesByName("FMSetupTool").Length < 1)
                {
                    return false;
                }
                return true;
            }
        }

	    /// <summary>
	    /// DCFのファイルの種別を返します。
	    /// </summary>
	    /// <param name="_fileType"></param>
	    /// <returns></returns>
	    public string GetDCFFieType(int _fileType)
	    {
	        string retName = "";

	        // Only 0, 1 and 2 have a label; any other value returns an empty string.
	        switch (_fileType)
	        {
	            case 0:
	                retName = "As Left";
	                break;
	            case 1:
	                retName = "As Found";
	                break;
	            case 2:
	                retName = "As Modified";
	                break;
	        }
	        return retName;
	    }

	    /// <summary>
	    /// シンボルファイル名の取得
	    /// </summary>
	    /// <returns></returns>
	    public string GetSymbolFileName(int _manufactureId, int _deviceType, int _deviceRev)
	    {
	        //取得済みデータから取得しないのは検索が発生するため
	        CFMHCSyncToolUtil util = new CFMHCSyncToolUtil();

	        //キー
	        string symbName = util.GetSymbolFileName(_manufactureId, _deviceType, _deviceRev);
	        return symbName;

	    }

	    /// <summary>
	    /// 機器Pictureフォルダの取得
	    /// </summary>
	    /// <param name="_protocolType"></param>
	    /// <param name="_manufactureId"></param>
	    /// <param name="_deviceType"></param>
	    /// <returns></returns>
	    public string GetPicturePath(string _protocolType, int _manufactureId, int _deviceType)
	    {
	        CFMHCSyncToolUtil util = new CFMHCSyncToolUtil();
	        string resPath = util.GetPictureFolderPath(_protocolType, _manufactureId, _deviceType);

	        string[] strArray = null;
	        // A missing folder leaves strArray null, and the check below treats that the same as a
	        // folder with no bitmaps.
	        if (Directory.Exists(resPath))
	        {
	            strArray = Directory.GetFiles(resPath, "*.bmp", SearchOption.TopDirectoryOnly);
	        }
	        if (strArray == null || strArray.Length == 0)
	        {
	            // When the device folder is missing or holds no .bmp, the folder for ids 0 and 0 is
	            // used instead. If no .bmp is found there either, an empty string is returned.
	            string defPath = util.GetPictureFolderPath(_protocolType, 0, 0);
	            if (Directory.Exists(defPath))
	            {
	                strArray = Directory.GetFiles(defPath, "*.bmp", SearchOption.TopDirectoryOnly);
	            }
	        }

	        if (strArray == null || strArray.Length == 0)
	        {
	            return "";
	        }
	        // The result is the first entry GetFiles returned, which is a full path to a .bmp
	        // file.
	        return strArray[0];
	    }

	    /// <summary>
	    /// デバイスＩＤの作成
	    /// </summary>
	    /// <param name="_hartProtocolRev"></param>
	    /// <param name="_manufactureId"></param>
	    /// <param name="_devType"></param>
	    /// <param name="_devId"></param>
	    /// <returns></returns>
	    public string MakeDeviceId(ushort _hartProtocolRev, ushort _manufactureId, ushort _devType, uint _devId)
	    {
	        CFMHCSyncToolUtil util = new CFMHCSyncToolUtil();
	        // This only creates the library helper and returns its result unchanged.
	        string resId = util.MakeDeviceIDWithFM(_hartProtocolRev,_manufactureId,_devType,_devId);
	        return resId;
	    }

	    /// <summary>
	    /// ファイル名の文字列チェック
	    /// </summary>
	    /// <param name="_fileName"></param>
	    /// <returns></returns>
		public bool HasInvalidFileName(string _fileName)
		{
		    char[] invalidFileNameChars = System.IO.Path.GetInvalidFileNameChars();
		    bool result = true;
            // IndexOfAny returns -1 when no character is invalid, so the result becomes true as
            // soon as one invalid character is present. For example, "a/b" gives true because the
            // path separator is invalid in a file name.
            if (_fileName.IndexOfAny(invalidFileNameChars) < 0)
            {
                result = false;
            }
            return result;
		}

		/// <summary>
		/// DCFフルパスからDCFファイル名を取得する（.dcfは除く）
		/// </summary>
		/// <param name="_fileName"></param>
		/// <returns></returns>
		public string GetDCFFileName(string _fileName)
		{
			//パス名からファイル名のみ抽出
			String retFileName = Path.GetFileName(_fileName);
			//DCFの拡張子を除く
			if (Path.GetExtension(retFileName) == ".dcf")
			{
				// The extension test is case-sensitive, so "x.DCF" keeps its extension; for
				// "C:\data\x.dcf" the result is "x".
				retFileName	= retFileName.Replace(".dcf","");
			}

			return retFileName;

		}
		
		/// <summary>
		/// ファイルの先頭行から選択フォルダを返します。
		/// </summary>
		/// <returns></returns>
		public string GetSelectedFolder(string _readFileName)
		{
			string folder = "";

			//ファイルが存在しない場合、空文字
			if (File.Exists(_readFileName))
			{
				StreamReader reader = new StreamReader(_readFileName);
				// Only the first line is read. An empty file gives null, and a missing file gives
				// the empty string set above.
				folder = reader.ReadLine();
				reader.Close();
			}

			return folder;
		}
    }
}
