/*
 * Creates, binds, connects and accepts stream sockets of address family 32 by calling private
 * members of the framework's Socket, SafeCloseSocket and native-method types through reflection.
 * Addresses travel as the 30-byte buffers that BluetoothAddress builds and parses. A member lookup
 * that returns null becomes a BleException with code 508, and a failed native call becomes a
 * SocketException.
 */
using System;
using System.Reflection;
using System.Net.Sockets;

namespace nsoftware.IPWorksBLE.Cryptography {
    internal sealed class SocketInternals : CloneableBase { 
        public static Socket CreateSocket(int protocol) {
            // Only protocol 0 is accepted, and the socket is created with ProtocolType.Ggp.
            if (protocol != 0) {
                throw new BleException(1400, "Unsupported protocol.");
            } else {
                return new Socket((AddressFamily)32, SocketType.Stream, ProtocolType.Ggp);
            }
        }
        public static void BindSocket(Socket socket, BluetoothAddress address, int protocol) {
            if (socket == null || address == null)
                throw new BleException(508, "Socket or address is null");
            // The port rules are checked before any reflection, so a port out of range fails with
            // code 1403 without touching the socket.
            ValidatePort(protocol, (int)address.port, "LocalPort");
            MethodInfo doBind = socket.GetType().GetMethod("DoBind", BindingFlags.Instance | BindingFlags.NonPublic);
            if (doBind == null)
                throw new BleException(508, "DoBind is null");
            try {
                doBind.Invoke(socket, new object[]{null, address.ToSocketAddress()});
            } catch (Exception ex) {
                // Reflection wraps the callee's exception in a TargetInvocationException, so its
                // InnerException is rethrown to surface the socket error itself.
                if (ex.InnerException != null)
                    throw ex.InnerException;
                throw ex;
            }
        }
        public static void ConnectSocket(Socket socket, BluetoothAddress address) {
            if (socket == null || address == null)
                throw new BleException(508, "Socket or address is null");
            MethodInfo doConnect = socket.GetType().GetMethod("DoConnect", BindingFlags.Instance | BindingFlags.NonPublic);
            if (doConnect == null)
                throw new BleException(508, "DoConnect is null");
            try {
                doConnect.Invoke(socket, new object[]{null, address.ToSocketAddress()});
            } catch (Exception ex) {
                if (ex.InnerException != null)
                    throw ex.InnerException;
                throw ex;
            }
        }
        public static BluetoothAddress GetLocalAddress(Socket socket) {
            if (socket == null)
                throw new BleException(508, "Socket is null");
            MethodInfo getSockName = socket.GetType().Assembly.GetType("System.Net.UnsafeNclNativeMethods").GetNestedType("OSSOCK", BindingFlags.NonPublic).GetMethod("getsockname", BindingFlags.Static | BindingFlags.NonPublic);
            if (getSockName == null)
                throw new BleException(508, "getsockname is null");
            // The byte array is passed by reference inside args, so the native call's writes to it
            // show up in args[1] afterwards. A nonzero return means failure, and the parameterless
            // SocketException picks up the last system error.
            object[] args = new object[]{GetHandle(socket), new byte[30], 30};
            if ((int)getSockName.Invoke(null, args) != 0)
                throw new SocketException();
            return BluetoothAddress.FromBytes((byte[])args[1]);
        }
        public static BluetoothAddress GetPeerAddress(Socket socket) {
            if (socket == null)
                throw new BleException(508, "Socket is null");
            MethodInfo getPeerName = socket.GetType().Assembly.GetType("System.Net.UnsafeNclNativeMethods").GetNestedType("OSSOCK", BindingFlags.NonPublic).GetMethod("getpeername", BindingFlags.Static | BindingFlags.NonPublic);
            if (getPeerName == null)
                throw new BleException(508, "getpeername is null");
            // This follows the same pattern as GetLocalAddress but reports the remote end.
            object[] args = new object[]{GetHandle(socket), new byte[30], 30};
            if ((int)getPeerName.Invoke(null, args) != 0)
                throw new SocketException();
            return BluetoothAddress.FromBytes((byte[])args[1]);
        }
        public static Socket AcceptSocket(Socket socket) {
            if (socket == null)
                throw new BleException(508, "Socket is null");
            MethodInfo accept = socket.GetType().Assembly.GetType("System.Net.SafeCloseSocket").GetMethod("Accept", BindingFlags.Static | BindingFlags.NonPublic);
            if (accept == null)
                throw new BleException(508, "accept is null");
            // The listening socket's own 30-byte address buffer serves as the space the accept
            // call receives, and its length is passed alongside.
            byte[] buffer = GetLocalAddress(socket).ToBytes();
            object[] args = new object[]{GetHandle(socket), buffer, buffer.Length};
            object safeCloseSocket = accept.Invoke(null, args);
            if (safeCloseSocket == null)
                throw new BleException(508, "safeCloseSocket is null");
            PropertyInfo isInvalid = socket.GetType().Assembly.GetType("System.Net.SafeCloseSocket").GetProperty("IsInvalid", BindingFlags.Instance | BindingFlags.Public);
            if (isInvalid == null)
                throw new BleException(508, "isInvalid is null");
            // An invalid handle from Accept means the call failed, which is reported as a
            // SocketException.
            if ((bool)isInvalid.GetValue(safeCloseSocket, null))
                throw new SocketException();
            MethodInfo createAcceptSocket = socket.GetType().GetMethod("CreateAcceptSocket", BindingFlags.Instance | BindingFlags.NonPublic);
            if (createAcceptSocket == null)
                throw new BleException(508, "createAcceptSocket is null");
            // CreateAcceptSocket is invoked on the listening socket with the new handle, and the
            // Socket it yields goes back to the caller.
            return (Socket)createAcceptSocket.Invoke(socket, new object[]{safeCloseSocket, null, false});
        }
        private static object GetHandle(Socket socket) {
            if (socket == null)
                throw new BleException(508, "Socket is null");
            // The native calls above take this private handle field rather than the Socket object
            // itself.
            FieldInfo handle = socket.GetType().GetField("m_Handle", BindingFlags.Instance | BindingFlags.NonPublic);
            if (handle == null)
                throw new BleException(508, "m_Handle is null");
            return handle.GetValue(socket);
        }
        /// <summary>
        /// Protocols 0 and 3 allow ports up to 30, and protocols 1 and 256 allow odd ports up to
        /// 32765; any other protocol fails with code 1400. For example, protocol 1 with port 10
        /// fails because 10 &amp; 1 is 0, while port 11 passes.
        /// </summary>
        public static void ValidatePort(int protocol, int port, string name) {
            if (port != 0xffffffff)
            switch (protocol) {
                case 0:
                case 3:
                    if (port > 30)
                        throw new BleException(1403, name + " must be within the range 1-30.");
                    break;
                case 1:
                case 256:
                    if (port > 32765 || (port & 1) == 0)
                        throw new BleException(1403, name + " must be an odd number within the range 1-32765.");
                    break;
                default:
                    throw new BleException(1400, "Unsupported protocol.");
            }
        }
    }
}
