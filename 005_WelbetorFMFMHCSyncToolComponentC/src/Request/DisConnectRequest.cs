/*
 * Queued request that closes the device link and passes the DisConnect result code to its
 * callback, with no payload.
 */
namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Request
{
    class DisConnectRequest : RequestComponent
    {
        public DisConnectRequest()
        {
            this.MyRequestCode = RequestCode.DISCONNECT;
            this.Done = false;
            this.Args = null;
        }

        public override void Invoke(ICommunicator _commLib)
        {
            var result = _commLib.DisConnect();
            this.Callback(result, null);
        }
    }
}
