// Stand-in for the PrineRex meter's "Transfer App", the serial device that 001's Form1 (AdvancedSenseTransferPC)
// talks to at 115200 8N1. It runs on one end of a pseudo-terminal pair made with socat and answers Form1's frames
// (SOH, command, 5 bytes, XOR checksum, EOT) with the files of a local folder, which stands for the meter's GarreLio folder:
//   ping 0x99      -> STX 0x99 ETX
//   directory 0xD0 -> files.json (every file of the folder, numbered from 1) in 254-byte blocks
//   get file 0xE0  -> the numbered file in 254-byte blocks
//   shutdown 0x69  -> the stand-in ends
// A block reply is STX, file number (2 bytes), size (3), block number (3), byte count, 254 data bytes, XOR checksum, ETX.
// Usage: MeterStandIn <folder> <pty> [<app pty>]; with <app pty>, that end is saved as Form1's port setting.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Text;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;

namespace MeterStandIn
{
    public static class Program
    {
        const byte SOH = 0x01, STX = 0x02, ETX = 0x03, EOT = 0x04;
        const byte CMD_DIRECTORY = 0xD0, CMD_GETFILE = 0xE0, CMD_PING = 0x99, CMD_SHUTDOWN = 0x69;
        const int BLOCKSIZE = 254;

        static string _folder;
        static List<string> _files = new List<string>();

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: MeterStandIn <folder> <pty> [<app pty>]");
                return 1;
            }
            _folder = Path.GetFullPath(args[0]);
            if (args.Length > 2)
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\AdvancedSenseTransfer"))
                {
                    key.SetValue("SELPORT", args[2]);
                }
            }

            SerialPort port = new SerialPort(args[1], 115200, Parity.None, 8, StopBits.One);
            port.Open();
            Console.WriteLine("Meter stand-in serving " + _folder + " on " + args[1]);

            byte[] frame = new byte[9];
            int got = 0;
            while (true)
            {
                int b = port.ReadByte();
                if (b < 0) return 0;    // the other end of the pair is gone
                if (got == 0 && b != SOH) continue;
                frame[got++] = (byte)b;
                if (got < frame.Length) continue;
                got = 0;

                byte chsum = 0;
                for (int i = 0; i < 7; i++) chsum ^= frame[i];
                if (frame[8] != EOT || frame[7] != chsum) continue;

                int filenum = (frame[2] << 8) | frame[3];
                int block = (frame[4] << 16) | (frame[5] << 8) | frame[6];
                switch (frame[1])
                {
                    case CMD_PING:
                        port.Write(new byte[] { STX, CMD_PING, ETX }, 0, 3);
                        break;
                    case CMD_DIRECTORY:
                        SendBlock(port, 0, Encoding.UTF8.GetBytes(FileList(block == 0)), block);
                        break;
                    case CMD_GETFILE:
                        if (filenum >= 1 && filenum <= _files.Count)
                        {
                            SendBlock(port, filenum, File.ReadAllBytes(_files[filenum - 1]), block);
                        }
                        break;
                    case CMD_SHUTDOWN:
                        port.Close();
                        return 0;
                }
            }
        }

        /// <summary>
        /// files.json as Form1's InitList reads it; the folder is read again when a listing starts (block 0).
        /// </summary>
        static string FileList(bool rescan)
        {
            if (rescan)
            {
                _files = new List<string>(Directory.GetFiles(_folder, "*", SearchOption.AllDirectories));
                _files.Sort(StringComparer.Ordinal);
            }
            JArray list = new JArray();
            for (int i = 0; i < _files.Count; i++)
            {
                FileInfo fi = new FileInfo(_files[i]);
                string rel = fi.FullName.Substring(_folder.TrimEnd('/').Length).TrimStart('/').Replace('/', '\\');
                list.Add(new JObject(
                    new JProperty("path", @"\GarreLio\" + rel),
                    new JProperty("num", i + 1),
                    new JProperty("size", "0x" + fi.Length.ToString("X")),
                    new JProperty("filetime", fi.LastWriteTime.ToString("s"))));
            }
            return new JObject(new JProperty("files", list)).ToString(Newtonsoft.Json.Formatting.None);
        }

        static void SendBlock(SerialPort port, int filenum, byte[] data, int block)
        {
            byte[] reply = new byte[BLOCKSIZE + 12];
            int offset = block * BLOCKSIZE;
            int count = Math.Max(0, Math.Min(BLOCKSIZE, data.Length - offset));
            reply[0] = STX;
            reply[1] = (byte)(filenum >> 8);
            reply[2] = (byte)filenum;
            reply[3] = (byte)(data.Length >> 16);
            reply[4] = (byte)(data.Length >> 8);
            reply[5] = (byte)data.Length;
            reply[6] = (byte)(block >> 16);
            reply[7] = (byte)(block >> 8);
            reply[8] = (byte)block;
            reply[9] = (byte)count;
            if (count > 0) Array.Copy(data, offset, reply, 10, count);
            byte chsum = 0;
            for (int i = 1; i < reply.Length - 2; i++) chsum ^= reply[i];
            reply[reply.Length - 2] = chsum;
            reply[reply.Length - 1] = ETX;
            port.Write(reply, 0, reply.Length);
        }
    }
}
