using System;
using System.Collections.Generic;

using Welbetor.FM.FMHCSyncToolLib;
using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.Component.Comm;
using Welbetor.FM.FMHCSyncTool.Component.FMHCSyncData;

namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// factory of fmhc sync data
    /// </summary>
    public sealed class FMHCSyncDataFactory
    {
        /// <summary>
        /// Stateless factory; every Create method builds a fresh data object with a new Guid, so no
        /// two calls ever share an id.
        /// </summary>
        public FMHCSyncDataFactory()
        {
        }

        /// <summary>
        /// create data root
        /// </summary>
        /// <param name="_comProxies">Comminicator proxies</param>
        /// <returns>return data root</returns>
        public IFMHCSyncData CreateRootData(CommunicatorProxy[] _comProxies)
        {
            // The root gets no parent id; children created below take this id as their parent to
            // form the tree.
            Guid dataId = Guid.NewGuid();
            FMHCSyncDataRoot root = new FMHCSyncDataRoot(dataId, _comProxies);
            return root;
        }

        /// <summary>
        /// create data hc
        /// </summary>
        /// <param name="_parentId">parent data id</param>
        /// <param name="_hcComProxy">comminicator proxy of hc</param>
        /// <returns>return data hc</returns>
        public IFMHCSyncData CreateHCData(Guid _parentId, CommunicatorProxy _hcComProxy)
        {
            Guid dataId = Guid.NewGuid();
            FMHCSyncDataHC hcData = new FMHCSyncDataHC(dataId, _parentId, _hcComProxy);
            return hcData;
        }

        /// <summary>
        /// create data local
        /// </summary>
        /// <param name="_parentId">parent data id</param>
        /// <param name="_localComProxy">comminicator proxy of local</param>
        /// <returns>return data local</returns>
        public IFMHCSyncData CreateLocalData(Guid _parentId, CommunicatorProxy _localComProxy)
        {
            Guid dataId = Guid.NewGuid();
            FMHCSyncDataLocal localData = new FMHCSyncDataLocal(dataId, _parentId, _localComProxy);
            return localData;
        }

        /// <summary>
        /// create data fmdb
        /// </summary>
        /// <param name="_parentId">parent data id</param>
        /// <param name="_localComProxy">comminicator proxy of local</param>
        /// <returns>return data fmdb</returns>
        public IFMHCSyncData CreateFMDBData(Guid _parentId, CommunicatorProxy _localComProxy)
        {
            Guid dataId = Guid.NewGuid();
            // Each FMDB item owns its own parser instance, so parsed state is never shared between
            // items.
            IManagedFMHCSyncDataParser dataParser = new CManagedFMDBDataParser();
            FMHCSyncDataFMDB fmdbData = new FMHCSyncDataFMDB(dataId, _parentId, dataParser, _localComProxy);
            return fmdbData;
        }

        /// <summary>
        /// create data dcf
        /// </summary>
        /// <param name="_parentId">parent data id</param>
        /// <returns>return data dcf</returns>
        public IFMHCSyncData CreateDCFData(Guid _parentId)
        {
            Guid dataId = Guid.NewGuid();
            // A new parser per DCF item keeps one file's parsed values from leaking into another
            // item.
            IManagedFMHCSyncDataParser dataParser = new CManagedDCFDataParser();
            FMHCSyncDataDCF dcfData = new FMHCSyncDataDCF(dataId, _parentId, dataParser);
            return dcfData;
        }

        /// <summary>
        /// create data dtm
        /// </summary>
        /// <param name="_parentId">parent data id</param>
        /// <returns>return data dtm</returns>
        public IFMHCSyncData CreateDTMData(Guid _parentId)
        {
            Guid dataId = Guid.NewGuid();
            // Order matters: FMHCSyncDataDTM reads index 0 as the udtm parser, 1 as the txt parser
            // and 2 as the xml parser.
            List<IManagedFMHCSyncDataParser> dataParser = new List<IManagedFMHCSyncDataParser>();
            dataParser.Add(new CManagedUDtmDataParser());
            dataParser.Add(new CManagedDBTxtDataParser());
            dataParser.Add(new CManagedDBXmlDataParser());
            FMHCSyncDataDTM dtmData = new FMHCSyncDataDTM(dataId, _parentId, dataParser.ToArray());
            return dtmData;
        }
    }
}
