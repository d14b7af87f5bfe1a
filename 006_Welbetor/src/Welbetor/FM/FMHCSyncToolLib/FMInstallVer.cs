/*
 * Named edition values: basic is 0 and advance is 1.
 */
namespace Welbetor.FM.FMHCSyncToolLib
{
    public static class FMInstallVer
    {
        public static readonly int FM_BASIC = 0;
        public static readonly int FM_ADVANCE = 1;
    }
}
