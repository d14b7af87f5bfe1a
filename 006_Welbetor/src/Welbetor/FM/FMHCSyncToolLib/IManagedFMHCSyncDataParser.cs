/*
 * The shared parser contract: file type, reading from a file or another parser, writing, and the
 * native pointer.
 */
namespace Welbetor.FM.FMHCSyncToolLib
{
    public interface IManagedFMHCSyncDataParser
    {
        int GetFileType();

        int Read(IManagedFMHCSyncDataParser _dataParser);
        int Read(string _fileName);
        int Write(string _fileName);

        unsafe IFMHCSyncDataParser* GetUnManagedPointer();
    }
}
