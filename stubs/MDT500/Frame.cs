// Stand-in (stubs/): MSP frame reading and writing for the MDT500 stand-in, written from the
// frame layout in shared/DESIGN.md. Header PRE1 PRE2 LEN SADD DADD CMD1 CMD2 CMD3 STAT CNTR CRCL
// CRCH, LEN data bytes, then 6 extended-address bytes (source N,B,M, destination N,B,M) when PRE2
// is extended. CRC-16 0x1021, MSB first, seed 0, over bytes 0-9, the data and the extended bytes.
using System;
using System.IO;

namespace Mdt500StandIn
{
    sealed class Frame
    {
        public const byte Command = 0x80, Response = 0x40;
        public const byte Normal = 0x00, Extended = 0x01;
        public const int HeaderLength = 12, ExtLength = 6;

        public byte Pre1, Pre2, Sadd, Dadd, Cmd1, Cmd2, Cmd3, Stat, Cntr;
        public byte[] Data = new byte[0];
        public byte[] Ext = new byte[ExtLength];

        public bool IsExtended { get { return Pre2 == Extended; } }

        public static ushort Crc(ushort seed, byte[] data, int offset, int count)
        {
            int v = seed;
            for (int i = offset; i < offset + count; i++)
            {
                v ^= data[i] << 8;
                for (int b = 0; b < 8; b++)
                    v = (v & 0x8000) != 0 ? ((v << 1) ^ 0x1021) & 0xFFFF : (v << 1) & 0xFFFF;
            }
            return (ushort)v;
        }

        public byte[] ToBytes(bool corruptCrc)
        {
            int ext = IsExtended ? ExtLength : 0;
            var raw = new byte[HeaderLength + Data.Length + ext];
            raw[0] = Pre1; raw[1] = Pre2; raw[2] = (byte)Data.Length; raw[3] = Sadd; raw[4] = Dadd;
            raw[5] = Cmd1; raw[6] = Cmd2; raw[7] = Cmd3; raw[8] = Stat; raw[9] = Cntr;
            Buffer.BlockCopy(Data, 0, raw, HeaderLength, Data.Length);
            if (ext > 0) Buffer.BlockCopy(Ext, 0, raw, HeaderLength + Data.Length, ext);
            ushort crc = Crc(Crc(0, raw, 0, 10), raw, HeaderLength, raw.Length - HeaderLength);
            if (corruptCrc) crc ^= 0x5A5A;
            raw[10] = (byte)(crc & 0xFF); raw[11] = (byte)(crc >> 8);
            return raw;
        }

        /// <summary>Reads command frames from the device end of the cable; bytes that do not start a
        /// well-formed command with a good CRC are skipped one at a time, as a line receiver would.</summary>
        public sealed class Reader
        {
            readonly Stream _in;
            readonly byte[] _buf = new byte[4096];
            int _count;

            public Reader(Stream input) { _in = input; }

            public Frame Next()
            {
                while (true)
                {
                    int start = 0;
                    while (start < _count && _buf[start] != Command) start++;
                    Drop(start);
                    if (_count >= HeaderLength)
                    {
                        int ext = _buf[1] == Extended ? ExtLength : _buf[1] == Normal ? 0 : -1;
                        if (ext < 0) { Drop(1); continue; }
                        int total = HeaderLength + _buf[2] + ext;
                        if (_count >= total)
                        {
                            ushort crc = Crc(Crc(0, _buf, 0, 10), _buf, HeaderLength, total - HeaderLength);
                            if (crc != (ushort)(_buf[10] | (_buf[11] << 8))) { Drop(1); continue; }
                            var f = new Frame
                            {
                                Pre1 = _buf[0], Pre2 = _buf[1], Sadd = _buf[3], Dadd = _buf[4], Cmd1 = _buf[5],
                                Cmd2 = _buf[6], Cmd3 = _buf[7], Stat = _buf[8], Cntr = _buf[9],
                                Data = new byte[_buf[2]]
                            };
                            Buffer.BlockCopy(_buf, HeaderLength, f.Data, 0, f.Data.Length);
                            if (ext > 0) Buffer.BlockCopy(_buf, HeaderLength + f.Data.Length, f.Ext, 0, ext);
                            Drop(total);
                            return f;
                        }
                    }
                    int n = _in.Read(_buf, _count, _buf.Length - _count);
                    if (n <= 0) return null;
                    _count += n;
                }
            }

            void Drop(int n)
            {
                if (n <= 0) return;
                Buffer.BlockCopy(_buf, n, _buf, 0, _count - n);
                _count -= n;
            }
        }
    }
}
