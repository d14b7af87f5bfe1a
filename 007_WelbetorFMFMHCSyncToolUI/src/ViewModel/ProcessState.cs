namespace Welbetor.FM.FMHCSyncTool.UI.ViewModel
{
    /// <summary>
    /// Enum for type of process.
    /// </summary>
    public enum ProcessState
    {
        /// <summary>
        /// Ready
        /// </summary>
        Ready,

        /// <summary>
        /// Run
        /// </summary>
        Run,

        /// <summary>
        /// Finish
        /// </summary>
        Finish
    }
}
