/*
 * Holds the state shared by every node of the sync tree: id and parent id, file details, device
 * identity, DTM details, HART values and status flags, each behind a property. Most setters are
 * protected, so only subclasses fill these values, usually by copying them from a parser after a
 * read. Reason, HasBeenTranslated and UserCheckStatus can also be set from outside. The abstract
 * members define the contract for a parser, a communicator proxy, child-list handling, and reading
 * and writing. A subclass must call DefaultInit in its constructor and set its DataType
 * afterwards, because initialization resets every field.
 */
using System;
using System.Collections.Generic;
using Welbetor.FM.FMHCSyncToolLib;
using Welbetor.FM.FMHCSyncTool.Component.Comm;


namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// FMHCSyncDataのベースクラス
    /// </summary>
    internal abstract class FMHCSyncDataBase : IFMHCSyncData
    {
        //ユニークID
        private Guid m_id;                          // FMHCSyncTool ID
        /// <summary>
        /// Equal to the node's own id for the root, which passes one id for both.
        /// </summary>
        private Guid m_parentid;                    // Parent of FMHCSyncTool ID

        //ファイル情報
        private string m_fileName;                  // FileName
        /// <summary>
        /// Identifies the node kind. Each concrete subclass assigns its own value after
        /// DefaultInit, and the composite finders match children by it.
        /// </summary>
        private int m_dataType;                     // File type
        private int m_fileVersion;                  // File version
        private long m_fileSize;                    // File size
        /// <summary>
        /// Backing field of FileTime; a DCF read fills it from the parser's time value.
        /// </summary>
        private long m_dataTime;                    // File time

        //プロトコル
        private string m_protocolType;              // Protocol

        //機器情報
        private ushort m_manufacutreId;             // Manufacture ID
        private ushort m_deviceType;                // Device type
        private ushort m_deviceRevision;            // Device revision
        private ulong m_deviceID;                   // full device ID
        private string m_deviceTag;                 // Device tag abbreviation 8/32
        private string m_deviceLongTag;             // Device tag full name
        private ushort m_address;                   // Address

        //事由
        private string m_reason;                    // Reason

        //属性
        private int m_dataAttribute;		        // Database attribiute

        //DTM情報
        private string m_dtmName;		            // DTM name
        private string m_dtmVendor;		            // DTM vendor
        private string m_dtmVersion;		        // DTM version

        //データ
        private string m_dbKey;		                // database key
        private ushort m_hartProtocolRev;           // hart protocol revision 
        private string m_hartDescriptor;	        // Descriptor
        private string m_hartMessage;		        // Message
        private string m_ddFileName;		        // DD file name
        /// <summary>
        /// Backs CanTranslated; a DCF read sets it to true on success and false on failure.
        /// </summary>
        private bool m_canTranslated;	            // DD file exit

        //ステータス
        private bool m_hasBeenTranslated;           // Translation status
        /// <summary>
        /// Backs UserCheckStatus, which, unlike most properties here, has a public setter.
        /// </summary>
        private bool m_userCheckStatus;             // User check status 
        /// <summary>
        /// True for leaves built on FMHCSyncDataItem and false for composites; callers can test it
        /// before using the child-list members.
        /// </summary>
        private bool m_isItem;                      // leaf

        //データ保持用
        public abstract IManagedFMHCSyncDataParser MyParser{get;}

        //コミュニケータープロキシ
        public abstract CommunicatorProxy ComProxy { get; }

        //子リスト
        public abstract int GetDataCount();
        /// <summary>
        /// Composites return their live child list, while leaves throw, so check IsItem before
        /// calling this on an unknown node.
        /// </summary>
        public abstract List<IFMHCSyncData> GetDataChildren();
        public abstract bool AddItem(IFMHCSyncData _data);
        public abstract bool RemoveItems();

        //データ操作
        public abstract int Read(string _sourceFileName);
        /// <summary>
        /// Besides reading from a file path, a node can be filled from another node; the FMDB node
        /// uses this to read from a DCF node's parser.
        /// </summary>
        public abstract int Read(IFMHCSyncData _sourceData);
        public abstract int Write(string _fileName, int _fileType);

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public FMHCSyncDataBase()
        {
        }

        /// <summary>
        /// ベースクラスの初期化
        /// </summary>
        private void Initialize(Guid _dataId, Guid _parentId)
        {
            //ユニークID
            m_id   = _dataId;
            m_parentid = _parentId;

            //ファイル情報
            m_fileName	        = "";
            // DataType is zeroed here as well, so a subclass that set it before DefaultInit would
            // lose the value; every subclass sets it afterwards.
            m_dataType		    = 0;
            m_fileVersion		= 0;
            m_fileSize          = 0;
            m_dataTime          = 0;

            //プロトコル
            m_protocolType      = "";

            //機器情報
            m_manufacutreId	    = 0;
            m_deviceType	    = 0;		    
            m_deviceRevision	= 0;
            m_deviceID	        = 0;
            m_deviceTag	        = "";
            m_deviceLongTag     = "";
            m_address	        = 0;

            //事由
            m_reason = string.Empty;

            //属性
            m_dataAttribute	    = 0;

            //DTM情報
            m_dtmName			= "";
            m_dtmVendor		    = "";
            m_dtmVersion		= "";
        
            //データ
            m_dbKey             = "";
            m_hartProtocolRev   = 0;
            m_hartDescriptor	= "";
            m_hartMessage		= "";
            m_ddFileName		= "";
            // Every node starts as not translatable; only a successful DCF read sets this to true.
            m_canTranslated     = false;

            //ステータス
            m_hasBeenTranslated = false;
            m_userCheckStatus   = false;
            // The Composite and Item constructors overwrite this right after DefaultInit.
            m_isItem            = false;

        }
        /// <summary>
        /// The only way for subclasses to reach the private Initialize. Both FMHCSyncDataComposite
        /// and FMHCSyncDataItem call it first in their constructors, before any property is set.
        /// </summary>
        protected void DefaultInit(Guid _dataId, Guid _parentId)
        {
            Initialize(_dataId, _parentId);
        }

        /// <summary>
        /// ユニークIDの取得
        /// </summary>
        public Guid DataId
        {
            // Fixed after construction: there is no setter, and only Initialize writes m_id.
            get { return m_id;}
        }
        /// <summary>
        /// 親のユニークIDの取得
        /// </summary>
        public Guid ParentDataId
        {
            get { return m_parentid;}
        }

        /// <summary>
        /// ファイル名
        /// </summary>
        public string FileName
        {
            get { return m_fileName; }
            // Protected setters like this one mean only subclasses fill the file and device
            // values, mostly by copying them from a parser after a read.
            protected set { m_fileName = value; }
        }

        /// <summary>
        /// 種別
        /// </summary>
        public int DataType
        {
            get { return m_dataType; }
            protected set { m_dataType = value; }
        }

        /// <summary>
        /// ファイルバージョン
        /// </summary>
        public int FileVersion
        {
            get { return m_fileVersion; }
            protected set { m_fileVersion = value; }
        }

        /// <summary>
        /// ファイルサイズ
        /// </summary>
        public long FileSize
        {
            get { return m_fileSize; }
            protected set { m_fileSize = value; }
        }

        /// <summary>
        /// プロトコル
        /// </summary>
        public string ProtocolType
        {
            get { return m_protocolType; }
            protected set { m_protocolType = value; }
        }

        /// <summary>
        /// メーカーコード
        /// </summary>
        public ushort ManufactureId
        {
            get { return m_manufacutreId; }
            protected set { m_manufacutreId = value; }
        }

        /// <summary>
        /// 機器タイプ
        /// </summary>
        public ushort DeviceType
        {
            get { return m_deviceType; }
            protected set { m_deviceType = value; }
        }

        /// <summary>
        /// 機器ファイルのレビジョン
        /// </summary>
        public ushort DeviceRevision
        {
            get { return m_deviceRevision; }
            protected set { m_deviceRevision = value; }
        }

        /// <summary>
        /// 機器シリアルナンバー
        /// </summary>
        public ulong DeviceID
        {
            get { return m_deviceID; }
            protected set { m_deviceID = value; }
        }

        /// <summary>
        /// 機器タグ
        /// </summary>
        public string DeviceTag
        {
            get { return m_deviceTag; }
            protected set { m_deviceTag = value; }
        }

        /// <summary>
        /// 機器ロングタグ
        /// </summary>
        public string DeviceLongTag
        {
            get { return m_deviceLongTag; }
            protected set { m_deviceLongTag = value; }
        }

        /// <summary>
        /// アドレス
        /// </summary>
        public ushort Address
        {
            get { return m_address; }
            protected set { m_address = value; }
        }

        /// <summary>
        /// ファイル属性
        /// </summary>
        public int DataAttribute
        {
            get { return m_dataAttribute; }
            protected set { m_dataAttribute = value; }
        }

        /// <summary>
        /// ファイルのタイムスタンプ
        /// </summary>
        public long FileTime
        {
            // Holds the long value taken from the parser's time; this class does no conversion of
            // it.
            get { return m_dataTime; }
            protected set { m_dataTime = value; }
        }

        /// <summary>
        /// 事由
        /// </summary>
        public string Reason
        {
            get { return m_reason; }
            // The public setter lets code outside the class hierarchy record a reason on any node.
            set { m_reason = value; }
        }

        /// <summary>
        /// DTM名
        /// </summary>
        public string DTMName
        {
            get { return m_dtmName; }
            protected set { m_dtmName = value; }
        }

        /// <summary>
        /// ベンダー名
        /// </summary>
        public string DTMVendor
        {
            get { return m_dtmVendor; }
            protected set { m_dtmVendor = value; }
        }

        /// <summary>
        /// DTMのバージョン
        /// </summary>
        public string DTMVersion
        {
            get { return m_dtmVersion; }
            protected set { m_dtmVersion = value; }
        }

        /// <summary>
        /// DBキー
        /// </summary>
        public string DBKey
        {
            get { return m_dbKey; }
            // Set from the FMDB parser and used with the device ids to resolve the FMDB
            // directories.
            protected set { m_dbKey = value; }
        }

        /// <summary>
        /// プロトコルレビジョン
        /// </summary>
        public ushort HARTProtocolRev
        {
            get { return m_hartProtocolRev; }
            protected set { m_hartProtocolRev = value; }
        }

        /// <summary>
        /// 記述
        /// </summary>
        public string HARTDescriptor
        {
            get { return m_hartDescriptor; }
            protected set { m_hartDescriptor = value; }
        }

        /// <summary>
        /// メッセージ
        /// </summary>
        public string HARTMessage
        {
            get { return m_hartMessage; }
            protected set { m_hartMessage = value; }
        }

        /// <summary>
        /// DDファイル名
        /// </summary>
        public string DDFileName
        {
            get { return m_ddFileName; }
            protected set { m_ddFileName = value; }
        }

        /// <summary>
        /// DDファイルの存在
        /// </summary>
        public bool CanTranslated
        {
            get { return m_canTranslated; }
            protected set { m_canTranslated = value; }
        }

        /// <summary>
        /// ファイルの変換ステータス
        /// </summary>
        public bool HasBeenTranslated
        {
            get { return m_hasBeenTranslated; }
            // Public, like UserCheckStatus, so the status can be changed from outside the
            // hierarchy.
            set { m_hasBeenTranslated = value; }
        }

        /// <summary>
        /// ユーザチェックステータス
        /// </summary>
        public bool UserCheckStatus
        {
            get { return m_userCheckStatus; }
            set { m_userCheckStatus = value; }
        }

        /// <summary>
        /// データがアイテムであることを識別するフラグ
        /// </summary>
        public bool IsItem
        {
            get { return m_isItem; }
            // Set only by the Composite and Item constructors.
            protected set { m_isItem = value; }
        }
    }
}
