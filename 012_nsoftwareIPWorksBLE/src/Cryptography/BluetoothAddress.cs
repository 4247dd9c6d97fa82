/*
 * Holds a device address, a service Guid and a port, and converts them to and from a 30-byte
 * socket address buffer. Bytes 0–1 hold the family value 32, bytes 2–9 hold the address with 8–9
 * zero, bytes 10–25 hold the Guid, and bytes 26–29 hold the port with its least significant byte
 * first. ToSocketAddress puts that buffer into a SocketAddress by reflection, and Parse reads the
 * colon-separated text form.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text.RegularExpressions;

namespace nsoftware.IPWorksBLE.Cryptography {
    internal sealed class BluetoothAddress : CloneableBase {
        public SocketAddress ToSocketAddress() {
            SocketAddress socketAddress = new SocketAddress((AddressFamily)32, 30);
            // The field is private to the framework's SocketAddress, and the capacity of 30 given
            // above matches the buffer that replaces it. If the field is absent, the method fails
            // with code 508 rather than returning an unfilled address.
            FieldInfo buffer = socketAddress.GetType().GetField("m_Buffer", BindingFlags.Instance | BindingFlags.NonPublic);
            if (buffer == null)
                throw new BleException(508, "m_Buffer is null");
            buffer.SetValue(socketAddress, ToBytes());
            return socketAddress;
        }
        public byte[] ToBytes() {
            byte[] result = new byte[30];
            result[0] = 32;
            result[1] = 0;
            byte[] addressBytes = DataUtil.JY((long)address, 8);
            result[2] = addressBytes[7];
            result[3] = addressBytes[6];
            result[4] = addressBytes[5];
            result[5] = addressBytes[4];
            result[6] = addressBytes[3];
            result[7] = addressBytes[2];
            result[8] = 0;
            result[9] = 0;
            // ToByteArray yields 16 bytes, which fill indices 10 through 25 exactly.
            SystemHelper.CopyBytes(serviceUuid.ToByteArray(), 0, result, 10, 16);
            byte[] portBytes = DataUtil.hG((int)port);
            result[26] = portBytes[3];
            result[27] = portBytes[2];
            result[28] = portBytes[1];
            result[29] = portBytes[0];
            return result;
        }
        public override string ToString() {
            byte[] addressBytes = DataUtil.JY((long)address, 8);
            return string.Format("{0:X2}:{1:X2}:{2:X2}:{3:X2}:{4:X2}:{5:X2}", new object[]{
                addressBytes[2], addressBytes[3], addressBytes[4], addressBytes[5], addressBytes[6], addressBytes[7]
            });
        }
        public static BluetoothAddress Parse(string text) {
            if (string.IsNullOrEmpty(text)) return null;
            Match match = AddressPattern.Match(text);
            if (!match.Success) {
                throw new BleException(504, "The bluetooth address is invalid (00:00:00:00:00:00)");
            }
            BluetoothAddress result = new BluetoothAddress();
            // Group 1 repeats five times, so its Captures hold the first five octets in order and
            // group 2 holds the last one. Each value goes through DataUtil.r with 16 and is
            // shifted into place, with the first capture at bit 40 and the last at bit 0.
            result.address |= (UInt64)DataUtil.r(match.Groups[1].Captures[0].Value, 16) << 40;
            result.address |= (UInt64)DataUtil.r(match.Groups[1].Captures[1].Value, 16) << 32;
            result.address |= (UInt64)DataUtil.r(match.Groups[1].Captures[2].Value, 16) << 24;
            result.address |= (UInt64)DataUtil.r(match.Groups[1].Captures[3].Value, 16) << 16;
            result.address |= (UInt64)DataUtil.r(match.Groups[1].Captures[4].Value, 16) << 8;
            result.address |= (UInt64)DataUtil.r(match.Groups[2].Captures[0].Value, 16);
            return result;
        }
        public static BluetoothAddress FromBytes(byte[] bytes) {
            if (bytes == null || bytes.Length < 30) return null;
            BluetoothAddress result=new BluetoothAddress();
            result.address = 0;
            // This mirrors the order ToBytes writes: byte 7 becomes the highest octet and byte 2
            // the lowest.
            result.address |= (UInt64)bytes[7] << 40;
            result.address |= (UInt64)bytes[6] << 32;
            result.address |= (UInt64)bytes[5] << 24;
            result.address |= (UInt64)bytes[4] << 16;
            result.address |= (UInt64)bytes[3] << 8;
            result.address |= (UInt64)bytes[2];
            result.serviceUuid = new Guid(DataUtil.u(bytes, 10, 16));
            result.port = 0;
            // The port is read least significant byte first, so the bytes 01 00 00 00 at index 26
            // give port 1.
            result.port |= (UInt32)bytes[29] << 24;
            result.port |= (UInt32)bytes[28] << 16;
            result.port |= (UInt32)bytes[27] << 8;
            result.port |= (UInt32)bytes[26];
            return result;
        }
        public static BluetoothAddress Default = new BluetoothAddress();
        /// <summary>
        /// The pattern accepts six two-digit hex octets separated by colons, in either case, after
        /// an optional opening parenthesis. The lookahead requires a closing parenthesis or the end
        /// of the text after the last octet.
        /// </summary>
        private static Regex AddressPattern = new Regex("^\\(?(?:([0-9a-f]{2})\\:){5}([0-9a-f]{2})(?=\\)|$)", RegexOptions.Compiled | RegexOptions.IgnoreCase);
        public UInt64 address = 0;
        public Guid serviceUuid = Guid.Empty;
        public UInt32 port = (UInt32)0xffffffff;
    }
}
