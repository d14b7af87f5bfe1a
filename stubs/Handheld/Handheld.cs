// Stand-in (stubs/) for the WinCE handheld (Field Communicator) at the device end of a serial
// cable. It answers the Communicator's device discovery as a user-interface module, and the WinCE
// datapack commands (files, folders, registry, clock, reset, last error) over a folder it serves
// as the handheld's file system and a small registry it keeps in memory.
// Usage: mono Handheld.exe DEVICE_PTY FOLDER   (start.sh beside this file wires it up)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

static class Handheld
{
    // Frame layout: PRE1 PRE2 LEN SADD DADD CMD1 CMD2 CMD3 STAT CNTR CRCL CRCH, LEN data bytes,
    // then 6 extended-address bytes (source N,B,M, destination N,B,M) when PRE2 is 1.
    const byte Command = 0x80, Response = 0x40, Extended = 0x01, ErrorMarker = 0x9F;
    const byte NotFragmented = 0, First = 1, Last = 2, Mid = 3, SetBit = 0x80, FileDataBit = 0x40;
    const int MaxChunk = 251;   // 255 LEN bytes less the 4-byte response datapack header

    // What the handheld says about itself on discovery (main summary) and in the registry.
    static readonly byte[] Address = { 1, 240, 16 };
    const string StackSN = "HH5100000001", FirmwareRev = "1.00";

    static Stream port;
    static string root;
    static int lastError;
    static TimeSpan clockOffset = TimeSpan.Zero;
    static readonly Registry registry = new Registry();

    // Fragments of a reply still to go out, one per "send next" request of the same command.
    static byte pendingCmd;
    static Queue<KeyValuePair<byte, byte[]>> pending = new Queue<KeyValuePair<byte, byte[]>>();
    // File being received through put-file data messages, or null; putFailed after a refused path.
    static string putTarget;
    static bool putFailed;
    // Registry value named by the first message of a set-value exchange.
    static string pendingValuePath;

    static int Main(string[] args)
    {
        if (args.Length != 2) { Console.Error.WriteLine("usage: Handheld.exe DEVICE_PTY FOLDER"); return 2; }
        root = Path.GetFullPath(args[1]);
        Directory.CreateDirectory(root);
        registry.Set(@"HKLM\Ralrolor\FC5100\SerialNumber", 1, StackSN);
        registry.Set(@"HKLM\Ralrolor\FC5100\PartNumber", 1, "FC5100");
        registry.Set(@"HKLM\Ralrolor\FC5100App\DeviceNickname", 1, "Handheld");
        port = new FileStream(args[0], FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
        Console.WriteLine("ready: serving " + root + " on " + args[0]);
        Console.Out.Flush();
        byte[] frame;
        while ((frame = ReadFrame()) != null)
        {
            try { Handle(frame); }
            catch (Exception ex) { Console.Error.WriteLine("handheld: " + ex.Message); }
        }
        return 0;
    }

    // ---- framing ----

    static bool ReadExact(byte[] buf, int offset, int count)
    {
        while (count > 0)
        {
            int n = port.Read(buf, offset, count);
            if (n <= 0) return false;
            offset += n; count -= n;
        }
        return true;
    }

    static byte[] ReadFrame()
    {
        var head = new byte[12];
        if (!ReadExact(head, 0, 1)) return null;
        while (true)
        {
            if (head[0] == Command)
            {
                if (!ReadExact(head, 1, 11)) return null;
                int ext = head[1] == Extended ? 6 : 0;
                var frame = new byte[12 + head[2] + ext];
                Buffer.BlockCopy(head, 0, frame, 0, 12);
                if (!ReadExact(frame, 12, frame.Length - 12)) return null;
                if (FrameCrc(frame) == (frame[10] | frame[11] << 8)) return frame;
                Console.Error.WriteLine("handheld: bad CRC, frame dropped");
            }
            if (!ReadExact(head, 0, 1)) return null;
        }
    }

    // CRC-16, polynomial 0x1021, most significant bit first, seed 0, over bytes 0-9 and 12 on.
    static int FrameCrc(byte[] f)
    {
        int crc = 0;
        for (int i = 0; i < f.Length; i++)
        {
            if (i == 10 || i == 11) continue;
            crc ^= f[i] << 8;
            for (int b = 0; b < 8; b++) crc = (crc & 0x8000) != 0 ? ((crc << 1) ^ 0x1021) & 0xFFFF : (crc << 1) & 0xFFFF;
        }
        return crc;
    }

    static void Reply(byte[] req, byte[] data, byte status = 0)
    {
        bool ext = req[1] == Extended;
        var f = new byte[12 + data.Length + (ext ? 6 : 0)];
        f[0] = Response; f[1] = req[1]; f[2] = (byte)data.Length;
        f[3] = req[4]; f[4] = req[3];
        f[5] = req[5]; f[6] = req[6]; f[7] = req[7]; f[8] = status;
        Buffer.BlockCopy(data, 0, f, 12, data.Length);
        if (ext)
        {
            int e = 12 + data.Length, r = req.Length - 6;
            Buffer.BlockCopy(Address, 0, f, e, 3);          // from the handheld
            Buffer.BlockCopy(req, r, f, e + 3, 3);          // to whoever asked
        }
        int crc = FrameCrc(f);
        f[10] = (byte)crc; f[11] = (byte)(crc >> 8);
        port.Write(f, 0, f.Length);
        port.Flush();
    }

    // Response datapack: individual status, fragment position, payload length, type, payload.
    static void ReplyPack(byte[] req, byte fragment, byte type, byte[] payload)
    {
        var d = new byte[4 + payload.Length];
        d[1] = fragment; d[2] = (byte)payload.Length; d[3] = type;
        Buffer.BlockCopy(payload, 0, d, 4, payload.Length);
        Reply(req, d);
    }

    static void ReplyOk(byte[] req) { ReplyPack(req, NotFragmented, 0, new byte[0]); }

    static void ReplyError(byte[] req, int code)
    {
        lastError = code;
        Reply(req, new byte[] { ErrorMarker, NotFragmented, 0, 0 });
    }

    // Sends the first of several payloads and keeps the rest for the "send next" requests.
    static void ReplyFragments(byte[] req, List<KeyValuePair<byte, byte[]>> parts)
    {
        if (parts.Count == 0) { ReplyOk(req); return; }
        pendingCmd = req[5];
        pending = new Queue<KeyValuePair<byte, byte[]>>(parts.Skip(1));
        ReplyPack(req, parts.Count == 1 ? NotFragmented : First, parts[0].Key, parts[0].Value);
    }

    // ---- commands ----

    static void Handle(byte[] req)
    {
        if ((req[8] & 0x01) != 0) return;   // immediate response suppressed
        byte cmd = req[5], cmd2 = req[6];
        int len = req[2];
        if (len == 0 && cmd == pendingCmd && pending.Count > 0)
        {
            var next = pending.Dequeue();
            ReplyPack(req, pending.Count == 0 ? Last : Mid, next.Key, next.Value);
            return;
        }
        pending.Clear();
        // Command datapack: length, type, payload.
        byte type = len >= 2 ? req[13] : (byte)0;
        byte[] payload = len >= 2 ? req.Skip(14).Take(Math.Min(req[12], len - 2)).ToArray() : new byte[0];
        string[] fields = Fields(payload);
        switch (cmd)
        {
            case 0x00: Reset(req); break;
            case 0x02: Info(req); break;
            case 0x07: Clock(req); break;
            case 0x80: RegistryValue(req, cmd2, type, payload); break;
            case 0x81: FileData(req, cmd2, payload, fields); break;
            case 0x82: List(req, fields); break;
            case 0x83: Exists(req, fields); break;
            case 0x84: Create(req, fields); break;
            case 0x85: CopyOrMove(req, fields, false); break;
            case 0x86: CopyOrMove(req, fields, true); break;
            case 0x87: Delete(req, fields); break;
            case 0x88: RegistryList(req, fields); break;
            case 0x89: RegistryCreate(req, payload); break;
            case 0x8A: RegistryDelete(req, payload); break;
            case 0x8B: Attributes(req, fields); break;
            case 0x8F: ReplyPack(req, NotFragmented, 0, BitConverter.GetBytes(lastError)); break;
            default: Reply(req, new byte[0], 1); break;   // general status: command unsupported
        }
    }

    // "X", tab, field, tab, field ... up to the zero byte; the leading letter is field 0.
    static string[] Fields(byte[] payload)
    {
        int end = Array.IndexOf(payload, (byte)0);
        return Encoding.ASCII.GetString(payload, 0, end < 0 ? payload.Length : end).Split('\t');
    }

    static void Reset(byte[] req)
    {
        putTarget = null; putFailed = false; pendingValuePath = null; lastError = 0;
        Console.Error.WriteLine("handheld: reset");
        ReplyOk(req);
    }

    // Discovery asks any network for the main summary; a request to the handheld's own WinCE
    // address (0x28) gets its device text at frame offset 48.
    static void Info(byte[] req)
    {
        if (req[4] == 0x28)
        {
            var d = new byte[4 + 32 + 32];
            Encoding.ASCII.GetBytes("Field Communicator " + StackSN).CopyTo(d, 36);
            Reply(req, d);
            return;
        }
        var s = new byte[44];
        s[0] = 0;                                       // individual status GOOD
        s[1] = 70;                                      // running firmware
        Encoding.ASCII.GetBytes(StackSN).CopyTo(s, 2);
        Encoding.ASCII.GetBytes(StackSN).CopyTo(s, 14);
        s[26] = 3;                                      // module class: control / user interface
        s[27] = 0;
        s[28] = 1; s[29] = 1;
        Encoding.ASCII.GetBytes(FirmwareRev).CopyTo(s, 30);
        Buffer.BlockCopy(Address, 0, s, 38, 3);
        Reply(req, s);
    }

    static void Clock(byte[] req)
    {
        if ((req[6] & SetBit) != 0 && req[2] >= 10)
        {
            var t = new DateTime(BitConverter.ToInt16(req, 12), req[14], req[15], req[16], req[17], req[18]);
            clockOffset = t - DateTime.Now;
            Reply(req, new byte[] { 0, 0 });
            return;
        }
        var now = DateTime.Now + clockOffset;
        var d = new byte[12];
        BitConverter.GetBytes((short)now.Year).CopyTo(d, 2);
        d[4] = (byte)now.Month; d[5] = (byte)now.Day; d[6] = (byte)now.Hour;
        d[7] = (byte)now.Minute; d[8] = (byte)now.Second; d[9] = (byte)now.DayOfWeek; d[10] = 2;
        Reply(req, d);
    }

    // ---- file system ----

    // Maps a device path (\Folder\file) into the served folder, matching names without case.
    static string Local(string devicePath)
    {
        string p = root;
        foreach (var part in devicePath.Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries))
        {
            if (part == "." || part == "..") return Path.Combine(root, "\0invalid");
            string next = Path.Combine(p, part);
            if (!File.Exists(next) && !Directory.Exists(next) && Directory.Exists(p))
                next = Directory.EnumerateFileSystemEntries(p)
                    .FirstOrDefault(e => string.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase)) ?? next;
            p = next;
        }
        return p;
    }

    static bool ParentMissing(string local) { return !Directory.Exists(Path.GetDirectoryName(local)); }

    static void FileData(byte[] req, byte cmd2, byte[] payload, string[] fields)
    {
        if ((cmd2 & SetBit) == 0)
        {
            // Get file: "F", optional tab, path.
            string dev = fields.Length > 1 ? fields[1] : fields[0].Substring(1);
            string local = Local(dev);
            if (!File.Exists(local)) { ReplyError(req, ParentMissing(local) ? 3 : 2); return; }
            var data = File.ReadAllBytes(local);
            var parts = new List<KeyValuePair<byte, byte[]>>();
            for (int i = 0; i == 0 || i < data.Length; i += MaxChunk)
                parts.Add(new KeyValuePair<byte, byte[]>(FileDataBit, data.Skip(i).Take(MaxChunk).ToArray()));
            ReplyFragments(req, parts);
            return;
        }
        if ((cmd2 & FileDataBit) == 0)
        {
            // Put file, first message: "F", tab, path, tab, overwrite '1' or '0'.
            string local = Local(fields[1]);
            bool overwrite = fields.Length > 2 && fields[2] == "1";
            putTarget = null;
            putFailed = true;
            if (Directory.Exists(local)) { ReplyError(req, 5); return; }
            if (File.Exists(local) && !overwrite) { ReplyError(req, 183); return; }
            if (ParentMissing(local)) { ReplyError(req, 3); return; }
            File.WriteAllBytes(local, new byte[0]);
            putTarget = local;
            putFailed = false;
            ReplyOk(req);
            return;
        }
        // Put file data, in order; a put whose path was refused keeps reporting the error, and an
        // unfragmented or last message ends the put, so data after it is refused.
        if (putFailed || putTarget == null) { ReplyError(req, lastError == 0 ? 6 : lastError); return; }
        byte position = (byte)(cmd2 & 0x03);
        using (var fs = new FileStream(putTarget, position == First || position == NotFragmented ? FileMode.Create : FileMode.Append))
            fs.Write(payload, 0, payload.Length);
        if (position == NotFragmented || position == Last) putTarget = null;
        ReplyOk(req);
    }

    static Regex Wildcard(string pattern)
    {
        if (pattern == "*.*") pattern = "*";
        return new Regex("^" + Regex.Escape(pattern).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
    }

    // "F" or "D", tab, folder, tab, pattern: one name per fragment.
    static void List(byte[] req, string[] fields)
    {
        string local = Local(fields[1]);
        if (!Directory.Exists(local)) { ReplyError(req, 3); return; }
        var match = Wildcard(fields.Length > 2 ? fields[2] : "*");
        var names = (fields[0] == "D" ? Directory.GetDirectories(local) : Directory.GetFiles(local))
            .Select(Path.GetFileName).Where(n => match.IsMatch(n)).OrderBy(n => n, StringComparer.OrdinalIgnoreCase);
        ReplyFragments(req, names.Select(n => new KeyValuePair<byte, byte[]>(0, Encoding.ASCII.GetBytes(n))).ToList());
    }

    // Exists: 0 when it does, 1 when it doesn't.
    static void Exists(byte[] req, string[] fields)
    {
        string local = Local(fields[1]);
        bool found = fields[0] == "D" ? Directory.Exists(local) : File.Exists(local);
        ReplyPack(req, NotFragmented, 0, new byte[] { (byte)(found ? 0 : 1) });
    }

    static void Create(byte[] req, string[] fields)
    {
        string local = Local(fields[1]);
        if (File.Exists(local)) { ReplyError(req, 183); return; }
        Directory.CreateDirectory(local);
        ReplyOk(req);
    }

    // "F", tab, source, tab, destination, tab, overwrite flag.
    static void CopyOrMove(byte[] req, string[] fields, bool move)
    {
        string src = Local(fields[1]), dst = Local(fields[2]);
        bool overwrite = fields.Length > 3 && fields[3] == "1";
        bool isDir = Directory.Exists(src);
        if (!isDir && !File.Exists(src)) { ReplyError(req, ParentMissing(src) ? 3 : 2); return; }
        if (ParentMissing(dst)) { ReplyError(req, 3); return; }
        if (File.Exists(dst) || Directory.Exists(dst))
        {
            if (!overwrite || isDir || Directory.Exists(dst)) { ReplyError(req, move ? 183 : 80); return; }
            File.Delete(dst);
        }
        if (!move) File.Copy(src, dst);
        else if (isDir) Directory.Move(src, dst);
        else File.Move(src, dst);
        ReplyOk(req);
    }

    // "F", tab, path; or "D", tab, path, tab, recursive flag.
    static void Delete(byte[] req, string[] fields)
    {
        string local = Local(fields[1]);
        if (fields[0] == "F")
        {
            if (!File.Exists(local)) { ReplyError(req, ParentMissing(local) ? 3 : 2); return; }
            File.Delete(local);
            ReplyOk(req);
            return;
        }
        bool recursive = fields.Length > 2 && fields[2] == "1";
        if (!Directory.Exists(local)) { ReplyError(req, 3); return; }
        if (!recursive && Directory.EnumerateFileSystemEntries(local).Any()) { ReplyError(req, 145); return; }
        Directory.Delete(local, recursive);
        ReplyOk(req);
    }

    // Attributes word, size low and high, then creation, access and write times as FILETIMEs.
    static void Attributes(byte[] req, string[] fields)
    {
        string local = Local(fields[1]);
        var d = new byte[36];
        FileSystemInfo info = Directory.Exists(local) ? (FileSystemInfo)new DirectoryInfo(local) : new FileInfo(local);
        if (!info.Exists)
        {
            BitConverter.GetBytes(-1).CopyTo(d, 0);
            ReplyPack(req, NotFragmented, 0, d);
            return;
        }
        int attr = info is DirectoryInfo ? 0x10 : 0x20;
        if (info is FileInfo && ((FileInfo)info).IsReadOnly) attr |= 0x01;
        long size = info is FileInfo ? ((FileInfo)info).Length : 0;
        BitConverter.GetBytes(attr).CopyTo(d, 0);
        BitConverter.GetBytes((int)(size & 0xFFFFFFFF)).CopyTo(d, 4);
        BitConverter.GetBytes((int)(size >> 32)).CopyTo(d, 8);
        BitConverter.GetBytes(info.CreationTime.ToFileTime()).CopyTo(d, 12);
        BitConverter.GetBytes(info.LastAccessTime.ToFileTime()).CopyTo(d, 20);
        BitConverter.GetBytes(info.LastWriteTime.ToFileTime()).CopyTo(d, 28);
        ReplyPack(req, NotFragmented, 0, d);
    }

    // ---- registry ----

    static string Text(byte[] payload, int from)
    {
        int end = Array.IndexOf(payload, (byte)0, from);
        return Encoding.ASCII.GetString(payload, from, (end < 0 ? payload.Length : end) - from);
    }

    // Get: "HKLM\key\name". Set: a message naming the value (type 0), then one with its data and kind.
    static void RegistryValue(byte[] req, byte cmd2, byte type, byte[] payload)
    {
        if ((cmd2 & SetBit) != 0)
        {
            if (type == 0) pendingValuePath = Text(payload, 0);
            else if (pendingValuePath != null) registry.Set(pendingValuePath, type, Registry.FromWire(type, payload));
            ReplyOk(req);
            return;
        }
        var value = registry.Get(Text(payload, 0));
        if (value == null) { ReplyError(req, 2); return; }
        ReplyPack(req, NotFragmented, (byte)value.Kind, Registry.ToWire(value));
    }

    // "K" or "V", tab, "HKLM\key\": sub-key names, or value names with their kinds.
    static void RegistryList(byte[] req, string[] fields)
    {
        var key = registry.Find(fields[1], false);
        if (key == null) { ReplyError(req, 2); return; }
        var parts = fields[0] == "K"
            ? key.SubKeys.Keys.Select(n => new KeyValuePair<byte, byte[]>(0, Encoding.Unicode.GetBytes(n)))
            : key.Values.Select(v => new KeyValuePair<byte, byte[]>((byte)v.Value.Kind, Encoding.Unicode.GetBytes(v.Key + "\0")));
        ReplyFragments(req, parts.ToList());
    }

    static void RegistryCreate(byte[] req, byte[] payload)
    {
        if (registry.Find(Text(payload, 0), true) == null) { ReplyError(req, 2); return; }
        ReplyOk(req);
    }

    // "K" + "HKLM\key" deletes a key with its sub-keys, "V" + "HKLM\key\name" a value.
    static void RegistryDelete(byte[] req, byte[] payload)
    {
        bool ok = payload.Length > 0 && (payload[0] == 'K' ? registry.DeleteKey(Text(payload, 1)) : registry.DeleteValue(Text(payload, 1)));
        if (ok) ReplyOk(req); else ReplyError(req, 2);
    }
}

// The handheld's registry: three hives of keys holding typed values (kinds as in WinCE: 1 string,
// 3 binary, 4 dword, 7 multi-string, 11 qword).
class Registry
{
    public class Value { public int Kind; public object Data; }
    public class Key
    {
        public readonly SortedDictionary<string, Key> SubKeys = new SortedDictionary<string, Key>(StringComparer.OrdinalIgnoreCase);
        public readonly SortedDictionary<string, Value> Values = new SortedDictionary<string, Value>(StringComparer.OrdinalIgnoreCase);
    }

    readonly Dictionary<string, Key> hives = new Dictionary<string, Key>(StringComparer.OrdinalIgnoreCase)
    {
        { "HKLM", new Key() }, { "HKCU", new Key() }, { "HKCR", new Key() }
    };

    static string[] Split(string path) { return path.Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries); }

    public Key Find(string path, bool create) { var p = Split(path); return Walk(p, p.Length, create); }

    Key Walk(string[] parts, int count, bool create)
    {
        Key k;
        if (parts.Length == 0 || !hives.TryGetValue(parts[0], out k)) return null;
        for (int i = 1; i < count && k != null; i++)
        {
            Key next;
            if (!k.SubKeys.TryGetValue(parts[i], out next) && create) k.SubKeys[parts[i]] = next = new Key();
            k = next;
        }
        return k;
    }

    public Value Get(string valuePath)
    {
        var p = Split(valuePath);
        var k = p.Length > 1 ? Walk(p, p.Length - 1, false) : null;
        Value v = null;
        if (k != null) k.Values.TryGetValue(p[p.Length - 1], out v);
        return v;
    }

    public void Set(string valuePath, int kind, object data)
    {
        var p = Split(valuePath);
        var k = Walk(p, p.Length - 1, true);
        if (k != null && p.Length > 1) k.Values[p[p.Length - 1]] = new Value { Kind = kind, Data = data };
    }

    public bool DeleteValue(string valuePath)
    {
        var p = Split(valuePath);
        var k = p.Length > 1 ? Walk(p, p.Length - 1, false) : null;
        return k != null && k.Values.Remove(p[p.Length - 1]);
    }

    public bool DeleteKey(string path)
    {
        var p = Split(path);
        var parent = p.Length > 1 ? Walk(p, p.Length - 1, false) : null;
        return parent != null && parent.SubKeys.Remove(p[p.Length - 1]);
    }

    // Values arrive as the host sends them: strings in ASCII with a zero end, lists of them.
    public static object FromWire(int kind, byte[] b)
    {
        switch (kind)
        {
            case 1: return Encoding.ASCII.GetString(b).TrimEnd('\0');
            case 4: return BitConverter.ToUInt32(b, 0);
            case 11: return BitConverter.ToUInt64(b, 0);
            case 7: return Encoding.ASCII.GetString(b).TrimEnd('\0').Split('\0');
            default: return b;
        }
    }

    // Values go back as the handheld keeps them: strings in UTF-16 with a zero end.
    public static byte[] ToWire(Value v)
    {
        switch (v.Kind)
        {
            case 1: return Encoding.Unicode.GetBytes((string)v.Data + "\0");
            case 4: return BitConverter.GetBytes((uint)v.Data);
            case 11: return BitConverter.GetBytes((ulong)v.Data);
            case 7: return Encoding.Unicode.GetBytes(string.Join("\0", (string[])v.Data) + "\0\0");
            default: return (byte[])v.Data;
        }
    }
}
