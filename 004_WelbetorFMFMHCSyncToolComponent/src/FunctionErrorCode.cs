using Welbetor.FM.FMHCSyncToolLib;

namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// function error code
    /// </summary>
    public sealed class FunctionErrorCode
    {
        /// <summary>
        /// All members are static; the instance has no state.
        /// </summary>
        public FunctionErrorCode()
        {
        }

        /// <summary>
        /// success
        /// </summary>
        public static int READ_SUCCESS = ErrorCode.SuccessToReadFile;

        /// <summary>
        /// read fail
        /// </summary>
        public static int READ_FAIL = ErrorCode.FailToReadFile;

        /// <summary>
        /// incorrect read file format
        /// </summary>
        public static int READ_INCORRECTFORMAT = ErrorCode.IncorrectReadFileFormat;

        /// <summary>
        /// read file unavaiable param
        /// </summary>
        public static int READ_UNAVAILABLEPARAM = ErrorCode.UnavailableReadParam;

        /// <summary>
        /// read no symbol file
        /// </summary>
        public static int READ_NOSYMBOLFILE = ErrorCode.NoSymbolFile;

        /// <summary>
        /// read unavailable language
        /// </summary>
        public static int READ_UNAVILABLELANGUAGE = ErrorCode.UnavailableReadLanguageCode;

        /// <summary>
        /// write success
        /// </summary>
        public static int WRITE_SUCCESS = ErrorCode.SuccessToWriteFile;

        /// <summary>
        /// write fail
        /// </summary>
        public static int WRITE_FAIL = ErrorCode.FailToWriteFile;

        /// <summary>
        /// write file incorrect format
        /// </summary>
        public static int WRITE_INCORRECTFORMAT = ErrorCode.IncorrectWriteFileFormat;

        /// <summary>
        /// write unavailable param
        /// </summary>
        public static int WRITE_UNAVAILABLEPARAM = ErrorCode.UnavailableWriteParam;
    }
}
