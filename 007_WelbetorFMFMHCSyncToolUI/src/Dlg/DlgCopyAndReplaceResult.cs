namespace Welbetor.FM.FMHCSyncTool.UI.Dlg
{
    /// <summary>
    /// Enum for result of DlgCopyAndReplaceFile.
    /// </summary>
    public enum DlgCopyAndReplaceResult
    {
        /// <summary>
        /// Copy file
        /// </summary>
        Copy,

        /// <summary>
        /// Does not copy file
        /// </summary>
        NotCopy,

        /// <summary>
        /// Cancel Translate mode
        /// </summary>
        Cancel
    }
}
