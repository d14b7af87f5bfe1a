/*
 * Fixed integer result codes. Read outcomes are in the 100s and write outcomes in the 200s, with
 * 100 and 200 meaning success. The text and XML parsers return 101 from Read(parser).
 */
namespace Welbetor.FM.FMHCSyncToolLib
{
    public static class ErrorCode
    {
        public static readonly int FailToReadFile = 101;
        public static readonly int IncorrectReadFileFormat = 102;
        public static readonly int UnavailableReadParam = 103;
        public static readonly int NoSymbolFile = 104;
        public static readonly int UnavailableReadLanguageCode = 105;
        public static readonly int SuccessToReadFile = 100;
        public static readonly int FailToWriteFile = 201;
        public static readonly int SuccessToWriteFile = 200;
        public static readonly int IncorrectWriteFileFormat = 202;
        public static readonly int UnavailableWriteParam = 203;
    }
}
