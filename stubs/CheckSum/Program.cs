// Replacement for CheckSum.exe, an outside tool that the updater starts from its own folder when a
// firmware file is chosen:  CheckSum "<mot file>" <size in hex> "<output file>"
// It builds the image of the given size that ends at address 0xFFFFFFFF (400000: the 4 MB flash
// user area 0xFFC00000-0xFFFFFFFF) from the file's S1/S2/S3 records, bytes that no record writes
// being 0xFF, and writes three lines: the file, the size, and '$' with the image's 16-bit sum as
// four upper-case hex digits.
using System;
using System.IO;

namespace CheckSum
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 3)
            {
                Console.Error.WriteLine("usage: CheckSum <mot file> <size in hex> <output file>");
                return 1;
            }
            UInt64 size = Convert.ToUInt64(args[1], 16);
            UInt64 top = 0x100000000UL - size;

            var image = new Mot2Bin.Mot2BinLibrary();
            image.Analyze(args[0], top, 0xFFFFFFFFUL);
            // Read pads past the last data byte with 0xFF, and every byte below the first data
            // byte is 0xFF too, so the sum of this read is the sum of the whole image.
            UInt64 sum = 0;
            foreach (byte b in image.Read((int)size))
            {
                sum += b;
            }
            File.WriteAllLines(args[2], new[] { args[0], args[1], "$" + (sum & 0xFFFF).ToString("X4") });
            return 0;
        }
    }
}
