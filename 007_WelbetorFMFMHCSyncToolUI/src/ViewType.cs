namespace Welbetor.FM.FMHCSyncTool.UI
{
    /// <summary>
    /// Enum for type of view.
    /// </summary>
    public enum ViewType
    {
        /// <summary>
        /// None
        /// </summary>
        None,

        /// <summary>
        /// ScreenShotView
        /// </summary>
        ScreenShotView,

        /// <summary>
        /// StartView
        /// </summary>
        StartView,

        /// <summary>
        /// DCFDataView
        /// </summary>
        DCFDataView,

        /// <summary>
        /// SelectedDCFDataView
        /// </summary>
        SelectedDCFDataView,

        /// <summary>
        /// SelectedDCFDataViewForExport
        /// </summary>
        SelectedDCFDataForExportView,

        /// <summary>
        /// dialog of Detail Info
        /// </summary>
        DlgDetailInfo,

        /// <summary>
        /// dialog of Create New DB
        /// </summary>
        DlgNewCreateDBView,

        /// <summary>
        /// dialog of existing DB
        /// </summary>
        DlgExistingDBView,

        /// <summary>
        /// dialog of existing data
        /// </summary>
        DlgExistingDTMDataView,

        /// <summary>
        /// dialog of copy and replace file
        /// </summary>
        DlgCopyReplaceFile,
        
        /// <summary>
        /// dialog of required file
        /// </summary>
        DlgRequiredDDFile
    }
}
