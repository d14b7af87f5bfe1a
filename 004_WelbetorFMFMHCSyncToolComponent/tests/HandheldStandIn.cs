/*
 * Builds a temporary handheld library, starts the handheld script on it, and stops both again. The
 * library holds two DCF files, one in a Plant subfolder, plus a non-DCF file. The constructor
 * blocks until the script prints a line starting with "ready". Freeze sends SIGSTOP or SIGCONT to
 * the script's mono child. Dispose sends SIGTERM and deletes the folder. The file also declares
 * the xUnit collection that shares one FieldMateStandIn across the classes in it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Welbetor.FM.FMHCSyncToolLib.Tests;
using Xunit;

namespace Welbetor.FM.FMHCSyncTool.Component.Tests
{
    /// <summary>
    /// Starts the handheld stand-in (stubs/Handheld/start.sh) on a temporary folder that holds the
    /// DCF files of two devices (FieldMateStandIn.WriteDcf) under \Storage Card\HHH\MPT\XTR\Library, and stops it afterwards.
    /// The test process needs LD_PRELOAD=stubs/serial/libptyshim.so for SerialPort to open the pty.
    /// </summary>
    public sealed class HandheldStandIn : IDisposable
    {
        public const string LibraryPath = @"\Storage Card\HHH\MPT\XTR\Library";

        /// <summary>
        /// A GUID in the folder name gives each instance its own tree under the temporary
        /// directory.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "handheld-" + Guid.NewGuid().ToString("N"));
        private readonly Process m_script;

        public HandheldStandIn()
        {
            string library = Path.Combine(Folder, "Storage Card", "HHH", "MPT", "XTR", "Library");
            Directory.CreateDirectory(Path.Combine(library, "Plant"));
            FieldMateStandIn.WriteDcf(Path.Combine(library, "PT101.dcf"), true);
            FieldMateStandIn.WriteDcf(Path.Combine(library, "Plant", "FT201.dcf"), false);
            // This file lets the tests check that a "*.dcf" listing leaves out other files.
            File.WriteAllText(Path.Combine(library, "readme.txt"), "not a DCF file");

            // Both paths are quoted so that spaces in the repo or temp path survive bash's word
            // splitting.
            var start = new ProcessStartInfo("bash", "\"" + Path.Combine(FieldMateStandIn.Repo, "stubs", "Handheld", "start.sh") + "\" \"" + Folder + "\"");
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            m_script = Process.Start(start);
            // This blocks until the script writes its first line. It returns null if the script
            // exits without writing one.
            string line = m_script.StandardOutput.ReadLine();
            if (line == null || !line.StartsWith("ready"))
            {
                // A constructor that throws leaves no instance for xUnit to dispose, so the
                // process and folder are cleaned up here.
                Dispose();
                throw new InvalidOperationException("Handheld stand-in did not start");
            }
        }

        /// <summary>Stops (true) or resumes (false) the handheld program, leaving the cable plugged in.</summary>
        public void Freeze(bool _stop)
        {
            var ps = Process.Start(new ProcessStartInfo("ps", "--ppid " + m_script.Id + " -o pid=,comm=") { UseShellExecute = false, RedirectStandardOutput = true });
            // ps lists the script's children as PID and command name. The first row whose last
            // field is "mono" gives the PID. First throws if no such child exists.
            string pid = ps.StandardOutput.ReadToEnd().Split('\n').Select(l => l.Trim().Split(' ')).First(f => f.Last() == "mono")[0];
            Process.Start("kill", (_stop ? "-STOP " : "-CONT ") + pid).WaitForExit();
        }

        public void Dispose()
        {
            // Only the script's own PID gets SIGTERM; the wait that follows is bounded at ten
            // seconds.
            Process.Start("kill", "-TERM " + m_script.Id).WaitForExit();
            m_script.WaitForExit(10000);
            if (Directory.Exists(Folder))
            {
                Directory.Delete(Folder, true);
            }
        }
    }

    /// <summary>
    /// Every class marked [Collection("FMHCSyncTool")] shares one FieldMateStandIn and runs
    /// serially with the others.
    /// </summary>
    [CollectionDefinition("FMHCSyncTool")]
    public class FMHCSyncToolCollection : ICollectionFixture<FieldMateStandIn>
    {
    }
}
