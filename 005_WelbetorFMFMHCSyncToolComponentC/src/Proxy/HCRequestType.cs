/*
 * Enumerates three request kinds: directory listing, file listing, file copy.
 */
namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Proxy
{
    /// <summary>
    /// HC要求種別
    /// </summary>
    public enum HCRequestType
    {
        GetDirectories,
        GetFiles,
        CopyToFile,
    }
}
