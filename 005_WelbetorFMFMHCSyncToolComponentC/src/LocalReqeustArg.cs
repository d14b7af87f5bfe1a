/*
 * Carries the device identity, protocol, database key and kind of path wanted for a local path
 * lookup. Both constructors first reset every property to a default. A parameterless instance
 * therefore asks for the database path, with ids of -1 and empty strings.
 */
using System;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public sealed class LocalReqeustArg : RequestArg
    {
        public LocalReqeustArg()
            : base()
        {
            this.DefaultInialize();
        }

        public LocalReqeustArg(Int32 _manufactureId
            , Int32 _deviceType
            , Int32 _deviceRev
            , String _protocolType
            , String _dbKey
            , String _directoryPath
            , String _wildCard
            , LocalRequestArgCode _requestCode)
        {
            this.DefaultInialize();

            this.ManufacureId = _manufactureId;
            this.DeviceType = _deviceType;
            this.DeviceRev = _deviceRev;
            this.ProtocolType = _protocolType;
            this.DBKey = _dbKey;
            this.DirectoryPath = _directoryPath;
            this.WildCard = _wildCard;
            this.RequestType = _requestCode;
        }

        /// <summary>
        /// Sets -1 for the numeric ids, "" for the strings and GetFMDBPath as the request kind, so
        /// no property is left null.
        /// </summary>
        private void DefaultInialize()
        {
            this.ManufacureId = -1;
            this.DeviceType = -1;
            this.DeviceRev = -1;
            this.ProtocolType = "";
            this.DBKey = "";
            this.DirectoryPath = "";
            this.WildCard = "";
            this.RequestType = LocalRequestArgCode.GetFMDBPath;
        }

        /// <summary>
        /// Selects which lookup key GetDirectoryRequest passes to the local communicator.
        /// </summary>
        public LocalRequestArgCode RequestType { get; private set; }
        public Int32 ManufacureId { get; private set; }
        public Int32 DeviceType { get; private set; }
        public Int32 DeviceRev { get; private set; }
        public String ProtocolType { get; private set; }
        public String DBKey { get; private set; }
        public String DirectoryPath { get; private set; }
        public String WildCard { get; private set; }
    }
}
