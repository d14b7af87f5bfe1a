using System;
using System.IO;

namespace Welbetor.FM.FMHCSyncTool.Component.Tests
{
    /// <summary>Where the repository and the tests' data files are.</summary>
    static class TestData
    {
        public static readonly string Repo = FindRepo();

        public static string File(string _name)
        {
            return Path.Combine(Repo, "004_WelbetorFMFMHCSyncToolComponent", "tests", "data", _name);
        }

        private static string FindRepo()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!System.IO.File.Exists(Path.Combine(dir.FullName, "stubs", "Handheld", "start.sh")))
            {
                dir = dir.Parent;
            }
            return dir.FullName;
        }
    }
}
