/*
 * Queued request that opens the device link and passes the Connect result code to its callback,
 * with no payload.
 */
namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Request
{
    class ConnectRequest : RequestComponent
    {
        public ConnectRequest()
        {
            this.MyRequestCode = RequestCode.CONNECT;
            this.Done = false;
            this.Args = null;
        }

        public override void Invoke(ICommunicator _commLib)
        {
            var result = _commLib.Connect();
            this.Callback(result, null);
        }
    }
}
