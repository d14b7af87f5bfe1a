/*
 * Queued request that lists top-level files on the device for the path and wildcard in an
 * HCRequestArg, then passes the result code and the array to the callback; with other Args nothing
 * runs and no callback is made.
 */
namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Request
{
    sealed class GetFilesRequest : RequestComponent
    {
        public GetFilesRequest()
        {
            this.MyRequestCode = RequestCode.GETFILES;
            this.Done = false;
            this.Args = null;
        }

        public override void Invoke(ICommunicator _commLib)
        {
            var hcArgs = this.Args as HCRequestArg;

            if (hcArgs != null)
            {
                int result = CommunicationErrorCode.NONE;
                string[] strArr = _commLib.GetFiles(
                    hcArgs.RemotePath,
                    hcArgs.WildCard,
                    ref result);
                this.Callback(result, strArr);
            }
        }
    }
}
