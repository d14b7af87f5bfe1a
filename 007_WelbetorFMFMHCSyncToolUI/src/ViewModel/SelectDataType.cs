namespace Welbetor.FM.FMHCSyncTool.UI.ViewModel
{
    /// <summary>
    /// Enum of select data type.
    /// </summary>
    public enum SelectDataType
    {
        /// <summary>
        /// Maintenance Infomation
        /// </summary>
        MaintenanceInfo,

        /// <summary>
        /// File
        /// </summary>
        File
    }
}
