namespace Welbetor.FM.FMHCSyncTool.UI.ViewModel
{
    /// <summary>
    /// Enum of multi language status.
    /// </summary>
    public enum MultiLangStatus
    {
        /// <summary>
        /// English
        /// </summary>
        Eng,

        /// <summary>
        /// Japanese
        /// </summary>
        Jpn
    }
}
