/*
 * Stands in for the DCF parser: it reports the DCF file type, accepts any read, and returns fixed
 * or pseudo-random device values. Each random value comes from a new Random seeded with the shared
 * static counter, which is incremented on each use. Successive calls therefore differ, while any
 * one seed always gives the same value. The tag getters use two seeds each, one for the length and
 * one for the characters.
 */
using System;
using System.Text;

using Welbetor.FM.FMHCSyncToolLib;

namespace Welbetor.FM.FMHCSyncTool.Component.FMHCSyncData
{
    /// <summary>
    /// mock of dcf data parser
    /// </summary>
    public class MockDCFDataParser : CManagedDCFDataParser
    {
        /// <summary>
        /// シミュレータJOB番号用の数値
        /// </summary>
        static private int m_seed = Environment.TickCount;

        public MockDCFDataParser()
            : base()
        {
        }

        /// <summary>
        /// Get file type
        /// </summary>
        /// <returns>file type</returns>
        override public int GetFileType()
        {
            // Reporting DCF lets the DTM item's Read(IFMHCSyncData) accept an item whose parser is
            // this mock.
            return SyncFileType.DCF;
        }

        /// <summary>
        /// Read DCF file
        /// </summary>
        /// <param name="_filename">DCF file name</param>
        /// <returns>success code</returns>
        override public int Read(string _filename)
        {
            // Ignores the file name and reports success without reading anything.
            return ErrorCode.SuccessToReadFile;
        }

        /// <summary>
        /// GetFileVersion
        /// </summary>
        /// <returns></returns>
        public int GetFileVersion()
        {
            return 1;
        }

        /// <summary>
        /// GetFileSize
        /// </summary>
        /// <returns></returns>
        public long GetFileSize()
        {
            // Random.Next excludes its upper bound, so the size is 10 to 999.
            Random ansGene = new Random(m_seed++);
            return ansGene.Next(10, 1000);
        }

        /// <summary>
        /// GetProtocolType
        /// </summary>
        /// <returns></returns>
        public string GetProtocolType()
        {
            return "HART";
        }

        /// <summary>
        /// GetManufactureID
        /// </summary>
        /// <returns></returns>
        public int GetManufactureID()
        {
            return 55;
        }

        /// <summary>
        /// GetDeviceType
        /// </summary>
        /// <returns></returns>
        public int GetDeviceType()
        {
            return 81;
        }

        /// <summary>
        /// GetDeviceRevision
        /// </summary>
        /// <returns></returns>
        public int GetDeviceRevision()
        {
            Random ansGene = new Random(m_seed++);
            // The upper bound is exclusive, so the revision is always 1 or 2.
            return ansGene.Next(1, 3);
        }

        /// <summary>
        /// GetDeviceID
        /// </summary>
        /// <returns></returns>
        public long GetDeviceID()
        {
            Random ansGene = new Random(m_seed++);
            // Gives 1 to 16777214; the bound is exclusive.
            return ansGene.Next(1, 16777215);
        }

        /// <summary>
        /// GetDeviceTag
        /// </summary>
        /// <returns></returns>
        public string GetDeviceTag()
        {
            // The length is 1 to 7 characters, and the characters are drawn with the next seed.
            Random ansGene = new Random(m_seed++);
            return GeneratePass(ansGene.Next(1, 8), m_seed++);
        }

        /// <summary>
        /// GetDeviceLongTag
        /// </summary>
        /// <returns></returns>
        public string GetDeviceLongTag()
        {
            Random ansGene = new Random(m_seed++);
            return GeneratePass(ansGene.Next(1, 8), m_seed++);
        }

        /// <summary>
        /// GetAddress
        /// </summary>
        /// <returns></returns>
        public int GetAddress()
        {
            // Gives an address from 0 to 15.
            Random ansGene = new Random(m_seed++);
            return ansGene.Next(0, 16);
        }

        /// <summary>
        /// GetTime
        /// </summary>
        /// <returns></returns>
        public long GetTime()
        {
            // The ticks of a generated moment, so the same seed gives the same time.
            DateTime datetime = GenerateDate(m_seed++);
            return datetime.Ticks;
        }

        /// <summary>
        /// GetAttribute
        /// </summary>
        /// <returns></returns>
        public int GetAttribute()
        {
            Random ansGene = new Random(m_seed++);
            // Gives 0 or 1.
            return ansGene.Next(0, 2);
        }

        /// <summary>
        /// 使用可能な文字列
        /// </summary>
        private const string availabelStr = "0123456789abcdefghijklmnopqrstuvwxyz";

        /// <summary>
        /// 指定文字にあったランダムな文字列を作る。
        /// </summary>
        /// <param name="_len">文字数</param>
        /// <param name="_seed">乱数種</param>
        /// <returns>ランダムな文字列</returns>
        private string GeneratePass(int _len, int _seed)
        {
            // Each character is picked independently from the 36 allowed characters using
            // Next(36), which gives an index from 0 to 35. A length of zero gives an empty string.
            StringBuilder sb = new StringBuilder(_len);
            Random rnd = new Random(_seed);
            for (int i = 0; i < _len; i++)
            {
                int idx = rnd.Next(availabelStr.Length);
                char chr = availabelStr[idx];
                sb.Append(chr);
            }
            return sb.ToString();
        }

        /// <summary>
        /// ランダムな日付を得る
        /// </summary>
        /// <param name="_seed">シード</param>
        /// <returns>その日時</returns>
        private DateTime GenerateDate(int _seed)
        {
            // From the fixed start, adds up to 29 years, 11 months, 29 days, 23 hours, 59 minutes
            // and 59 seconds, drawn in sequence from one Random, so the same seed always gives the
            // same moment.
            DateTime theTime = new DateTime(1995, 1, 1, 0, 0, 0);
            Random rnd = new Random(_seed);
            DateTime newTime = theTime.AddYears(rnd.Next(30));
            newTime = newTime.AddMonths(rnd.Next(12));
            newTime = newTime.AddDays(rnd.Next(30));
            newTime = newTime.AddHours(rnd.Next(24));
            newTime = newTime.AddMinutes(rnd.Next(60));
            newTime = newTime.AddSeconds(rnd.Next(60));
            return newTime;
        }
    }
}
