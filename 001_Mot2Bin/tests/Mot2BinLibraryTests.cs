/*
 * Tests the Mot2Bin library by writing S-record files to a temporary path and checking what
 * Analyze, Read and GetBottomAddrInUserApp make of them. Record builds each data line, WriteMot
 * frames the lines with a fixed S0 header and S9 end record, and Dispose deletes the file after
 * each test.
 */
using System;
using System.IO;
using System.Linq;
using Mot2Bin;
using Xunit;

namespace Mot2Bin.Tests
{
    public class Mot2BinLibraryTests : IDisposable
    {
        private readonly string path = Path.GetTempFileName();

        public void Dispose()
        {
            File.Delete(path);
        }

        /// <summary>An S1/S2/S3 line with its count and checksum worked out.</summary>
        private static string Record(char type, uint addr, params byte[] data)
        {
            // The address takes 2, 3 or 4 bytes for S1, S2 or S3.
            int addrSize = type - '0' + 1;
            byte[] bytes = new byte[1 + addrSize + data.Length];
            // The count covers the address, the data and the checksum byte, but not itself.
            bytes[0] = (byte)(addrSize + data.Length + 1);
            for (int i = 0; i < addrSize; i++)
            {
                bytes[1 + i] = (byte)(addr >> (8 * (addrSize - 1 - i)));
            }
            data.CopyTo(bytes, 1 + addrSize);
            // The checksum is the ones' complement of the byte sum. For example, Record('1',
            // 0x1000, 0x11) sums 04+10+00+11 = 0x25 and gives "S104100011DA".
            byte sum = (byte)~bytes.Aggregate(0, (s, b) => s + b);
            return "S" + type + BitConverter.ToString(bytes).Replace("-", "") + sum.ToString("X2");
        }

        private void WriteMot(params string[] lines)
        {
            File.WriteAllLines(path, new[] { "S00600004844521B" }.Concat(lines).Concat(new[] { "S9030000FC" }));
        }

        [Fact]
        public void AnalyzeReadsS1S2S3RecordsIntoAnImage()
        {
            WriteMot(Record('1', 0x1001, 0x11, 0x22),
                     Record('2', 0x1004, 0x33),
                     Record('3', 0x1008, 0x44, 0x55));
            var library = new Mot2BinLibrary();

            library.Analyze(path, 0x1000, 0x1FFF);

            Assert.Equal(0x1000UL, library.GetDataTopAddress());
            Assert.Equal(0x9UL, library.GetDataLength());
            // A read of 16 bytes goes past the data. Gaps between records and the bytes after the
            // last one all read as 0xFF.
            byte[] image = library.Read(16);
            Assert.Equal(new byte[] { 0xFF, 0x11, 0x22, 0xFF, 0x33, 0xFF, 0xFF, 0xFF,
                                      0x44, 0x55, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF }, image);
            Assert.True(library.EndOfData());
            // ReadRewind starts reading again from the top, so the same image comes back.
            library.ReadRewind();
            Assert.False(library.EndOfData());
            Assert.Equal(image, library.Read(16));
        }

        [Fact]
        public void AnalyzeWithBreakStopsAtTheFirstRecordPastTheRangeAndPadsTheLength()
        {
            WriteMot(Record('3', 0x0000FF00, 0x99),
                     Record('3', 0xFFE00000, 0x01, 0x02, 0x03, 0x04),
                     Record('3', 0xFFE00100, 0x05, 0x06),
                     Record('3', 0xFFF00010, 0x07),
                     Record('3', 0xFFE00200, 0x08));
            var library = new Mot2BinLibrary();

            // The break flag ends the analysis at the 0xFFF00010 record, which lies past the
            // bottom, so the record at 0xFFE00200 never reaches the image. The 0xFF00 record below
            // the range is passed over without an error.
            library.Analyze(path, 0xFFE00000, 0xFFF00000, true);

            Assert.Equal(0xFFE00000UL, library.GetDataTopAddress());
            Assert.Equal(0x101UL, library.GetDataLength());
            // Asked with true, the length is padded, here to 0x200.
            Assert.Equal(0x200UL, library.GetDataLength(true));
            byte[] image = library.Read(0x300);
            Assert.Equal(new byte[] { 1, 2, 3, 4 }, image.Take(4));
            Assert.Equal(new byte[] { 5, 6 }, image.Skip(0x100).Take(2));
            Assert.All(image.Skip(0x102), b => Assert.Equal(0xFF, b));
        }

        [Fact]
        public void GetBottomAddrInUserAppGivesTheEndOfTheLastRecordOfTheFirstRunInRange()
        {
            WriteMot(Record('2', 0x0F0000, 0x01),
                     Record('2', 0x100000, new byte[16]),
                     Record('2', 0x100010, new byte[16]),
                     Record('2', 0x200000, 0x02),
                     Record('2', 0x100100, 0x03));

            // The 0x200000 record falls outside the range and ends the first run, so the later
            // 0x100100 record is not counted. The run ends at 0x100010 + 16 = 0x100020.
            Assert.Equal(0x100020UL, new Mot2BinLibrary().GetBottomAddrInUserApp(path, 0x100000, 0x1FFFFF));

            // A last record of 4 bytes, with the run going on to the end of the file.
            WriteMot(Record('2', 0x100000, new byte[16]),
                     Record('2', 0x100010, 1, 2, 3, 4));

            Assert.Equal(0x100014UL, new Mot2BinLibrary().GetBottomAddrInUserApp(path, 0x100000, 0x1FFFFF));
        }

        [Theory]
        [InlineData("S1071000112233443F")]   // checksum off by one
        [InlineData("S10810001122334455")]   // count says one byte more than the line holds
        [InlineData("S1072000112233442E")]   // record outside the analyzed range
        public void AnalyzeRefusesABadRecord(string line)
        {
            WriteMot(line);

            // Assert.Throws matches the exact type, so this checks that a plain Exception is
            // thrown.
            var error = Assert.Throws<Exception>(() => new Mot2BinLibrary().Analyze(path, 0x1000, 0x1FFF));
            Assert.Equal("Invalid mot file", error.Message);
        }

        [Fact]
        public void AnalyzeRefusesTopAboveBottomAndAMissingFile()
        {
            WriteMot(Record('1', 0x1000, 0x11));

            Assert.Throws<ArgumentException>(() => new Mot2BinLibrary().Analyze(path, 0x2000, 0x1000));
            Assert.Throws<FileNotFoundException>(() => new Mot2BinLibrary().Analyze(path + ".missing", 0x1000, 0x1FFF));
        }
    }
}
