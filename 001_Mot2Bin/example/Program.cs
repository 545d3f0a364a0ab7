using System;
using System.IO;

namespace Mot2BinExample
{
    /// <summary>
    /// Turns the part of a .mot file between two addresses into a .bin image.
    /// Usage: Mot2BinExample file.mot top bottom file.bin   (addresses in hex)
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 4)
            {
                Console.Error.WriteLine("usage: Mot2BinExample file.mot top bottom file.bin   (addresses in hex)");
                return 1;
            }
            UInt64 top = Convert.ToUInt64(args[1], 16);
            UInt64 bottom = Convert.ToUInt64(args[2], 16);

            var library = new Mot2Bin.Mot2BinLibrary();
            library.Analyze(args[0], top, bottom);
            using (FileStream bin = File.Create(args[3]))
            {
                while (!library.EndOfData())
                {
                    byte[] chunk = library.Read(256);
                    bin.Write(chunk, 0, chunk.Length);
                }
            }
            Console.WriteLine("Data top address : {0:X8}", library.GetDataTopAddress());
            Console.WriteLine("Data length      : {0:X}", library.GetDataLength());
            Console.WriteLine("Bottom in range  : {0:X8}", library.GetBottomAddrInUserApp(args[0], top, bottom));
            return 0;
        }
    }
}
