/*
 * Lists directories on either the device or the local machine, chosen by the type of Args. An
 * HCRequestArg runs a top-level remote listing with its path and wildcard. Any other Args is
 * treated as a LocalReqeustArg, whose request kind is mapped to a lookup key for the local
 * communicator. In both cases the callback receives the result code and the string array.
 */
using System;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Request
{
    sealed class GetDirectoryRequest : RequestComponent
    {
        public GetDirectoryRequest()
        {
            this.MyRequestCode = RequestCode.GETDIRECTORIES;
            this.Done = false;
            this.Args = null;
        }

        public override void Invoke(ICommunicator _commLib)
        {
            var hcArgs = this.Args as HCRequestArg;

            if (hcArgs != null)
            {
                var result = CommunicationErrorCode.NONE;
                var strArr = _commLib.GetDirectories(
                    hcArgs.RemotePath,
                    hcArgs.WildCard,
                    ref result);

                this.Callback(result, strArr);
            }
            else
            {
                var localArgs = this.Args as LocalReqeustArg;
                GetLocalPath(_commLib, localArgs);
            }

        }

        /// <summary>
        /// Maps each request kind to its key, so GetPMPath, for example, becomes "PM"; an unmatched
        /// kind leaves strArr null. The result code stays NONE on every path, because the local
        /// lookup has no error output.
        /// </summary>
        private void GetLocalPath(ICommunicator _commLib, LocalReqeustArg _args)
        {
            var result = CommunicationErrorCode.NONE;
            String[] strArr = null;
            switch (_args.RequestType)
            {
                case LocalRequestArgCode.GetFMDBPath:
                    strArr = _commLib.GetDirectories("", _args.ProtocolType, _args.ManufacureId, _args.DeviceType, _args.DeviceRev, _args.DBKey);
                    break;
                case LocalRequestArgCode.GetDTMPath:
                    strArr = _commLib.GetDirectories("DTM", _args.ProtocolType, _args.ManufacureId, _args.DeviceType, _args.DeviceRev, _args.DBKey);
                    break;
                case LocalRequestArgCode.GetFMPath:
                    strArr = _commLib.GetDirectories("FM", _args.ProtocolType, _args.ManufacureId, _args.DeviceType, _args.DeviceRev, _args.DBKey);
                    break;
                case LocalRequestArgCode.GetPMPath:
                    strArr = _commLib.GetDirectories("PM", _args.ProtocolType, _args.ManufacureId, _args.DeviceType, _args.DeviceRev, _args.DBKey);
                    break;
                case LocalRequestArgCode.GetDeviceInfoPath:
                    strArr = _commLib.GetDirectories("DeviceInfo", _args.ProtocolType, _args.ManufacureId, _args.DeviceType, _args.DeviceRev, _args.DBKey);
                    break;
                default:
                    break;
            }
            this.Callback(result, strArr);
        }
    }
}
