// Stand-in (stubs/): an MDT500 device on the device end of the serial cable stand-in
// (stubs/serial/cable.sh). It reads MSP command frames, answers them from the state in Device, and
// writes the replies back. start.sh builds it, starts the cable and it, and prints the port to open.
// Usage: mono MDT500.exe DEVICE_LINK [CONTROL_FIFO]
// Lines written to CONTROL_FIFO spoil the next reply, for tests of the host's error paths:
// "bad-crc" (a wrong CRC), "wrong-source" (sent from another network address).
using System;
using System.IO;
using System.Threading;

namespace Mdt500StandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: MDT500.exe DEVICE_LINK [CONTROL_FIFO]");
                return 2;
            }
            var device = Device.CreateMdt500();
            using (var port = new FileStream(args[0], FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1))
            {
                if (args.Length > 1) StartControl(args[1], device);
                Console.WriteLine("MDT500 stand-in ready on " + args[0]);
                Console.Out.Flush();
                var reader = new Frame.Reader(port);
                try
                {
                    Frame command;
                    while ((command = reader.Next()) != null)
                    {
                        Frame reply;
                        lock (device) reply = device.Handle(command);
                        if (reply == null) continue;
                        if (Interlocked.Exchange(ref device.FaultWrongSource, 0) != 0)
                        {
                            reply.Sadd = (byte)(reply.Sadd + 1);
                            reply.Ext[0] = reply.Sadd;
                        }
                        var bytes = reply.ToBytes(Interlocked.Exchange(ref device.FaultBadCrc, 0) != 0);
                        port.Write(bytes, 0, bytes.Length);
                        port.Flush();
                    }
                }
                catch (IOException)
                {
                    // the cable was unplugged
                }
            }
            return 0;
        }

        static void StartControl(string path, Device device)
        {
            var t = new Thread(() =>
            {
                while (true)
                {
                    using (var r = new StreamReader(path))
                    {
                        string line;
                        while ((line = r.ReadLine()) != null)
                        {
                            if (line.Trim() == "bad-crc") Interlocked.Exchange(ref device.FaultBadCrc, 1);
                            else if (line.Trim() == "wrong-source") Interlocked.Exchange(ref device.FaultWrongSource, 1);
                        }
                    }
                }
            });
            t.IsBackground = true;
            t.Start();
        }
    }
}
