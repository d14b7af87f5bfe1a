/*
 * Common base for request arguments; the two array properties are plain settable slots.
 */
using System;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public abstract class RequestArg
    {
        protected RequestArg()
        {
        }

        public String[] GetDirectories { get; set; }
        public String[] GetFiles { get; set; }
    }
}
