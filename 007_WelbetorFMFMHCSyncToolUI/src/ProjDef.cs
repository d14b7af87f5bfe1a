namespace Welbetor.FM.FMHCSyncTool.UI
{
    /// <summary>
    /// Constants that ShowDCFData4SelectedViewModel reads; no part of the project defines them, so
    /// they are written here from that caller, with only the members it uses.
    /// </summary>
    public static class ProjDef
    {
        /// <summary>
        /// Most FieldMate DB records the tool lets the local data hold before it refuses to create
        /// another one. The value is this project's choice.
        /// </summary>
        public const int MAX_FMDB_DATA_COUNT = 10000;

        /// <summary>
        /// Path key of the record folder (DeviceInfo.ini) for CommunicatorProxy.GetDirectories.
        /// </summary>
        public const string GROUP_DEV_INFO = "DeviceInfo";

        /// <summary>
        /// Separator between the fields of a log line.
        /// </summary>
        public const string KIKK_TAB = "\t";
    }

    /// <summary>
    /// File type passed to IFMHCSyncData.Write. A DTM item writes only its .dns file for type 1 and
    /// the .dns with its .txt and .xml for any other type.
    /// </summary>
    public enum FunctionType
    {
        /// <summary>
        /// Registration into the FieldMate DB: the record, and its DTM data as .dns, .txt and .xml.
        /// </summary>
        TRANSLATE_DCF_TO_FMDB = 0,

        /// <summary>
        /// Export: the .dns file alone.
        /// </summary>
        TRANSLATE_FMDB_TO_DTM = 1
    }
}
