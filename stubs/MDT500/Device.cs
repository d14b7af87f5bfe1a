// Stand-in (stubs/): the state of an MDT500 device and its answers to MSP commands. One network
// address holds a com-bridge EPI module (channel 1 differential pressure, channel 2 absolute
// pressure) and an ERI module (channel 1 temperature); channel 4 of each is the module's own MCU
// temperature. Every answer is built from the state kept here (EE memory per location, readings,
// units, filters, offsets, addresses, clocks), and sets change that state.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Mdt500StandIn
{
    static class Status
    {
        // General status (the STAT byte of a response).
        public const byte Good = 0, Cmd1Invalid = 1, Cmd2Invalid = 2, Cmd3Invalid = 3;
        // Individual status (first data byte of most responses).
        public const byte SensorNotActive = 1, MemoryLocationInvalid = 2;
    }

    sealed class Result
    {
        public byte General;
        public byte[] Data = new byte[0];
        public static Result Ok(byte[] data) { return new Result { Data = data }; }
        public static Result Fail(byte general) { return new Result { General = general }; }
    }

    sealed class Sensor
    {
        public readonly int Channel;
        public readonly string SN, ShortText;
        public readonly Family Family;
        public readonly byte NativeUnit, SplashUnit;
        public readonly float Lsl, Usl;       // native units
        public readonly bool Absolute;        // an absolute reading has no zero
        public double Raw;                    // what the element senses, native units
        public byte Unit;
        public double Offset, Tare, RecalBias;
        public byte FilterState = 1, FilterType = 0, RecalState = 1;
        public float FilterTime = 2.0f;
        public double SesMax = double.NaN, SesMin = double.NaN;

        public Sensor(int channel, string sn, string text, Family family, byte native, byte splash,
                      float lsl, float usl, double raw, bool absolute)
        {
            Channel = channel; SN = sn; ShortText = text; Family = family; NativeUnit = native;
            SplashUnit = splash; Lsl = lsl; Usl = usl; Raw = raw; Absolute = absolute; Unit = splash;
        }

        public double Native { get { return Raw + RecalBias + Offset - Tare; } }
        public double Span { get { return Usl - Lsl; } }

        public double ToUnit(double native, byte unit) { return Units.Convert(Family, NativeUnit, unit, native); }
        public double ToUnit(double native) { return ToUnit(native, Unit); }
        public double FromUnit(double value) { return Units.Convert(Family, Unit, NativeUnit, value); }
        public double DeltaFromUnit(double delta) { return delta / Units.Coefficient(Family, NativeUnit, Unit); }
        public float Coefficient(byte unit) { return (float)Units.Coefficient(Family, NativeUnit, unit); }
        public byte Lod(byte unit) { return Units.Lod(ToUnit(Math.Max(Math.Abs(Lsl), Math.Abs(Usl)), unit)); }
        public const byte MaxArod = 50, MaxRrod = 5;

        public void Track(double native)
        {
            if (double.IsNaN(SesMax) || native > SesMax) SesMax = native;
            if (double.IsNaN(SesMin) || native < SesMin) SesMin = native;
        }
    }

    sealed class Recal
    {
        public int Channel, Points = 2, Current = 1;
        public byte Number, Operation;
        public double[] Stimulus = { double.NaN, double.NaN, double.NaN }, Raw = new double[3];
    }

    sealed class Module
    {
        public readonly string SN, FirmwareRev;
        public readonly byte Class, Type;
        public readonly bool ComBridge;
        public byte Net, Fixed, Temp;
        public bool UseTemp;
        public byte Baud, Offline, RunningCode = Firmware, Mode, SimUnit, SetupAction;
        public float SimValue;
        public string Description, TagName, AssetNumber;
        public TimeSpan ClockOffset;
        public Recal Recal;
        public readonly Sensor[] Sensors = new Sensor[5];   // by channel 1-4
        readonly byte[][] _ee = new byte[8][];

        public const byte Firmware = 70, Bootloader = 66;

        public Module(string sn, string fw, byte cls, byte type, bool comBridge, byte net, byte address)
        {
            SN = sn; FirmwareRev = fw; Class = cls; Type = type; ComBridge = comBridge; Net = net; Fixed = address;
            // EE00 main 64 KiB, EE01/EE02 sensor 16 KiB, EE03 analog 32 KiB; an address wraps at the
            // size, as on a serial EEPROM. EE04-EE07 are not fitted.
            int[] sizes = { 0x10000, 0x4000, 0x4000, 0x8000 };
            for (int i = 0; i < sizes.Length; i++)
            {
                _ee[i] = new byte[sizes[i]];
                for (int j = 0; j < sizes[i]; j++) _ee[i][j] = 0xFF;
            }
        }

        public byte Active { get { return UseTemp ? Temp : Fixed; } }
        public Sensor Sensor(int channel) { return channel >= 1 && channel <= 4 ? Sensors[channel] : null; }

        public byte[] EE(int location) { return location >= 0 && location < 8 ? _ee[location] : null; }

        public void WriteEE(int location, int address, byte[] bytes)
        {
            var mem = _ee[location];
            for (int i = 0; i < bytes.Length; i++) mem[(address + i) & (mem.Length - 1)] = bytes[i];
        }

        public byte[] ReadEE(int location, int address, int length)
        {
            var mem = _ee[location];
            var bytes = new byte[length];
            for (int i = 0; i < length; i++) bytes[i] = mem[(address + i) & (mem.Length - 1)];
            return bytes;
        }

        public void SoftReset()
        {
            UseTemp = false; Offline = 0; RunningCode = Firmware; Recal = null;
            foreach (var s in Sensors.Where(x => x != null)) { s.SesMax = double.NaN; s.SesMin = double.NaN; }
        }
    }

    sealed class Device
    {
        public readonly string StackSN, ProductName, FirmwareSuiteRev;
        public readonly List<Module> Modules = new List<Module>();
        public int FaultBadCrc, FaultWrongSource;   // test hooks, set through the control pipe

        const byte Net = 7, EpiAddress = 0x20, EriAddress = 0x30;
        const byte ClassMeasSim = 0, TypeEpi = 0, TypeEri = 4;
        const byte PsiCode = 0, InW20CCode = 1, CelsiusCode = 1;

        Device(string stackSN, string productName, string suiteRev)
        {
            StackSN = stackSN; ProductName = productName; FirmwareSuiteRev = suiteRev;
        }

        public static Device CreateMdt500()
        {
            var d = new Device("MDT5-0042", "MDT500", "5.2.0");
            var epi = new Module("EPI-0042-17", "2.04.1", ClassMeasSim, TypeEpi, true, Net, EpiAddress)
            {
                Description = "MDT500 differential and absolute pressure", TagName = "FT-101", AssetNumber = "A-4471"
            };
            epi.Sensors[1] = new Sensor(1, "DP24-10871", "DP", Family.Pressure, InW20CCode, InW20CCode, -10f, 10f, 4.0, false);
            epi.Sensors[2] = new Sensor(2, "AP24-20415", "ABS", Family.Pressure, PsiCode, PsiCode, 8f, 17f, 14.62, true);
            epi.Sensors[4] = new Sensor(4, "", "MCU", Family.Temperature, CelsiusCode, CelsiusCode, -40f, 85f, 31.5, true);
            var eri = new Module("ERI-0042-23", "1.12.0", ClassMeasSim, TypeEri, false, Net, EriAddress)
            {
                Description = "MDT500 flowing temperature", TagName = "TT-101", AssetNumber = "A-4472"
            };
            eri.Sensors[1] = new Sensor(1, "RTD24-3310", "TEMP", Family.Temperature, CelsiusCode, CelsiusCode, -40f, 150f, 21.7, true);
            eri.Sensors[4] = new Sensor(4, "", "MCU", Family.Temperature, CelsiusCode, CelsiusCode, -40f, 85f, 30.8, true);

            // EE00 main: product id, name slots (device, module, sensors 1-4).
            WriteText(epi, 0, 0x62, "M500", 4);
            WriteText(eri, 0, 0x62, "T500", 4);
            WriteText(epi, 0, 0x100, "Flow bench 1", 32);
            WriteText(epi, 0, 0x120, "Pressure", 32);
            WriteText(epi, 0, 0x140, "DeltaP", 32);
            WriteText(epi, 0, 0x160, "Absolute", 32);
            WriteText(epi, 0, 0x1A0, "MCU", 32);
            WriteText(eri, 0, 0x120, "Temperature", 32);
            WriteText(eri, 0, 0x140, "Flow temp", 32);
            WriteText(eri, 0, 0x1A0, "MCU", 32);
            // 0x80A on the com bridge: 2 marks a full device block behind it.
            epi.WriteEE(0, 0x80A, new byte[] { 2 });
            // 0x8A: LFE location record: module class, type, module address, EE location code (0x0B,
            // EE03 analog), header address 0x2000 low byte first, two spare bytes.
            epi.WriteEE(0, 0x8A, new byte[] { ClassMeasSim, TypeEpi, EpiAddress, 0x0B, 0x00, 0x20, 0xFF, 0xFF });
            WriteLfe(epi);

            d.Modules.Add(epi);
            d.Modules.Add(eri);
            return d;
        }

        // LFE record in EE03 of the EPI: 128-byte header at 0x2000, then the classic, universal and
        // second-order universal coefficient tables at 0x2080, 0x20A0 and 0x20C0 (count, 7 spare
        // bytes, five Singles). The second-order table is not fitted (count 0xFF).
        static void WriteLfe(Module m)
        {
            var header = Enumerable.Repeat((byte)0xFF, 128).ToArray();
            for (int i = 0; i < 8; i++) header[i] = 0;     // file key
            header[8] = 1; header[9] = 1; header[10] = 2;   // header rev, coefficient table rev, hardware rev
            string[] texts = { "LFE-10458", "LFE-2000A", "03/15/2023", "CAL10458.LFE", "MDT5-0042", "FS-7731" };
            for (int i = 0; i < texts.Length; i++) Buffer.BlockCopy(Ascii(texts[i], 16), 0, header, 24 + 16 * i, 16);
            m.WriteEE(3, 0x2000, header);
            m.WriteEE(3, 0x2080, Table(3, 0.0f, 6.2512f, -0.01184f, 0f, 0f));
            m.WriteEE(3, 0x20A0, Table(2, 1137.4f, -213500f, 0f, 0f, 0f));
            m.WriteEE(3, 0x20C0, Enumerable.Repeat((byte)0xFF, 28).ToArray());
        }

        static byte[] Table(byte count, params float[] c)
        {
            var t = new byte[28];
            t[0] = count;
            for (int i = 1; i < 8; i++) t[i] = 0xFF;
            for (int i = 0; i < 5; i++) Buffer.BlockCopy(BitConverter.GetBytes(c[i]), 0, t, 8 + 4 * i, 4);
            return t;
        }

        static void WriteText(Module m, int location, int address, string text, int length)
        {
            m.WriteEE(location, address, Ascii(text, length));
        }

        static byte[] Ascii(string text, int length)
        {
            var b = new byte[length];
            var t = Encoding.ASCII.GetBytes(text ?? "");
            Buffer.BlockCopy(t, 0, b, 0, Math.Min(t.Length, length));
            return b;
        }

        static string Text(byte[] data, int offset, int length)
        {
            var sb = new StringBuilder();
            for (int i = offset; i < offset + length && i < data.Length && data[i] != 0 && data[i] != 0xFF; i++)
                sb.Append((char)data[i]);
            return sb.ToString();
        }

        static void Put(byte[] dst, int offset, float v) { Buffer.BlockCopy(BitConverter.GetBytes(v), 0, dst, offset, 4); }
        static void Put(byte[] dst, int offset, string s, int length) { Buffer.BlockCopy(Ascii(s, length), 0, dst, offset, length); }

        /// <summary>Runs one command and builds the reply, or returns null when none is due.</summary>
        public Frame Handle(Frame c)
        {
            if (c.Pre1 != Frame.Command) return null;
            List<Module> targets;
            bool broadcast;
            if (c.IsExtended)
            {
                byte net = c.Ext[3], mod = c.Ext[5];
                bool anyNet = net == 0 || net == 240;
                broadcast = mod == 0 || mod == 240;
                targets = Modules.Where(m => (anyNet || m.Net == net) && (broadcast || m.Active == mod)).ToList();
                // Two modules on one address (a temporary slot over a fixed one): the temporary one answers.
                if (!broadcast && targets.Count > 1) targets = targets.OrderByDescending(m => m.UseTemp).Take(1).ToList();
            }
            else
            {
                // Normal addressing reaches the com module of the network named in DADD.
                broadcast = false;
                targets = Modules.Where(m => m.ComBridge && (c.Dadd == 0 || m.Net == c.Dadd)).Take(1).ToList();
            }
            if (broadcast && c.Cmd1 == 0x21 && c.Cmd2 == 192)
            {
                // Broadcast SET_USE_TEMP: one module not yet on a temporary address takes it and answers
                // (the one already on that slot answers a repeat); the com bridge keeps its own address.
                // With none left the line stays quiet.
                byte slot = c.Data.Length > 2 ? c.Data[2] : (byte)0;
                targets = targets.Where(m => !m.ComBridge && (!m.UseTemp || m.Temp == slot)).Take(1).ToList();
            }
            if (targets.Count == 0) return null;

            Module replier = targets.FirstOrDefault(m => m.ComBridge) ?? targets[0];
            Result reply = null;
            foreach (var m in targets)
            {
                var r = Execute(m, c);
                if (m == replier) reply = r;
            }
            if ((c.Stat & 0x01) != 0 || reply == null) return null;   // immediate response suppressed

            return new Frame
            {
                Pre1 = Frame.Response, Pre2 = c.Pre2, Sadd = replier.Net, Dadd = c.Sadd,
                Cmd1 = c.Cmd1, Cmd2 = c.Cmd2, Cmd3 = c.Cmd3, Stat = reply.General, Data = reply.Data,
                Ext = new byte[] { replier.Net, 240, replier.Fixed, c.Ext[0], c.Ext[1], c.Ext[2] }
            };
        }

        Result Execute(Module m, Frame c)
        {
            switch (c.Cmd1)
            {
                case 0x00: return Reset(m, c);
                case 0x02: return Info(m, c);
                case 0x03: return UnitsCmd(m, c);
                case 0x04: return Measure(m, c);
                case 0x05: return SimMode(m, c);
                case 0x06: return FieldRecal(m, c);
                case 0x07: return Clock(m, c);
                case 0x08: return Filter(m, c);
                case 0x09: return Comm(m, c);
                case 0x20: m.RunningCode = Module.Bootloader; return Result.Ok(new byte[] { 0 });
                case 0x21: return Address(m, c);
                case 0x40: return Setup(m, c);
                case 0x62: return EE(m, c);
                default: return Result.Fail(Status.Cmd1Invalid);
            }
        }

        static IEnumerable<int> Channels(byte cmd2)
        {
            for (int ch = 1; ch <= 4; ch++) if ((cmd2 & (0x08 << ch)) != 0) yield return ch;
        }

        Result Reset(Module m, Frame c)
        {
            if (c.Cmd2 != 0) return Result.Fail(Status.Cmd2Invalid);
            m.SoftReset();
            return Result.Ok(new byte[] { 0 });
        }

        Result Info(Module m, Frame c)
        {
            bool set = (c.Cmd2 & 0x80) != 0;
            switch (c.Cmd3)
            {
                case 0:
                    if (set) return Result.Fail(Status.Cmd2Invalid);
                    return Result.Ok(MainSummary(m));
                case 64:
                    {
                        if (set || c.Data.Length < 2) return Result.Fail(set ? Status.Cmd2Invalid : Status.Cmd3Invalid);
                        var s = m.Sensor(c.Data[0]);
                        if (s == null) return Result.Fail(Status.Cmd3Invalid);
                        return Result.Ok(SensorSummary(s, c.Data[1]));
                    }
                case 128:
                    if (set) return Result.Fail(Status.Cmd2Invalid);
                    return Result.Ok(BasicSummary(m));
                case 192:
                    if (!set) { var d = new byte[130]; Put(d, 2, m.Description, 128); return Result.Ok(d); }
                    if (c.Data.Length != 130) return Result.Fail(Status.Cmd3Invalid);
                    m.Description = Text(c.Data, 2, 128);
                    return Result.Ok(new byte[] { 0 });
                case 193:
                    if (!set) { var d = new byte[66]; Put(d, 2, m.TagName, 32); Put(d, 34, m.AssetNumber, 32); return Result.Ok(d); }
                    if (c.Data.Length != 66) return Result.Fail(Status.Cmd3Invalid);
                    m.TagName = Text(c.Data, 2, 32);
                    m.AssetNumber = Text(c.Data, 34, 32);
                    return Result.Ok(new byte[] { 0 });
                default:
                    return Result.Fail(Status.Cmd3Invalid);
            }
        }

        byte[] MainSummary(Module m)
        {
            var d = new byte[44];
            d[1] = m.RunningCode;
            Put(d, 2, StackSN, 12);
            Put(d, 14, m.SN, 12);
            d[26] = m.Class; d[27] = m.Type; d[28] = 3; d[29] = 2;
            Put(d, 30, m.FirmwareRev, 8);
            d[38] = m.Net; d[39] = 240; d[40] = m.Active; d[41] = 1;
            d[42] = 0x04; d[43] = 0x01;
            return d;
        }

        byte[] BasicSummary(Module m)
        {
            var d = new byte[124];
            Put(d, 2, StackSN, 12);
            Put(d, 14, m.SN, 12);
            Put(d, 28, FirmwareSuiteRev, 8);
            Put(d, 36, ProductName, 32);
            for (int ch = 1; ch <= 2; ch++)
            {
                var s = m.Sensor(ch);
                if (s == null) continue;
                int o = ch == 1 ? 68 : 96;
                Put(d, o, s.SN, 12); Put(d, o + 12, s.Lsl); Put(d, o + 16, s.Usl); Put(d, o + 20, s.ShortText, 7);
                d[o + 27] = s.Unit;
            }
            return d;
        }

        static byte[] SensorSummary(Sensor s, byte mode)
        {
            var d = new byte[44];
            d[2] = (byte)s.Channel; d[3] = mode;
            Put(d, 4, s.SN, 12);
            d[17] = s.NativeUnit; d[18] = s.SplashUnit;
            Put(d, 20, s.Lsl); Put(d, 24, s.Usl);
            d[28] = s.Lod(s.SplashUnit); d[29] = Sensor.MaxArod; d[30] = Sensor.MaxRrod;
            Put(d, 32, s.ShortText, 7);
            Put(d, 40, s.Coefficient(s.Unit));
            return d;
        }

        Result UnitsCmd(Module m, Frame c)
        {
            int op = c.Cmd2 & 0x0F;
            var chans = Channels(c.Cmd2).ToList();
            if (op > 2) return Result.Fail(Status.Cmd2Invalid);
            if (op != 0 && c.Data.Length < chans.Count) return Result.Fail(Status.Cmd3Invalid);
            for (int i = 0; i < chans.Count && op != 0; i++)
            {
                var s = m.Sensor(chans[i]);
                if (s != null && !Units.Valid(s.Family, c.Data[i])) return Result.Fail(Status.Cmd3Invalid);
            }
            var d = new byte[18 * chans.Count];
            for (int i = 0; i < chans.Count; i++)
            {
                var s = m.Sensor(chans[i]);
                int o = 18 * i;
                if (s == null) { d[o] = Status.SensorNotActive; continue; }
                byte u = op == 0 ? s.Unit : c.Data[i];
                if (op == 1) s.Unit = u;
                d[o + 1] = u; d[o + 2] = s.Lod(u); d[o + 3] = Sensor.MaxArod; d[o + 4] = Sensor.MaxRrod;
                Put(d, o + 6, Units.Text(s.Family, u), 7);
                Put(d, o + 14, s.Coefficient(u));
            }
            return Result.Ok(d);
        }

        Result Measure(Module m, Frame c)
        {
            int op = c.Cmd2 & 0x0F;
            int size = op == 0 || op == 1 ? 8 : op == 2 ? 16 : op == 4 ? 10 : 0;
            if (size == 0) return Result.Fail(Status.Cmd2Invalid);
            var chans = Channels(c.Cmd2).ToList();
            var d = new byte[size * chans.Count];
            for (int i = 0; i < chans.Count; i++)
            {
                var s = m.Sensor(chans[i]);
                int o = size * i;
                if (s == null) { d[o] = Status.SensorNotActive; continue; }
                double native = s.Native;
                if (op == 1) { s.SesMax = double.NaN; s.SesMin = double.NaN; }
                s.Track(native);
                if (op == 4)
                {
                    Put(d, o + 2, (float)((native - s.Lsl) / s.Span * 100));
                    Put(d, o + 6, (float)(Math.Abs(native) / Math.Max(Math.Abs(s.Lsl), Math.Abs(s.Usl)) * 100));
                    continue;
                }
                Put(d, o + 4, (float)s.ToUnit(native));
                if (op == 2) { Put(d, o + 8, (float)s.ToUnit(s.SesMin)); Put(d, o + 12, (float)s.ToUnit(s.SesMax)); }
            }
            return Result.Ok(d);
        }

        Result SimMode(Module m, Frame c)
        {
            if (c.Cmd2 == 0x80)
            {
                // These modules measure only: EVI_VOLT_MEAS (0) is the one mode they take.
                if (c.Data.Length < 6 || c.Data[0] != 0) return Result.Fail(Status.Cmd3Invalid);
                m.Mode = c.Data[0]; m.SimUnit = c.Data[1]; m.SimValue = BitConverter.ToSingle(c.Data, 2);
            }
            else if (c.Cmd2 != 0) return Result.Fail(Status.Cmd2Invalid);
            var d = new byte[10];
            d[2] = m.Mode; d[3] = m.SimUnit; Put(d, 4, m.SimValue);
            d[8] = 0x0E;   // power sufficient to source and to measure, internal power available
            return Result.Ok(d);
        }

        Result FieldRecal(Module m, Frame c)
        {
            int sub = c.Cmd2 & 0x0F;
            var chans = Channels(c.Cmd2).ToList();
            if (sub == 0)
            {
                if (c.Cmd3 == 0x60) return ZeroMacro(m);
                if (c.Cmd3 == 0 && c.Data.Length == 0) return RestoreDefault(m, chans);
                if (c.Cmd3 <= 4) return Zot(m, c, chans);
                return Result.Fail(Status.Cmd3Invalid);
            }
            if (sub < 3 || sub > 7) return Result.Fail(Status.Cmd2Invalid);
            if (chans.Count != 1 || c.Data.Length < 4 && sub != 3 || c.Data.Length < 2) return Result.Fail(Status.Cmd3Invalid);
            var s = m.Sensor(chans[0]);
            if (sub == 7)
            {
                if (s == null) return Result.Ok(new byte[] { Status.SensorNotActive, 0, 0, 0, c.Data[2], 0 });
                if (c.Data[2] == 1) s.RecalState = c.Data[3];
                return Result.Ok(new byte[] { 0, 0, 0, 0, c.Data[2], s.RecalState });
            }
            if (s == null) { var none = new byte[sub == 6 ? 6 : 22]; none[0] = Status.SensorNotActive; return Result.Ok(none); }
            byte number = c.Data[0], operation = c.Data[1];
            if (sub == 3)
            {
                if (operation == 1 && s.RecalState == 0) return Result.Fail(Status.Cmd3Invalid);
                m.Recal = new Recal { Channel = s.Channel, Number = number, Operation = operation };
                return Result.Ok(RecalPoint(m.Recal, s));
            }
            var r = m.Recal;
            if (r == null || r.Channel != s.Channel || r.Number != number) return Result.Fail(Status.Cmd3Invalid);
            if (sub == 5)
            {
                if (c.Data[2] != r.Current || r.Current >= r.Points) return Result.Fail(Status.Cmd3Invalid);
                r.Current++;
                return Result.Ok(RecalPoint(r, s));
            }
            if (sub == 4)
            {
                if (c.Data.Length < 8 || c.Data[2] != r.Current) return Result.Fail(Status.Cmd3Invalid);
                r.Stimulus[r.Current] = s.FromUnit(BitConverter.ToSingle(c.Data, 4));
                r.Raw[r.Current] = s.Raw;
                return Result.Ok(RecalPoint(r, s));
            }
            // sub 6: finish. SAVE keeps a PERFORM run once every point has its stimulus: the mean
            // difference between applied and sensed values becomes the sensor's correction.
            byte finish = c.Data[2];
            if (finish == 1 && r.Operation == 1)
            {
                if (Enumerable.Range(1, r.Points).Any(p => double.IsNaN(r.Stimulus[p]))) return Result.Fail(Status.Cmd3Invalid);
                s.RecalBias = Enumerable.Range(1, r.Points).Average(p => r.Stimulus[p] - r.Raw[p]);
            }
            s.RecalState = c.Data[3];
            m.Recal = null;
            return Result.Ok(new byte[] { 0, 0, number, operation, finish, s.RecalState });
        }

        static byte[] RecalPoint(Recal r, Sensor s)
        {
            var d = new byte[22];
            d[2] = r.Number; d[3] = r.Operation; d[4] = (byte)r.Current; d[5] = (byte)r.Points;
            double stimulus = double.IsNaN(r.Stimulus[r.Current]) ? s.Lsl + s.Span * (r.Current == 1 ? 0.1 : 0.9) : r.Stimulus[r.Current];
            Put(d, 6, (float)s.ToUnit(stimulus));
            Put(d, 10, (float)s.ToUnit(stimulus - s.Span * 0.05));
            Put(d, 14, (float)s.ToUnit(stimulus + s.Span * 0.05));
            Put(d, 18, (float)(s.Span * 0.01 * s.Coefficient(s.Unit)));
            return d;
        }

        static Result ZeroMacro(Module m)
        {
            var relative = m.Sensors.Where(s => s != null && s.Family == Family.Pressure && !s.Absolute).ToList();
            if (relative.Count == 0) return Result.Fail(Status.Cmd3Invalid);
            foreach (var s in relative) { s.Tare = 0; s.Offset = -(s.Raw + s.RecalBias); }
            return Result.Ok(new byte[6]);
        }

        static Result RestoreDefault(Module m, List<int> chans)
        {
            if (chans.Count != 1) return Result.Fail(Status.Cmd3Invalid);
            var s = m.Sensor(chans[0]);
            if (s == null) return Result.Ok(new byte[] { Status.SensorNotActive });
            s.RecalBias = 0; s.Offset = 0; s.Tare = 0; s.RecalState = 1;
            return Result.Ok(new byte[] { 0 });
        }

        static Result Zot(Module m, Frame c, List<int> chans)
        {
            if (c.Data.Length < 4 * chans.Count) return Result.Fail(Status.Cmd3Invalid);
            // Zero and tare make no sense on an absolute reading; offsets do.
            if ((c.Cmd3 == 0 || c.Cmd3 >= 3) && chans.Any(ch => m.Sensor(ch) != null && m.Sensor(ch).Absolute))
                return Result.Fail(Status.Cmd3Invalid);
            var d = new byte[chans.Count];
            for (int i = 0; i < chans.Count; i++)
            {
                var s = m.Sensor(chans[i]);
                if (s == null) { d[i] = Status.SensorNotActive; continue; }
                float v = BitConverter.ToSingle(c.Data, 4 * i);
                double corrected = s.Raw + s.RecalBias;
                switch (c.Cmd3)
                {
                    case 0: s.Offset = -corrected; s.Tare = 0; break;                   // zero
                    case 1: s.Offset = s.FromUnit(v) - corrected; break;               // offset to value
                    case 2: s.Offset = s.DeltaFromUnit(v); break;                       // offset by value
                    case 3: s.Tare = corrected + s.Offset - s.FromUnit(v); break;      // tare to value
                    case 4: s.Tare = s.DeltaFromUnit(v); break;                         // tare by value
                }
            }
            return Result.Ok(d);
        }

        static Result Clock(Module m, Frame c)
        {
            if (c.Cmd2 == 0x80)
            {
                if (c.Data.Length < 7) return Result.Fail(Status.Cmd3Invalid);
                try
                {
                    var t = new DateTime(BitConverter.ToUInt16(c.Data, 0), c.Data[2], c.Data[3], c.Data[4], c.Data[5], c.Data[6]);
                    m.ClockOffset = t - DateTime.Now;
                }
                catch (ArgumentException) { return Result.Fail(Status.Cmd3Invalid); }
            }
            else if (c.Cmd2 != 0) return Result.Fail(Status.Cmd2Invalid);
            var now = DateTime.Now + m.ClockOffset;
            var d = new byte[10];
            Buffer.BlockCopy(BitConverter.GetBytes((ushort)now.Year), 0, d, 2, 2);
            d[4] = (byte)now.Month; d[5] = (byte)now.Day; d[6] = (byte)now.Hour; d[7] = (byte)now.Minute; d[8] = (byte)now.Second;
            return Result.Ok(d);
        }

        static Result Filter(Module m, Frame c)
        {
            int op = c.Cmd2 & 0x0F;
            var chans = Channels(c.Cmd2).ToList();
            if (op > 1) return Result.Fail(Status.Cmd2Invalid);
            if (op == 1)
            {
                if (c.Data.Length < 6 * chans.Count) return Result.Fail(Status.Cmd3Invalid);
                for (int i = 0; i < chans.Count; i++)
                {
                    float t = BitConverter.ToSingle(c.Data, 6 * i + 2);
                    if (c.Data[6 * i] > 1 || c.Data[6 * i + 1] > 1 || !(t >= 0 && t <= 1000)) return Result.Fail(Status.Cmd3Invalid);
                }
            }
            var d = new byte[8 * chans.Count];
            for (int i = 0; i < chans.Count; i++)
            {
                var s = m.Sensor(chans[i]);
                if (s == null) { d[8 * i] = Status.SensorNotActive; continue; }
                if (op == 1)
                {
                    s.FilterState = c.Data[6 * i]; s.FilterType = c.Data[6 * i + 1]; s.FilterTime = BitConverter.ToSingle(c.Data, 6 * i + 2);
                }
                d[8 * i + 2] = s.FilterState; d[8 * i + 3] = s.FilterType; Put(d, 8 * i + 4, s.FilterTime);
            }
            return Result.Ok(d);
        }

        static Result Comm(Module m, Frame c)
        {
            bool set = (c.Cmd2 & 0x80) != 0;
            int what = c.Cmd2 & 0x7F;
            if (what != 0 && what != 1 && what != 2 && what != 0x0F) return Result.Fail(Status.Cmd2Invalid);
            if (set)
            {
                if (c.Data.Length < 1) return Result.Fail(Status.Cmd3Invalid);
                byte v = c.Data[0];
                switch (what)
                {
                    case 0: if (v < 1 || v > 239) return Result.Fail(Status.Cmd3Invalid); m.Net = v; break;
                    case 1: if (v < 16 || v > 112) return Result.Fail(Status.Cmd3Invalid); m.Fixed = v; break;
                    case 2: if (v != 0 && (v < 4 || v > 8)) return Result.Fail(Status.Cmd3Invalid); m.Baud = v; break;
                    default: m.Offline = v; break;
                }
            }
            byte value = what == 0 ? m.Net : what == 1 ? m.Fixed : what == 2 ? m.Baud : m.Offline;
            return Result.Ok(new byte[] { 0, 0, value });
        }

        static Result Address(Module m, Frame c)
        {
            if (c.Data.Length < 3) return Result.Fail(Status.Cmd3Invalid);
            byte net = c.Data[0], mod = c.Data[2];
            bool valid = net >= 1 && net <= 239 && mod >= 16 && mod <= 112;
            switch (c.Cmd2)
            {
                case 0: break;                                   // GET_FIXED
                case 32: m.UseTemp = false; break;               // GET_USE_FIXED
                case 64: break;                                  // GET_TEMP
                case 128:                                        // SET_FIXED
                case 160:                                        // SET_USE_FIXED
                    if (!valid) return Result.Fail(Status.Cmd3Invalid);
                    m.Net = net; m.Fixed = mod;
                    if (c.Cmd2 == 160) m.UseTemp = false;
                    break;
                case 192:                                        // SET_USE_TEMP
                    if (!valid || net != m.Net) return Result.Fail(Status.Cmd3Invalid);
                    m.Temp = mod; m.UseTemp = true;
                    break;
                default: return Result.Fail(Status.Cmd2Invalid);
            }
            byte shown = c.Cmd2 == 64 ? m.Temp : m.Fixed;
            return Result.Ok(new byte[] { 0, (byte)(m.UseTemp ? 1 : 0), m.Net, 240, shown, 0 });
        }

        static Result Setup(Module m, Frame c)
        {
            if (c.Cmd2 > 1) return Result.Fail(Status.Cmd2Invalid);
            if (c.Data.Length < 3 || c.Data[0] != m.Class || c.Data[1] != m.Type) return Result.Fail(Status.Cmd3Invalid);
            m.SetupAction = c.Data[2];
            return Result.Ok(new byte[] { 0, 0, m.Class, m.Type, m.SetupAction });
        }

        static Result EE(Module m, Frame c)
        {
            bool write = (c.Cmd2 & 0x80) != 0;
            int location = (c.Cmd2 & 0x7F) - 8;
            if (location < 0 || location > 7 || c.Data.Length < 6) return Result.Fail(Status.Cmd3Invalid);
            byte length = c.Data[0];
            int address = BitConverter.ToInt32(c.Data, 2);
            if (length > 128 || write && c.Data.Length < 6 + length) return Result.Fail(Status.Cmd3Invalid);
            var head = new byte[8];
            head[2] = length;
            Buffer.BlockCopy(c.Data, 2, head, 4, 4);
            if (m.EE(location) == null) { head[0] = Status.MemoryLocationInvalid; return Result.Ok(head); }
            if (write)
            {
                var bytes = new byte[length];
                Buffer.BlockCopy(c.Data, 6, bytes, 0, length);
                m.WriteEE(location, address, bytes);
                return Result.Ok(head);
            }
            return Result.Ok(head.Concat(m.ReadEE(location, address, length)).ToArray());
        }
    }
}
