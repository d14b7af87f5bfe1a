namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// fmhc sync tool data type
    /// </summary>
    public sealed class FMHCSyncDataType
    {
        /// <summary>
        /// root
        /// </summary>
        public const int ROOT_TYPE = 1000;

        /// <summary>
        /// hc
        /// </summary>
        public const int HC_TYPE = 1001;

        /// <summary>
        /// local
        /// </summary>
        public const int LOCAL_TYPE = 1002;

        /// <summary>
        /// fmdb
        /// </summary>
        public const int FMDB_TYPE = 1003;

        /// <summary>
        /// dcf
        /// </summary>
        public const int DCF_TYPE = 1004;

        /// <summary>
        /// dtm
        /// </summary>
        public const int DTM_TYPE = 1005;
    }
}
