/*
 * Turns a request code into a new request object, whose Args and Callback the caller then sets
 * before use. Each call builds a fresh instance, and a code with no matching case returns null, so
 * callers must check the result.
 */
using Welbetor.FM.FMHCSyncTool.Component.Comm.Request;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public class RequestCompFactory
    {
        public RequestCompFactory()
        {
        }

        public RequestComponent CreateRequest(RequestCode _requestCode)
        {
            // Remains null for any code that has no case below.
            RequestComponent ret = null;

            switch (_requestCode)
            {
                case RequestCode.CONNECT:
                    ret = new Request.ConnectRequest();
                    break;
                case RequestCode.DISCONNECT:
                    ret = new Request.DisConnectRequest();
                    break;
                case RequestCode.GETDIRECTORIES:
                    ret = new Request.GetDirectoryRequest();
                    break;
                case RequestCode.GETFILES:
                    ret = new Request.GetFilesRequest();
                    break;
                case RequestCode.COPYFILE:
                    ret = new Request.CopyFilesFromHCRequest();
                    break;
                default:
                    break;
            }

            return ret;
        }
    }
}
