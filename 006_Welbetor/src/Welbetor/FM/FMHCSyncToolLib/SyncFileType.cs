/*
 * Integer codes for each sync file kind; 0 means none, and 3 is not assigned.
 */
namespace Welbetor.FM.FMHCSyncToolLib {
public static class SyncFileType {
  public static readonly int NoFileType = 0;
  public static readonly int DCF = 1;
  public static readonly int FMDB = 2;
  public static readonly int DNS = 4;
  public static readonly int DBXML = 5;
  public static readonly int DBTXT = 6;
}

}
