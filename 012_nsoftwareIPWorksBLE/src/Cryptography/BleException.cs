/*
 * Wraps errors in an exception that carries an integer code, and derives a code and a message from
 * any other exception. A BleException keeps its own code, a SocketException gives its ErrorCode,
 * and anything else gets 700. The constructor that takes only an inner exception runs through
 * ResolveMessage and ResolveErrorCode, so the wrapped exception's code and text carry over.
 */
using System;

namespace nsoftware.IPWorksBLE.Cryptography {
    internal class BleException : Exception {
        public static string MessageOf(Exception exception) {
            // A type initializer failure carries its real cause in InnerException, so that message
            // is appended after a CRLF.
            if (exception is TypeInitializationException) return exception.Message+"\r\n"+exception.InnerException.Message;
            else return exception.Message;
        }
        public static int ErrorCodeOf(Exception exception) {
            return ResolveErrorCode(exception);
        }
        private static int ResolveErrorCode(Exception exception) {
            if (exception is BleException) {
                return ((BleException)exception).ErrorCode();
            } else if (exception is System.Net.Sockets.SocketException) {
                return ((System.Net.Sockets.SocketException)exception).ErrorCode;
            }
            // This is the fallback code for every exception that is neither a BleException nor a
            // SocketException, null included.
            return 700;
        }
        private static string ResolveMessage(Exception exception) {
            if (exception is BleException) {
                return ((BleException)exception).ErrorMessage();
            } else
                return "System error: " + MessageOf(exception);
        }
        private int errorCode = 0;
        public BleException(Exception inner, int code, string message) : base(message, inner) {
            errorCode = code;
        }
        public BleException(int code, string message) : this(null, code, message) {
        }
        /// <summary>
        /// The code defaults to 0 when only a message is given.
        /// </summary>
        public BleException(string message) : this(0, message) {
        }
        public BleException(Exception inner, string message) : this(inner, ResolveErrorCode(inner), message) {
        }
        public BleException(Exception inner) : this(inner, ResolveMessage(inner)) {
        }
        public virtual int ErrorCode() {
            return errorCode;
        }
        public virtual string ErrorMessage() {
            return this.Message;
        }
    }
}
