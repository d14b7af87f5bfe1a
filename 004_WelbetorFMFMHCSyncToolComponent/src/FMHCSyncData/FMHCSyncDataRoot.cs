/*
 * Builds the top of the sync tree: a composite node with DataType 1000 whose own id is also its
 * parent id. The constructor takes two communicator proxies and immediately adds an HC child and
 * then a Local child. The factory creates each child with the root's id as its parent. The root
 * itself exposes neither a parser nor a proxy.
 */
using System;
using Welbetor.FM.FMHCSyncToolLib;
using Welbetor.FM.FMHCSyncTool.Component.Comm;

namespace Welbetor.FM.FMHCSyncTool.Component.FMHCSyncData
{
    /// <summary>
    /// ルートのFMHCSyncData
    /// </summary>
    internal class FMHCSyncDataRoot : FMHCSyncDataComposite
    {
        private CommunicatorProxy m_hcComProxy;
        private CommunicatorProxy m_localComProxy;

        public FMHCSyncDataRoot(Guid _dataId,CommunicatorProxy[] _comProxies):base(_dataId,_dataId)
        {
            //種別にルート設定
            DataType = 1000;

            //通信プロキシ設定
            m_hcComProxy = _comProxies[0];
            // The array must hold at least two proxies: index 0 goes to the HC child and index 1
            // to the Local child.
            m_localComProxy = _comProxies[1];

            //子リストを作成
            FMHCSyncDataFactory factory = new FMHCSyncDataFactory();

            //HC
            this.AddItem(factory.CreateHCData(this.DataId, m_hcComProxy));

            //Local
            this.AddItem(factory.CreateLocalData(this.DataId, m_localComProxy));

        }

        // データ保持クラス
        public override IManagedFMHCSyncDataParser MyParser
        {
            get { return null; }
        }

        // コミュニケータープロキシ
        public override Comm.CommunicatorProxy ComProxy
        {
            get { return null; }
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
