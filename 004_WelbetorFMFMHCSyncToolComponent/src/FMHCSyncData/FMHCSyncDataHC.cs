/*
 * Represents the HC folder as a composite node of the sync tree, tagged with DataType 1001. It
 * holds only the communicator proxy given at construction and has no parser. Its child list comes
 * from the composite base, which creates it on first use.
 */
using System;
using Welbetor.FM.FMHCSyncToolLib;
using Welbetor.FM.FMHCSyncTool.Component.Comm;

namespace Welbetor.FM.FMHCSyncTool.Component.FMHCSyncData
{
    /// <summary>
    /// HCのフォルダのFMHCSyncData
    /// </summary>
    internal class FMHCSyncDataHC : FMHCSyncDataComposite
    {
        /// <summary>
        /// Returned by ComProxy; this node keeps no other state of its own.
        /// </summary>
        private CommunicatorProxy m_comProxy;

        public FMHCSyncDataHC(Guid _dataId,Guid _parentId, CommunicatorProxy _hcComProxy)
            : base(_dataId, _parentId)
        {
            //種別にHC設定
            DataType = 1001;

            //通信プロキシ設定
            m_comProxy = _hcComProxy;
        }

        // データ保持クラス
        public override IManagedFMHCSyncDataParser MyParser
        {
            get { return null; }
        }

        // コミュニケータープロキシ
        public override Comm.CommunicatorProxy ComProxy
        {
            get { return m_comProxy; }
        }

        //データ操作
        public override int Read(string _sourceFileName)
        {
            throw new NotImplementedException();
        }

        //データ操作
        public override int Read(IFMHCSyncData _sourceData)
        {
            throw new NotImplementedException();
        }

        public override int Write(string _fileName, int _fileType)
        {
            throw new NotImplementedException();
        }
    }
}
