using System;

namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// Project-wide values the window's code uses.
    /// </summary>
    public static class ProjDef
    {
        /// <summary>
        /// Most device records the local FieldMate DB takes; at this count no new record is created.
        /// </summary>
        public const int MAX_FMDB_DATA_COUNT = 9999;

        /// <summary>
        /// LocalCommunicator's key for the folder that holds a device's DeviceInfo records.
        /// </summary>
        public const String GROUP_DEV_INFO = "DeviceInfo";

        /// <summary>
        /// Separator between the fields of a log line.
        /// </summary>
        public const String KIKK_TAB = "\t";
    }
}
