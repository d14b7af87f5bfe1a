/*
 * Holds the workspace subfolder that copy requests append to the common application data folder.
 */
using System;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public class FMHCSyncCommon
    {
        public const String WORKSPACE_FOLDER = @"\WELBETOR\FMHCSyncTool\workspace";

        public FMHCSyncCommon()
        {
        }
    }
}
