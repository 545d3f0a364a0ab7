// Stand-in for the SDM-3R instrument, a device that can't be plugged in here. It shows up as an
// FTDI USB serial port: a pseudo-terminal linked at the port path, registered under the registry
// key that the FTDI driver writes, and answers the updater's frame protocol with a 4 MB flash
// (0xFFC00000-0xFFFFFFFF) that is kept in a file, as flash keeps its contents.
//   mono SDM3R.exe <flash file> <serial no.> <P No.> [port path, default /dev/ttyUSB0]
// SDM3R_REFUSE="<request start> <times>", as "EL,W,2005 3", has it refuse the first <times> requests
// that start so, command and data, as a flash page that won't take its data or a locked area would.
// Ending its standard input (Enter, end of file) or Ctrl+C unplugs it: the link and the key go.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Microsoft.Win32;
using Mono.Unix;
using Mono.Unix.Native;

namespace SDM3R
{
    public static class Program
    {
        private const char STX = '\x02', ETX = '\x03', EOT = '\x04', ACK = '\x06', NAK = '\x15';
        private const uint FlashTop = 0xFFC00000;
        private const int FlashSize = 0x400000;
        private const int PageSize = 256;

        private static readonly byte[] flash = new byte[FlashSize];
        private static string flashPath, serialNo, pNo, portPath, deviceKey, refused;
        private static int refusals;

        [DllImport("libc", SetLastError = true)] private static extern int posix_openpt(int flags);
        [DllImport("libc", SetLastError = true)] private static extern int grantpt(int fd);
        [DllImport("libc", SetLastError = true)] private static extern int unlockpt(int fd);
        [DllImport("libc")] private static extern IntPtr ptsname(int fd);
        [DllImport("libc")] private static extern void cfmakeraw(byte[] termios);
        [DllImport("libc", SetLastError = true)] private static extern int tcgetattr(int fd, byte[] termios);
        [DllImport("libc", SetLastError = true)] private static extern int tcsetattr(int fd, int action, byte[] termios);

        public static int Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: SDM3R <flash file> <serial no.> <P No.> [port path]");
                return 1;
            }
            flashPath = args[0];
            serialNo = args[1];
            pNo = args[2];
            portPath = args.Length > 3 ? args[3] : "/dev/ttyUSB0";
            string[] refuse = (Environment.GetEnvironmentVariable("SDM3R_REFUSE") ?? "").Split(' ');
            if (refuse.Length == 2)
            {
                refused = refuse[0];
                refusals = int.Parse(refuse[1]);
            }
            deviceKey = @"SYSTEM\CurrentControlSet\Enum\FTDIBUS\VID_0403+PID_6001+" + serialNo.ToUpperInvariant() + "A";

            if (File.Exists(flashPath))
            {
                File.ReadAllBytes(flashPath).CopyTo(flash, 0);
            }
            else
            {
                Fill(0, FlashSize, 0xFF);
            }

            // The master is read and written here; the slave stays open too, or the master reads
            // EIO each time the updater closes the port.
            int master = posix_openpt(NativeConvert.FromOpenFlags(OpenFlags.O_RDWR | OpenFlags.O_NOCTTY));
            if (master < 0 || grantpt(master) != 0 || unlockpt(master) != 0)
            {
                throw new IOException("no pseudo-terminal: " + Marshal.GetLastWin32Error());
            }
            string slavePath = Marshal.PtrToStringAnsi(ptsname(master));
            int slave = Syscall.open(slavePath, OpenFlags.O_RDWR | OpenFlags.O_NOCTTY);
            byte[] termios = new byte[256];
            if (slave < 0 || tcgetattr(slave, termios) != 0)
            {
                throw new IOException("can't open " + slavePath);
            }
            cfmakeraw(termios);
            tcsetattr(slave, 0, termios);
            // A link left by a stand-in that was killed is taken over; a real device node is not.
            var leftLink = new UnixSymbolicLinkInfo(portPath);
            if (leftLink.Exists && leftLink.IsSymbolicLink)
            {
                leftLink.Delete();
            }
            if (Syscall.symlink(slavePath, portPath) != 0)
            {
                Console.Error.WriteLine("can't link {0}: {1}", portPath, Stdlib.GetLastError());
                return 1;
            }
            using (RegistryKey parameters = Registry.LocalMachine.CreateSubKey(deviceKey + @"\0000\Device Parameters"))
            {
                parameters.SetValue("PortName", portPath);
            }
            Console.CancelKeyPress += (sender, e) => { Unplug(); Environment.Exit(0); };

            var line = new Thread(() => Serve(new UnixStream(master, true))) { IsBackground = true };
            line.Start();
            Console.WriteLine("SDM-3R on {0} ({1}), serial {2}, P No. {3}. Enter unplugs it.", portPath, slavePath, serialNo, pNo);
            Console.ReadLine();
            Unplug();
            return 0;
        }

        private static void Unplug()
        {
            Syscall.unlink(portPath);
            Registry.LocalMachine.DeleteSubKeyTree(deviceKey, false);
            Console.WriteLine("SDM-3R unplugged.");
        }

        /// <summary>Answers each request frame, which ends with EOT, as it arrives.</summary>
        private static void Serve(UnixStream line)
        {
            var request = new StringBuilder();
            byte[] buffer = new byte[4096];
            int count;
            while ((count = line.Read(buffer, 0, buffer.Length)) > 0)
            {
                for (int i = 0; i < count; i++)
                {
                    request.Append((char)buffer[i]);
                    if (buffer[i] == EOT)
                    {
                        byte[] reply = Encoding.ASCII.GetBytes(Answer(request.ToString()));
                        line.Write(reply, 0, reply.Length);
                        request.Clear();
                    }
                }
            }
        }

        /// <summary>
        /// Request and reply: STX, 4-character address, 5-character command, data, ETX, two hex
        /// digits of sum over STX..ETX, EOT. The reply echoes the address and the command.
        /// </summary>
        private static string Answer(string request)
        {
            int etx = request.IndexOf(ETX);
            string command = "", data = "", reply;
            if (request.Length >= 10 && request[0] == STX)
            {
                command = request.Substring(5, 5);
                data = etx > 10 ? request.Substring(10, etx - 10) : "";
            }
            try
            {
                if (etx < 10 || request.Length != etx + 4
                    || request.Substring(etx + 1, 2) != Sum(request.Substring(0, etx + 1)))
                {
                    throw new FormatException("bad frame");
                }
                if (refusals > 0 && (command + data).StartsWith(refused))
                {
                    refusals--;
                    throw new IOException("refused as told");
                }
                reply = Execute(command, data);
            }
            catch (Exception e)
            {
                Console.WriteLine("refused {0}{1}: {2}", command, data.Length > 20 ? data.Substring(0, 20) + "..." : data, e.Message);
                reply = Refusal(command, data);
            }
            string frame = STX + (request.Length >= 5 ? request.Substring(1, 4) : "0000") + command + reply + ETX;
            return frame + Sum(frame) + EOT;
        }

        /// <summary>Two's complement of the byte sum, as two upper-case hex digits.</summary>
        private static string Sum(string frame)
        {
            int sum = 0;
            foreach (char c in frame)
            {
                sum += c;
            }
            return ((0x100 - (sum & 0xFF)) & 0xFF).ToString("X2");
        }

        private static string Execute(string command, string data)
        {
            switch (command)
            {
                case "RC,R,": return "SDM-3R,";
                case "IN,R,": return serialNo;
                case "VP,R,": return pNo;
                case "VS,R,": return FlashSum().ToString("X4");
                case "PC,E,":
                case "PC,S,": return ACK.ToString();
                case "EN,S,":
                    if (data.Split(',').Length != 3)
                    {
                        throw new FormatException("EN,S takes type,page,size");
                    }
                    return data + ACK;
                case "EL,C,":
                    EraseBlock(Convert.ToInt32(data.Split(',')[0], 16));
                    return data + ACK;
                case "EL,W,":
                    if (data.Length != 5 + PageSize * 2)
                    {
                        throw new FormatException("EL,W takes a page number and 256 bytes");
                    }
                    int written = Page(data);
                    for (int i = 0; i < PageSize; i++)
                    {
                        flash[written + i] = Convert.ToByte(data.Substring(5 + i * 2, 2), 16);
                    }
                    return data.Substring(0, 5) + ACK;
                case "EL,R,":
                    int read = Page(data + ",");
                    return data + "," + BitConverter.ToString(flash, read, PageSize).Replace("-", "");
                case "EN,E,":
                    File.WriteAllBytes(flashPath, flash);
                    Console.WriteLine("Update ended; flash saved, sum {0:X4}.", FlashSum());
                    return data + ACK;
            }
            throw new FormatException("unknown command");
        }

        /// <summary>The NAK form of the reply, shaped as the updater checks it for each command.</summary>
        private static string Refusal(string command, string data)
        {
            switch (command)
            {
                case "EL,W,":
                case "EL,R,": return (data.Length > 4 ? data.Substring(0, 4) : data) + "," + NAK;
                case "EN,S,":
                case "EL,C,":
                case "EN,E,": return data + NAK;
                default: return NAK.ToString();
            }
        }

        /// <summary>Flash offset of page "pppp," (256-byte pages counted from 0xFFC00000).</summary>
        private static int Page(string data)
        {
            int page = Convert.ToInt32(data.Substring(0, 4), 16);
            if (data[4] != ',' || page >= FlashSize / PageSize)
            {
                throw new FormatException("bad page");
            }
            return page * PageSize;
        }

        /// <summary>
        /// Blocks 0-7 are 8 KB from 0xFFFFE000 down, blocks 8-133 are 32 KB from 0xFFFE8000 down
        /// to 0xFFC00000.
        /// </summary>
        private static void EraseBlock(int block)
        {
            if (block < 0 || block > 133)
            {
                throw new FormatException("bad block");
            }
            uint address = block < 8 ? 0xFFFFE000 - (uint)block * 0x2000 : 0xFFFE8000 - (uint)(block - 8) * 0x8000;
            Fill((int)(address - FlashTop), block < 8 ? 0x2000 : 0x8000, 0xFF);
        }

        private static void Fill(int offset, int length, byte value)
        {
            for (int i = offset; i < offset + length; i++)
            {
                flash[i] = value;
            }
        }

        /// <summary>16-bit sum of the whole flash, as the CheckSum tool works it out for a file.</summary>
        private static int FlashSum()
        {
            int sum = 0;
            foreach (byte b in flash)
            {
                sum += b;
            }
            return sum & 0xFFFF;
        }
    }
}
