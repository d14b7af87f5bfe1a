/*
 * Copies one remote file to a mirrored location under the local workspace, then reports the result
 * code and the local path to the callback. Args must be an HCRequestArg; with any other arg the
 * request does nothing and no callback runs.
 */
using System;
using System.IO;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Request
{
    sealed class CopyFilesFromHCRequest : RequestComponent
    {
        public CopyFilesFromHCRequest()
        {
            this.MyRequestCode = RequestCode.COPYFILE;
            this.Done = false;
            this.Args = null;
        }

        public override void Invoke(ICommunicator _commLib)
        {
            var hcArgs = this.Args as HCRequestArg;

            if (hcArgs != null)
            {
                var result = CommunicationErrorCode.NONE;

                // The workspace folders are created before the copy starts, so they exist even if
                // the copy then fails.
                var outputPath = this.GetOutputPath(hcArgs.RemotePath);

                result = _commLib.CopyFilesFromHC(hcArgs.RemotePath, outputPath);
                this.Callback(result, outputPath);
            }
        }

        /// <summary>
        /// Mirrors the remote path under the workspace folder. For example, "\A\b.txt" maps to
        /// "&lt;CommonAppData&gt;\WELBETOR\FMHCSyncTool\workspace\A\b.txt". The concatenation
        /// expects the name to start with a backslash.
        /// </summary>
        private String GetOutputPath(String name)
        {
            String wsPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + FMHCSyncCommon.WORKSPACE_FOLDER;

            if (!Directory.Exists(wsPath))
            {
                Directory.CreateDirectory(wsPath);
            }

            // For a root-level name such as "\b.txt" the directory part is "\", so saveDir is the
            // workspace folder followed by a backslash.
            String saveDir = wsPath + Path.GetDirectoryName(name);

            if (!Directory.Exists(saveDir))
            {
                Directory.CreateDirectory(saveDir);
            }

            String saveFile = wsPath + name;
            return saveFile;
        }
    }
}
