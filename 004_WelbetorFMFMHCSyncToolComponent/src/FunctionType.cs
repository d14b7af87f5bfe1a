namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// The file type passed to Write: FMHCSyncDataDTM writes only the .dns file for 1, and the
    /// .dns file with its .txt and .xml for any other value.
    /// </summary>
    public enum FunctionType
    {
        /// <summary>
        /// DCF registered as DTM data of a FieldMate DB record (.dns, .txt and .xml)
        /// </summary>
        TRANSLATE_DCF_TO_FMDB = 0,
        /// <summary>
        /// DTM data exported as a .dns file alone
        /// </summary>
        TRANSLATE_FMDB_TO_DTM = 1,
    }
}
