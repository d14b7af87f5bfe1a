/*
 * Carries the remote path and wildcard for a device-side listing or copy request; the
 * parameterless constructor leaves both null.
 */
using System;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public sealed class HCRequestArg : RequestArg
    {
        public HCRequestArg()
            : base()
        {
        }

        public HCRequestArg(String _remotePath, String _wildCard)
        {
            this.RemotePath = _remotePath;
            this.WildCard = _wildCard;
        }

        public String RemotePath { get; private set; }
        public String WildCard { get; private set; }
    }
}
