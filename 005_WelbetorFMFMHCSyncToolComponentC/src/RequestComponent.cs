/*
 * Base for one unit of queued work: each subclass sets its request code, reads Args in Invoke,
 * makes one communicator call and reports the result code and payload through Callback.
 */
using System;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public abstract class RequestComponent
    {
        private Boolean m_done;

        protected RequestComponent()
        {
        }

        public RequestCode MyRequestCode { get; protected set; }
        public Action<int, object> Callback { get; set; }

        public Boolean Done
        {
            get { return m_done;}
            set { m_done = value; }
        }

        public RequestArg Args { get; set; }

        public abstract void Invoke(ICommunicator _commLib);
    }
}
