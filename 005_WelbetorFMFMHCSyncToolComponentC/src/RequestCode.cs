/*
 * Enumerates five request codes: connect, disconnect, directory listing, file listing, copy.
 */
namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    /// <summary>
    /// リクエストコード
    /// </summary>
    public enum RequestCode
    {
        CONNECT,
        DISCONNECT,
        GETDIRECTORIES,
        GETFILES,
        COPYFILE,
    }
}
