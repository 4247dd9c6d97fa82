// Stand-in for the NModbus-style Modbus library used by VELLENO's real-time graph: a small
// working Modbus TCP master (function codes 03 and 16) over a connected TcpClient.
using System;
using System.IO;
using System.Net.Sockets;

namespace Modbus.IO
{
    public class ModbusTransport
    {
        private readonly TcpClient _client;
        internal ModbusTransport(TcpClient client) { _client = client; }

        public int Retries { get; set; } = 3;

        public int ReadTimeout
        {
            get { return _client.ReceiveTimeout; }
            set { _client.ReceiveTimeout = value; }
        }

        private ushort _transactionId;

        /// <summary>Sends one request PDU under an MBAP header and returns the response PDU.</summary>
        internal byte[] Request(byte unitId, byte[] pdu)
        {
            for (int attempt = 0; ; attempt++)
            {
                try { return Exchange(unitId, pdu); }
                catch (IOException) when (attempt < Retries) { }
            }
        }

        private byte[] Exchange(byte unitId, byte[] pdu)
        {
            NetworkStream stream = _client.GetStream();
            ushort id = ++_transactionId;
            byte[] frame = new byte[7 + pdu.Length];
            frame[0] = (byte)(id >> 8); frame[1] = (byte)id;
            frame[4] = (byte)((pdu.Length + 1) >> 8); frame[5] = (byte)(pdu.Length + 1);
            frame[6] = unitId;
            Array.Copy(pdu, 0, frame, 7, pdu.Length);
            stream.Write(frame, 0, frame.Length);

            byte[] header = ReadExactly(stream, 7);
            int length = (header[4] << 8) | header[5];
            byte[] response = ReadExactly(stream, length - 1);
            // A Modbus exception reply becomes an IOException here, so Request sends the same
            // request again up to Retries times; NModbus throws a SlaveException for such a reply
            // instead.
            if ((response[0] & 0x80) != 0)
                throw new IOException($"Modbus exception code {response[1]} for function {pdu[0]}");
            return response;
        }

        private static byte[] ReadExactly(Stream stream, int count)
        {
            byte[] buffer = new byte[count];
            int done = 0;
            while (done < count)
            {
                int n = stream.Read(buffer, done, count - done);
                if (n == 0) throw new IOException("Connection closed by the Modbus slave");
                done += n;
            }
            return buffer;
        }
    }
}

namespace Modbus.Device
{
    using Modbus.IO;

    public class ModbusIpMaster : IDisposable
    {
        private readonly TcpClient _client;
        public ModbusTransport Transport { get; }

        private ModbusIpMaster(TcpClient client)
        {
            _client = client;
            Transport = new ModbusTransport(client);
        }

        public static ModbusIpMaster CreateIp(TcpClient tcpClient) => new ModbusIpMaster(tcpClient);

        /// <summary>Function code 03.</summary>
        public ushort[] ReadHoldingRegisters(byte slaveAddress, ushort startAddress, ushort numberOfPoints)
        {
            // No check on numberOfPoints here: NModbus rejects counts outside 1 to 125 with an
            // ArgumentException before sending anything.
            byte[] pdu = { 3, (byte)(startAddress >> 8), (byte)startAddress, (byte)(numberOfPoints >> 8), (byte)numberOfPoints };
            byte[] response = Transport.Request(slaveAddress, pdu);
            ushort[] regs = new ushort[response[1] / 2];
            for (int i = 0; i < regs.Length; i++)
                regs[i] = (ushort)((response[2 + 2 * i] << 8) | response[3 + 2 * i]);
            return regs;
        }

        /// <summary>Function code 16.</summary>
        public void WriteMultipleRegisters(byte slaveAddress, ushort startAddress, ushort[] data)
        {
            byte[] pdu = new byte[6 + 2 * data.Length];
            pdu[0] = 16;
            pdu[1] = (byte)(startAddress >> 8); pdu[2] = (byte)startAddress;
            pdu[3] = (byte)(data.Length >> 8); pdu[4] = (byte)data.Length;
            pdu[5] = (byte)(2 * data.Length);
            for (int i = 0; i < data.Length; i++)
            {
                pdu[6 + 2 * i] = (byte)(data[i] >> 8);
                pdu[7 + 2 * i] = (byte)data[i];
            }
            Transport.Request(slaveAddress, pdu);
        }

        /// <summary>
        /// Dispose does nothing here, so the TcpClient given to CreateIp stays open; in NModbus,
        /// disposing the master also disposes its transport.
        /// </summary>
        public void Dispose() { }
    }
}

namespace Modbus.Utility
{
    public static class ModbusUtility
    {
        public static uint GetUInt32(ushort highOrderValue, ushort lowOrderValue)
            => ((uint)highOrderValue << 16) | lowOrderValue;

        public static float GetSingle(ushort highOrderValue, ushort lowOrderValue)
            => BitConverter.ToSingle(BitConverter.GetBytes(GetUInt32(highOrderValue, lowOrderValue)), 0);
    }
}
