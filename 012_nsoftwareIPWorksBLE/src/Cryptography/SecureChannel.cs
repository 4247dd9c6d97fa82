/*
 * Drives a TLS client or server session through Windows security-context calls wrapped by
 * SSLSockFilter, turning raw transport bytes into plaintext and plaintext into encrypted records.
 * Start acquires or reuses credentials and, for a client, sends the first handshake token. After
 * that, each ReceiveBytes call appends to receiveBuffer, and ProcessReceived loops through
 * ProcessHandshake until the handshake ends, then through DecryptReceived, handing bytes to the
 * record sink's nv. Send refuses data while handshaking and otherwise splits plaintext into
 * records sized by QueryStreamSizes, which runs when the handshake completes. receiveBuffer,
 * bufferLength and dataLength are shared by the receive paths under receiveLock, while Send works
 * under its own sendLock.
 */
using nsoftware.Sys.Internal.Public;
using System.Collections;
using System.Net.Sockets;
namespace nsoftware.IPWorksBLE.Cryptography {
    internal sealed class SecureChannel : ComponentBase, ISecurityContext {
        /// <summary>
        /// Set once by the static constructor; SupportsAlpn stays false if the version query
        /// throws, and InitializeHandshake then drops any ALPN extension.
        /// </summary>
        public static bool IsWindowsXp = false, SupportsAlpn = false;
        static SecureChannel() {
            System.Version osVer = System.Environment.OSVersion.Version;
            IsWindowsXp = (osVer.Major == 5 && osVer.Minor == 1); // Is this Windows XP?
            try {
                int version = nsoftware.Sys.Internal.Public.RtlLib.GetWin32NTVersion();
                // The value packs the major version in the high 16 bits and the minor in the low
                // 16; for example 0x00060003 gives major 6 and minor 3, which makes SupportsAlpn
                // true.
                int minor = version & 0xFFFF;
                int major = version >> 16;
                SupportsAlpn = major > 6 || (major == 6 && minor >= 3); // Is this Windows 8.1 / 2012 R2 or later?
            } catch (System.Exception) {
            }
        }
        /// <summary>
        /// True from handshake completion until the peer closes; while set, Read, WJ and
        /// ProcessReceived use dataLength rather than bufferLength as the readable amount.
        /// </summary>
        private bool decrypting = false;
        /// <summary>
        /// True from handshake completion until SendCloseNotify gets through; Send encrypts only
        /// while it holds, and clearing it stops later calls from sending another close token.
        /// </summary>
        private bool encrypting = false;
        /// <summary>
        /// Set when the peer ends the session; once the buffer drains, Read and ProcessReceived
        /// call WW(true) on the sink.
        /// </summary>
        private bool remoteClosed = false;
        private bool handshaking = false;
        private bool isClient = true;
        /// <summary>
        /// Set by DecryptReceived when the peer asks to renegotiate; ProcessReceived turns it back
        /// into handshaking, restarting a client with InitializeHandshake.
        /// </summary>
        private bool renegotiating = false;
        private bool resumeSession = false;
        private bool verifyPeer = true;
        private bool credentialOption = false;
        private bool fullChainReturn = false;
        private bool renegotiationAllowed = true;
        private CertificateConfig certOptions = new CertificateConfig();
        private int credentialFlags = 0;
        private int enabledProtocols = 0;
        /// <summary>
        /// The high bit is set only for a second VerifyCertificateChain attempt after a host-name
        /// match and cleared right after that call returns.
        /// </summary>
        private int chainPolicyFlags = 0;
        /// <summary>
        /// Number of decrypted bytes at the front of receiveBuffer; meaningful only while
        /// decrypting.
        /// </summary>
        private int dataLength = 0;
        /// <summary>
        /// Number of all buffered bytes, decrypted or not; bytes from dataLength up to bufferLength
        /// are input still waiting for the next handshake or decrypt step.
        /// </summary>
        private int bufferLength = 0;
        /// <summary>
        /// Filled by QueryStreamSizes after the handshake; Send places plaintext at headerSize in
        /// sendBuffer and passes at most maxMessageSize bytes per record.
        /// </summary>
        private int headerSize = 0;
        private int maxMessageSize = 0;
        private int trailerSize = 0;
        private int chainFlags = 0;
        private string targetName = "";
        private string targetHost = "";
        private string credentialSetting = "";
        private string alpnProtocols = "";
        private string negotiatedProtocol = "";
        /// <summary>
        /// Receives negotiated version, cipher, key size, key exchange and cipher-suite entries
        /// through SyncSet; GetConnectionInfo returns this same table.
        /// </summary>
        private Hashtable connectionInfo = new Hashtable(6);
        private string caFile = "";
        /// <summary>
        /// Allocated at 64 KB by Start and grown by ReceiveBytes; Read and ProcessReceived consume
        /// from index 0 and shift the rest down.
        /// </summary>
        private byte[] receiveBuffer = null;
        /// <summary>
        /// Allocated by QueryStreamSizes with room for a header, one maximum-size message and a
        /// trailer; Send encrypts in place inside it.
        /// </summary>
        private byte[] sendBuffer = null;
        /// <summary>
        /// Send holds sendLock and ReceiveBytes holds receiveLock, so a send and a receive can
        /// overlap while calls on the same side run one at a time.
        /// </summary>
        private System.Object sendLock = new System.Object();
        private System.Object receiveLock = new System.Object();
        /// <summary>
        /// Kept across Start calls so a resumed session can reuse it; Start disposes and replaces
        /// it when reuse is not possible.
        /// </summary>
        private ISecurityHandle credentials = null;
        /// <summary>
        /// Filled in by the initialize and accept calls through ref parameters and released by
        /// DeleteContext from the finalizer.
        /// </summary>
        private SecHandle contextHandle = null;
        private Certificate clientCertificate = null;
        private IRecordSink recordSink = null;
        private IClientEvents eventHandler = null;
        /// <summary>
        /// Only stores options; no security call is made until Start.
        /// </summary>
        public SecureChannel(bool client, bool option, int flags, string setting, int policyFlags, bool resume, int chainOptions, bool fullChain) : base(new System.Object()) {
            isClient = client;
            credentialOption = option;
            credentialFlags = flags;
            credentialSetting = setting;
            chainPolicyFlags = policyFlags;
            resumeSession = resume;
            chainFlags = chainOptions;
            fullChainReturn = fullChain;
        }
        /// <summary>
        /// Releases the security context if the object is collected while still holding it; any
        /// error is swallowed so the finalizer cannot throw.
        /// </summary>
        ~SecureChannel() {
            try {
                DeleteContext();
            } catch {
            }
        }
        public void SetTargetName(string value) {
            targetName = value;
        }
        public void SetTargetHost(string value) {
            targetHost = value;
        }
        public void SetVerifyPeer(bool value) {
            verifyPeer = value;
        }
        public void SetClientCertificate(Certificate value) {
            clientCertificate = value;
        }
        public object GetCredentials() {
            return credentials;
        }
        public void SetCredentials(object value) {
            credentials = (ISecurityHandle)value;
        }
        public void SetEnabledProtocols(int value) {
            enabledProtocols = value;
        }
        public void SetChannelHandler(CertificateValidator value) {
        }
        /// <summary>
        /// Values that are not IClientEvents are ignored and leave any earlier handler in place;
        /// Start and the handshake call eventHandler without a null check, so a handler is expected
        /// before Start.
        /// </summary>
        public void SetEventHandler(object value) {
            if (value is IClientEvents) {
                eventHandler = (IClientEvents)value;
            }
        }
        public void SetResumeSession(bool value) {
            resumeSession = value;
        }
        public void SetFullChainReturn(bool value) {
            fullChainReturn = value;
        }
        public void SetRenegotiationAllowed(bool value) {
            renegotiationAllowed = value;
        }
        public object GetContextHandle() {
            return this.contextHandle;
        }
        public void SetAlpnProtocols(string value) {
            alpnProtocols = value;
        }
        /// <summary>
        /// Returns the protocol string read from the server hello on the client side; it is empty
        /// from each Start until then.
        /// </summary>
        public string MarkWriteStart() {
            return negotiatedProtocol;
        }
        public void SetCertOptions(CertificateConfig value) {
            certOptions = value;
        }
        public void SetCaFile(string value) {
            caFile = value;
        }
        public Hashtable GetConnectionInfo() {
            return connectionInfo;
        }
        /// <summary>
        /// Resets per-session state, gets credentials and, for a client, sends the opening token;
        /// every exception leaving the body is rethrown wrapped in a BleException.
        /// </summary>
        public void Start(IRecordSink sink) {
            recordSink = sink;
            receiveBuffer = new byte[65536];
            remoteClosed = false;
            decrypting = false;
            encrypting = false;
            negotiatedProtocol = "";
            handshaking = true;
            try {
                // A missing client certificate is passed as a zero handle.
                System.IntPtr certHandle = (clientCertificate == null) ? System.IntPtr.Zero : clientCertificate.GetHandle();
                // Existing credentials are reused only when resumeSession is on and f on them
                // returns true for the current settings; otherwise new ones are acquired.
                if (!resumeSession || credentials == null || !credentials.f(enabledProtocols, isClient, verifyPeer, credentialOption, credentialFlags, targetName, credentialSetting, certHandle)) {
                    if (credentials != null) {
                        credentials.Dispose();
                        credentials = null;
                    }
                    try {
                        SecHandle acquiredCredentials = CertLib.AcquireCredentials(enabledProtocols, isClient, verifyPeer, credentialOption, credentialFlags, targetName, credentialSetting, certHandle, null);
                        credentials = new ISecurityHandle(acquiredCredentials);
                        // t receives exactly the arguments that f is given on a later Start, so
                        // both calls see matching inputs.
                        credentials.t(enabledProtocols, isClient, verifyPeer, credentialOption, credentialFlags, targetName, credentialSetting, certHandle);
                    } catch (NSSystemException ex) {
                        // Acquisition failures become code 273, which the outer catch below wraps
                        // once more in a BleException.
                        throw new BleException(ex, 273, ex.Message);
                    }
                    eventHandler.XL(DescribeEnabledProtocols(enabledProtocols));
                } else {
                    eventHandler.XL("Resuming previous SSL session.");
                }
                // Only a client speaks first; a server waits for the peer's hello to arrive
                // through ReceiveBytes.
                if (isClient) {
                    eventHandler.XL("Starting secure channel handshake.");
                    InitializeHandshake();
                }
                // dataLength starts equal to bufferLength, which Start leaves as it was.
                dataLength = bufferLength;
            } catch (System.Exception ex) {
                throw new BleException(ex);
            }
        }
        /// <summary>
        /// Tells whether readable data is waiting: decrypted bytes while decrypting, raw bytes when
        /// neither handshaking nor decrypting, and nothing during the handshake.
        /// </summary>
        public bool WJ() {
            if (decrypting) {
                return dataLength > 0;
            }
            if (!handshaking) {
                return bufferLength > 0;
            }
            return false;
        }
        /// <summary>
        /// Copies up to count readable bytes to the caller, limited by the space after offset and
        /// by dataLength when decrypting or bufferLength otherwise. Example: 10 decrypted bytes out
        /// of 30 buffered with count 4 copies 4, shifts 26 down, and leaves dataLength 6 and
        /// bufferLength 26.
        /// </summary>
        public int Read(byte[] buffer, int offset, int count) {
            count = System.Math.Min(buffer.Length - offset, count);
            count = ((!decrypting) ? System.Math.Min(bufferLength, count) : System.Math.Min(dataLength, count));
            System.Array.Copy(receiveBuffer, 0, buffer, offset, count);
            // Shifting the remainder keeps readable bytes at index 0, which every other path
            // assumes.
            System.Array.Copy(receiveBuffer, count, receiveBuffer, 0, bufferLength - count);
            bufferLength -= count;
            if (decrypting) {
                dataLength -= count;
            }
            // Once the peer has closed and nothing is left, the close token is sent back and
            // WW(true) is called on the sink.
            if (remoteClosed && bufferLength == 0) {
                SendCloseNotify();
                recordSink.WW(true);
            }
            return count;
        }
        /// <summary>
        /// Appends raw transport bytes and processes them under receiveLock; a count of 0 passes
        /// straight through, and ProcessReceived takes it as the peer disconnecting.
        /// </summary>
        public void ReceiveBytes(byte[] buffer, int offset, int count) {
            lock (receiveLock) {
                // Grows only when the new bytes do not fit after bufferLength. Example: a
                // 65536-byte buffer holding 65000 bytes plus 1000 new ones becomes a 66001-byte
                // array.
                if (count > receiveBuffer.Length - bufferLength) {
                    byte[] grown = new byte[bufferLength + count + 1];
                    System.Array.Copy(receiveBuffer, 0, grown, 0, receiveBuffer.Length);
                    receiveBuffer = grown;
                }
                System.Array.Copy(buffer, offset, receiveBuffer, bufferLength, count);
                ProcessReceived(count);
            }
        }
        /// <summary>
        /// Runs the handshake or decrypt steps on newly appended bytes, then hands whatever is
        /// ready to the sink.
        /// </summary>
        private void ProcessReceived(int count) {
            // Zero means the transport ended; during a handshake this only stops handshaking, so
            // the delivery block below runs on whatever is buffered.
            if (count == 0) {
                if (handshaking) {
                    string message = "Remote end disconnected during SSL handshake.";
                    eventHandler.XL(message);
                    handshaking = false;
                }
            } else {
                bufferLength += count;
                if (handshaking) {
                    eventHandler.XL("Receiving " + count.ToString() + " bytes of handshake data.");
                }
                // Each pass returns whether more buffered input is worth another pass, so several
                // records from one read are all handled before delivery.
                bool more = decrypting || handshaking;
                while (more) {
                    // A server being renegotiated flips back into handshaking inside the loop, so
                    // the peer's new hello is processed at once.
                    if (renegotiating && !isClient) {
                        handshaking = true;
                        renegotiating = false;
                    }
                    if (handshaking) {
                        more = ProcessHandshake();
                    } else if (decrypting) {
                        more = DecryptReceived();
                    }
                }
            }
            // A client restarts here, after the loop, by sending a fresh hello through
            // InitializeHandshake.
            if (renegotiating) {
                if (isClient) {
                    InitializeHandshake();
                }
                handshaking = true;
                renegotiating = false;
            }
            // After the handshake, plaintext (or raw bytes when not decrypting) goes to the sink's
            // nv, which returns how many it took, and only that many are removed. Example: with 50
            // ready and nv taking 20, the other 30 move to the front.
            if (!handshaking) {
                int delivered = (decrypting ? dataLength : bufferLength);
                delivered = recordSink.nv(receiveBuffer, 0, delivered);
                if (decrypting) {
                    dataLength -= delivered;
                }
                bufferLength -= delivered;
                System.Array.Copy(receiveBuffer, delivered, receiveBuffer, 0, bufferLength);
            }
            if (remoteClosed && bufferLength == 0) {
                recordSink.WW(true);
            }
        }
        public void Send(byte[] buffer, int offset, int count, int mode) {
            lock (sendLock) {
                FN();
                // Data cannot be sent mid-handshake; the caller gets a SocketException with code
                // 10035.
                if (handshaking) {
                    throw new SocketException(10035);
                }
                if (encrypting) {
                    // Plaintext is split into records of at most maxMessageSize. Example: 40000
                    // bytes with 16384 per record go out as 16384, 16384 and 7232.
                    while (count > 0) {
                        int chunk = System.Math.Min(count, maxMessageSize);
                        // Copying at offset headerSize leaves headerSize bytes free before the
                        // data, with trailerSize reserved after it for Encrypt.
                        System.Array.Copy(buffer, offset, sendBuffer, headerSize, chunk);
                        int encryptedLength = 0;
                        try {
                            encryptedLength = SSLSockFilter.Encrypt(sendBuffer, headerSize, trailerSize, chunk, contextHandle);
                        } catch (NSSystemException ex) {
                            throw new BleException(ex, 283, ex.Message);
                        }
                        // Each encrypted record goes out with mode 1, and the plaintext chunk
                        // length is the last argument.
                        recordSink.nX(sendBuffer, 0, encryptedLength, 1, chunk);
                        // Mode 2 passes a copy of the plaintext to the sink once per chunk. The
                        // array is sized to the chunk. Mode 3 passes a null marker.
                        if (mode == 2) {
                            byte[] plain = new byte[chunk];
                            System.Array.Copy(buffer, offset, plain, 0, chunk);
                            recordSink.WX(plain);
                        } else if (mode == 3) {
                            recordSink.WX(null);
                        }
                        count -= chunk;
                        offset += chunk;
                    }
                } else {
                    // Before encryption starts, the bytes pass through unchanged with the caller's
                    // mode.
                    recordSink.nX(buffer, offset, count, mode, count);
                }
            }
        }
        /// <summary>
        /// Produces the client's first or renegotiation token and sends it; nothing is sent unless
        /// the call returns status 590610 with a non-empty output buffer.
        /// </summary>
        private void InitializeHandshake() {
            SecBuffer outSecBuffer = default(SecBuffer);
            uint outFlags = 0u;
            ulong expiry = 0uL;
            // ProcessHandshake, SendCloseNotify and SendAlert use the same flag value; a server in
            // ProcessHandshake adds bit 2 when verifying its peer.
            uint contextFlags = 49436u;
            int status = 0;
            byte[] alpnExtension = BuildAlpnExtension();
            // On systems where the static constructor found no support, ALPN is dropped instead of
            // failing, and the handshake goes ahead without it.
            if (alpnExtension != null && !SupportsAlpn) {
                alpnExtension = null;
                if (eventHandler != null) {
                    eventHandler.XL("WARNING: The ALPN extension is not supported on this system. The ALPN extension is only supported on Windows 8.1/Windows Server 2012 or later.");
                }
            }
            status = ((alpnExtension == null) ? SSLSockFilter.InitalizeSecurityContext(credentials.u(), targetHost, contextFlags, ref outFlags, ref expiry, ref contextHandle, null, 0u, ref outSecBuffer) : SSLSockFilter.InitalizeSecurityContext(credentials.u(), targetHost, contextFlags, ref outFlags, ref expiry, ref contextHandle, alpnExtension, 18u, ref outSecBuffer));
            if (status != 590610 || outSecBuffer.cbBuffer == 0 || SSLSockFilter.GetPVBuffer(outSecBuffer) == System.IntPtr.Zero) {
                return;
            }
            try {
                if (eventHandler != null) {
                    // The outgoing token is the client hello, so its cipher-suite list is
                    // described before sending.
                    eventHandler.XL(DescribeCipherSuites(SSLSockFilter.GetBuffer(outSecBuffer)));
                    eventHandler.XL("Sending " + outSecBuffer.cbBuffer + " bytes of handshake data.");
                }
                SendToken(outSecBuffer);
                handshaking = true;
            } finally {
                // The output buffer is freed whether or not sending throws.
                SSLSockFilter.FreeContextBuffer(outSecBuffer);
            }
        }
        /// <summary>
        /// Feeds buffered handshake bytes to GetSecurityContext and sends any reply token; on
        /// completion it verifies the peer certificate, switches to encrypted mode and reports the
        /// result. Returns true when another pass over the buffer is needed, false to wait for more
        /// input.
        /// </summary>
        private bool ProcessHandshake() {
            SecBuffer[] buffers = new SecBuffer[2];
            SecBuffer outSecBuffer = default(SecBuffer);
            uint outFlags = 0u;
            ulong expiry = 0uL;
            int status = 0;
            uint contextFlags = 49436u;
            bool isServer = !isClient;
            // Names the peer in messages: a server verifies its client, a client its server.
            string name = (isServer ? "client" : "server");
            if (isServer && verifyPeer) {
                contextFlags |= 2u;
            }
            status = SSLSockFilter.GetSecurityContext(receiveBuffer, buffers, contextFlags, credentials.u(), isServer, bufferLength, dataLength, ref outSecBuffer, ref contextHandle, ref outFlags, ref expiry);
            // Reply tokens are sent on success, on status 590610, and on failures whose outFlags
            // carry 0x4000, so a token produced alongside an error still goes out.
            if (status == 0 || status == 590610 || (status < 0 && (outFlags & 0x4000) != 0)) {
                if (isServer) {
                    // Type 1 in the received record is taken as a client hello; only then is the
                    // outgoing server hello parsed for version and suite.
                    if (GetHandshakeType(receiveBuffer) == 1) {
                        int helloLength = 0;
                        if (outSecBuffer.cbBuffer != 0 && IsValidClientHello(receiveBuffer, ref helloLength)) {
                            eventHandler.XL(DescribeCipherSuites(receiveBuffer));
                            TlsHandshakeInfo sentHello = ParseServerHello(SSLSockFilter.GetBuffer(outSecBuffer));
                            eventHandler.XL("Selected TLS Version: " + sentHello.f());
                            eventHandler.XL("Selected Cipher Suite: " + sentHello.r());
                            try {
                                // Keeps the text before the character ahead of the first '('.
                                // Example: 'ABC (x)' gives 'ABC'; text with no '(' makes Substring
                                // throw, and nothing is stored.
                                string suite = sentHello.r().Substring(0, sentHello.r().IndexOf("(") - 1);
                                SystemHelper.SyncSet(connectionInfo, "SSLNegotiatedCipherSuite", suite);
                            } catch (System.Exception) {
                            }
                        }
                    }
                } else if (GetHandshakeType(receiveBuffer) == 2) {
                    TlsHandshakeInfo receivedHello = ParseServerHello(receiveBuffer);
                    if (receivedHello != null) {
                        eventHandler.XL("Selected TLS Version: " + receivedHello.f());
                        eventHandler.XL("Selected Cipher Suite: " + receivedHello.r());
                        try {
                            negotiatedProtocol = receivedHello.S();
                            string suite = receivedHello.r().Substring(0, receivedHello.r().IndexOf("(") - 1);
                            SystemHelper.SyncSet(connectionInfo, "SSLNegotiatedCipherSuite", suite);
                        } catch (System.Exception) {
                        }
                    }
                }
                // Reply tokens are freed in the finally whether sending succeeds or throws.
                if (outSecBuffer.cbBuffer != 0 && SSLSockFilter.GetPVBuffer(outSecBuffer) != System.IntPtr.Zero) {
                    try {
                        eventHandler.XL("Sending " + outSecBuffer.cbBuffer + " bytes of handshake data.");
                        SendToken(outSecBuffer);
                    } finally {
                        SSLSockFilter.FreeContextBuffer(outSecBuffer);
                    }
                }
            }
            // This status stops the loop without changing the buffer counts, so the bytes wait
            // until the next ReceiveBytes call adds more.
            if (status == -2146893032) {
                return false;
            }
            // A failure ends the handshake, reports code 276 through CompleteHandshake and closes
            // through Abort.
            if (status < 0) {
                string message = "Error during handshake: " + NSSystem.FormatMessage(status);
                handshaking = false;
                CompleteHandshake(new BleException(276, message));
                Abort();
            }
            // bufferLength is reset to dataLength, and SaveExtra then adjusts it by reference from
            // the buffers the call filled; the method's final result compares the two counts to
            // decide on another pass.
            bufferLength = dataLength;
            SSLSockFilter.SaveExtra(receiveBuffer, buffers, ref bufferLength);
            if (status == 0) {
                // A server checks the client certificate only when verifyPeer is set; a client
                // always checks the server's.
                if (!isServer || verifyPeer) {
                    System.IntPtr certContext = System.IntPtr.Zero;
                    string statusText = null;
                    string subject = null;
                    string issuer = null;
                    string certificatePem = null;
                    string chain = "";
                    try {
                        // If the peer certificate cannot be fetched, the error is reported and the
                        // accept callback below still runs with a non-zero status.
                        status = SSLSockFilter.QueryContextAttributes(contextHandle, ref certContext);
                        if (status != 0) {
                            string error = "Can't find " + name + " certificate. Error " + status.ToString("X8");
                            eventHandler.XL(error);
                            ReportError(new BleException(280, error));
                        } else {
                            // A client certificate is checked with policy type 1 and an empty
                            // host, a server certificate with type 2 and targetHost.
                            status = VerifyCertificateChain(certContext, isServer ? "" : targetHost, (isServer ? 1u : 2u), ref statusText, ref subject, ref issuer, ref certificatePem, ref chain);
                            // On status -2146762481, with the high policy bit still clear and hZ
                            // false for targetHost, V and A match the leaf's subject and
                            // alternative names against targetHost. On a match the chain is
                            // verified again with the high bit set. Any error in this retry is
                            // ignored, and the first status stands.
                            if (status == -2146762481 && (chainPolicyFlags & 0x80000000L) == 0L && !DataUtil.hZ(targetHost)) {
                                try {
                                    Certificate peerCertificate = new Certificate(DataUtil.hb(certificatePem));
                                    if (BitLength.V(peerCertificate.GetSubjectName(), targetHost) || BitLength.A(peerCertificate.GetSubjectAlternativeName(), targetHost)) {
                                        chainPolicyFlags |= int.MinValue;
                                        status = VerifyCertificateChain(certContext, isServer ? "" : targetHost, (isServer ? 1u : 2u), ref statusText, ref subject, ref issuer, ref certificatePem, ref chain);
                                        chainPolicyFlags &= int.MaxValue;
                                    }
                                } catch (System.Exception) {
                                }
                            }
                            // Runs only when the first checks passed and certOptions.u or
                            // certOptions.O is positive; success forces status 0 and text OK,
                            // failure sets status 1359 with the description from CertUtil.u.
                            if (status == 0 && (certOptions.u > 0 || certOptions.O > 0)) {
                                int crlFlags = certOptions.S();
                                string[] chainCertificates = CertUtil.vn(chain);
                                Certificate checkedCertificate = new Certificate(7, chainCertificates[0], "", subject);
                                string[] crlErrorStatus = new string[1];
                                string[] crlErrorDescription = new string[1];
                                uint crlResult = CertUtil.u(checkedCertificate, new ObjectList(), chain, "", 0, "", "", crlErrorStatus, crlErrorDescription, crlFlags);
                                if (crlResult == 0) {
                                    eventHandler.XL("OCSP/CRL check OK.");
                                    status = 0;
                                    statusText = "OK";
                                } else {
                                    status = 1359;
                                    statusText = crlErrorDescription[0];
                                    eventHandler.XL(statusText);
                                    ReportError(new BleException(280, "OCSP/CRL check failed"));
                                }
                            }
                            // The CA file gets a second chance at chain failures but not at a
                            // failed OCSP/CRL check, since that check sets status 1359. The first
                            // chain entry is the subject, and the rest go in as intermediates.
                            if (status != 0 && status != 1359 && !DataUtil.hZ(caFile)) {
                                string[] trustedChain = CertUtil.vn(chain);
                                Certificate trustedSubject = new Certificate(7, trustedChain[0], "", "*");
                                ObjectList intermediates = new ObjectList();
                                for (int i = 1 ; i < trustedChain.Length ; i++) {
                                    intermediates.Add(trustedChain[i]);
                                }

                                string[] trustedCertificateErrorStatus = new string[1];
                                string[] trustedCertificateErrorDescription = new string[1];
                                uint trustedCertificateError =
                                    CertUtil.h(trustedSubject, intermediates, caFile, certOptions.P, "", 0, "", "", trustedCertificateErrorStatus, trustedCertificateErrorDescription, 0, true, "");

                                if (trustedCertificateError == 0) {
                                    eventHandler.XL("Verified certificate chain with trusted CA certificates successfully");
                                    status = 0;
                                    statusText = "OK";
                                } else {
                                    eventHandler.XL("Verification of certificate chain with trusted CA certificates failed");
                                }
                            }

                            // Reporting the error here does not abort by itself; the accept flag
                            // below decides.
                            if (status != 0) {
                                string error = "Error verifying " + name + " certificate: " + status.ToString("X8");
                                eventHandler.XL(error);
                                ReportError(new BleException(280, error));
                            }
                        }
                        // The event handler's Z gets the certificate text, names, status text and
                        // a one-element array seeded with whether status is 0; the value left
                        // there decides whether the connection continues.
                        bool[] accept = new bool[1] { status == 0 };
                        eventHandler.Z(DataUtil.hb(certificatePem), subject, issuer, statusText, accept);
                        if (!accept[0]) {
                            eventHandler.XL(name + " certificate verification failed. Aborting connection...");
                            System.SystemException abortError = new System.SystemException(name + " certificate verification failed. Connection aborted.");
                            CompleteHandshake(abortError);
                            return false;
                        }
                    } finally {
                        // The peer certificate context is freed on every exit from this block,
                        // including the early return on rejection.
                        if (certContext != System.IntPtr.Zero) {
                            WinSSL.CertFreeCertificateContext(certContext);
                        }
                    }
                }
                // From here on Send encrypts and ProcessReceived decrypts; QueryStreamSizes then
                // sizes sendBuffer, which encrypted sends write into.
                handshaking = false;
                encrypting = (decrypting = true);
                eventHandler.XL(DescribeConnection());
                QueryStreamSizes();
                // With certOptions.f set, the session-info query must report dwFlags 1, otherwise
                // the handshake fails with code 293; a failed query reaches the check with a
                // zeroed struct, so it fails too.
                if (certOptions.f) {
                    SecPkgContext_SessionInfo sessionInfo = default(SecPkgContext_SessionInfo);
                    if (SSLSockFilter.QueryContextAttributes(contextHandle, ref sessionInfo) != 0) {
                        eventHandler.XL("Failed to query session infomartion");
                    }
                    if (sessionInfo.dwFlags != 1u) {
                        CompleteHandshake(new BleException(293, "TLS session is not resumed"));
                        return false;
                    }
                }
                CompleteHandshake(null);
            }
            // Status 590624 only produces messages and asks for another pass, so the handshake
            // continues.
            if (status == 590624) {
                eventHandler.XL("Client certificate requested from server.");
                if (isClient && clientCertificate == null) {
                    eventHandler.XL("Client certificate is not specified.");
                }
                return true;
            }
            // Another pass is needed only when bytes beyond dataLength remain buffered.
            return bufferLength > dataLength;
        }
        /// <summary>
        /// Turns a certificate context into text: N and then H with the label CERTIFICATE process
        /// the DER bytes, and hf turns the result into a string. Empty or missing DER throws, and
        /// VerifyCertificateChain lets that propagate.
        /// </summary>
        private string EncodeCertificate(System.IntPtr certContext) {
            byte[] derEncoded = CertLib.GetDEREncoded(certContext);
            if (derEncoded == null || derEncoded.Length == 0) {
                throw new System.Exception();
            }
            byte[] pem = DataUtil.H(DataUtil.N(derEncoded), "CERTIFICATE");
            return DataUtil.hf(pem);
        }
        /// <summary>
        /// Decrypts buffered records in place and updates dataLength and bufferLength through
        /// LocateData. Returns true while decrypting continues and undecrypted bytes remain after
        /// the plaintext.
        /// </summary>
        private bool DecryptReceived() {
            SecBuffer[] buffers = new SecBuffer[4];
            int status = SSLSockFilter.DecryptData(buffers, contextHandle, receiveBuffer, dataLength, bufferLength);
            if (status == -2146893032) {
                return false;
            }
            // On Windows XP, a successful call with an empty type-1 buffer, scanned from index 1,
            // turns into the close status when the byte at dataLength equals 21.
            if (IsWindowsXp) {
                if (status == 0) {
                    int index = 1;
                    while (index < buffers.Length) {
                        if (buffers[index].BufferType == 1 && buffers[index].cbBuffer == 0) {
                            if (receiveBuffer[dataLength] == 21) {
                                status = 590615;
                            }
                            break;
                        }
                        index++;
                    }
                }
            }
            // The peer's close ends decrypting and, if this side still encrypts, sends its own
            // close token; remoteClosed lets Read and ProcessReceived finish once the buffer
            // drains.
            if (status == 590615) {
                remoteClosed = true;
                decrypting = false;
                eventHandler.XL("Remote end signaled end of session.");
                if (encrypting) {
                    SendCloseNotify();
                }
            } else if (status == 590625) {
                if (renegotiationAllowed) {
                    renegotiating = true;
                } else {
                    eventHandler.XL("Renegotiate is disabled. Send NO_RENEGOTIATION alert message.");
                    SendAlert(false, 100);
                }
            } else if (status != 0) {
                if (!renegotiationAllowed) {
                    Abort();
                }
                string message = "Error decrypting data: " + NSSystem.FormatMessage(status);
                throw new BleException(284, message);
            }
            // LocateData runs for every status that does not throw, including close and
            // renegotiation.
            SSLSockFilter.LocateData(receiveBuffer, buffers, ref dataLength, ref bufferLength);
            return decrypting && bufferLength > dataLength;
        }
        /// <summary>
        /// Builds the chain for certContext, applies the system policy and returns
        /// policyStatus.dwError as an int, filling statusText, subject, issuer, the certificate
        /// text and the serialized chain. Failures to build or evaluate the chain throw through
        /// Rethrow with codes 274 or 275, so the return after each never runs.
        /// </summary>
        private int VerifyCertificateChain(System.IntPtr certContext, string host, uint policyType, ref string statusText, ref string subject, ref string issuer, ref string certificatePem, ref string chain) {
            System.IntPtr chainContext = System.IntPtr.Zero;
            certificatePem = "";
            int result = 0;
            subject = CertLib.GetSubject(certContext);
            issuer = CertLib.GetIssuer(certContext);
            try {
                try {
                    chainContext = CertMgrLib.GetChainContext(certContext, chainFlags);
                } catch (NSSystemException ex) {
                    result = 274;
                    Rethrow(new BleException(ex));
                    return result;
                }
                CERT_CHAIN_POLICY_STATUS policyStatus = default(CERT_CHAIN_POLICY_STATUS);
                if (!SSLSockFilter.VerifyCertificateChainPolicy(host, chainContext, policyType, chainPolicyFlags, ref policyStatus)) {
                    result = 275;
                    string message = "Cannot verify certificate chain: " + NSSystem.FormatLastError();
                    Rethrow(new BleException(275, message));
                    return result;
                }
                // Casting the unsigned error to int makes these codes negative, which is how
                // ProcessHandshake compares them. statusText starts as the host plus the error in
                // eight hex digits in brackets and then gains the matching sentence.
                result = (int)(policyStatus.dwError);
                statusText = host + " [" + policyStatus.dwError.ToString("X8") + "] ";
                switch (policyStatus.dwError) {
                    case 0:
                        statusText = "OK";
                        break;
                    case 2148098052u:
                        statusText += "The signature of the certificate cannot be verified.";
                        break;
                    case 2148098073u:
                        statusText += "The certificate's basic constraints are invalid or missing.";
                        break;
                    case 2148081680u:
                        statusText += "The certificate or signature has been revoked.";
                        break;
                    case 2148081683u:
                        statusText += "Since the revocation server was offline, the called function was not able to complete the revocation check.";
                        break;
                    case 2148204801u:
                        statusText += "A required certificate is not within its validity period.";
                        break;
                    case 2148204802u:
                        statusText += "The validity periods of the certification chain do not nest correctly.";
                        break;
                    case 2148204803u:
                        statusText += "A certificate that can only be used as an end-entity is being used as a CA or visa versa.";
                        break;
                    case 2148204806u:
                        statusText += "A certificate is being used for a non permitted purpose.";
                        break;
                    case 2148204809u:
                        statusText += "A certification chain processed correctly but terminated in a root certificate not trusted by the trust provider.";
                        break;
                    case 2148204810u:
                        statusText += "A chain of certificates was not correctly created.";
                        break;
                    case 2148204812u:
                        statusText += "A certificate in the chain has been explicitly revoked by its issuer.";
                        break;
                    case 2148204813u:
                        statusText += "The root certificate is a testing certificate and policy settings disallow test certificates.";
                        break;
                    case 2148204814u:
                        statusText += "The revocation process could not continue. The certificates could not be checked.";
                        break;
                    case 2148204815u:
                        statusText += "The certificate's CN name does not match the passed value.";
                        break;
                    case 2148204816u:
                        statusText += "The certificate is not valid for the requested usage.";
                        break;
                    default:
                        statusText += "(unknown status code)";
                        break;
                }
                // Every element of every simple chain is encoded and joined with CRLF, and an
                // element loop stops at the first zero certificate context. chain is appended to,
                // not cleared, so it builds on whatever the caller passed in.
                if (chainContext != System.IntPtr.Zero) {
                    System.IntPtr simpleChain = CertMgrLib.GetChain(chainContext);
                    int chainCount = CertMgrLib.GetChainCount(chainContext);
                    for (int i = 0; i < chainCount; i++) {
                        System.IntPtr chainElem = CertMgrLib.GetChainElem(simpleChain);
                        int chainElemCount = CertMgrLib.GetChainElemCount(simpleChain);
                        for (int j = 0; j < chainElemCount && CertMgrLib.GetCertContext(chainElem) != System.IntPtr.Zero; j++) {
                            System.IntPtr elementContext = CertMgrLib.GetCertContext(chainElem);
                            if (chain.Length > 0) {
                                chain += "\r\n";
                            }
                            chain += EncodeCertificate(elementContext);
                            chainElem = CertMgrLib.GetNextChainElem(chainElem);
                        }
                        simpleChain = CertMgrLib.GetNextChain(simpleChain);
                    }
                }
                // With fullChainReturn the returned certificate text is the whole chain; otherwise
                // it is just the leaf.
                if (fullChainReturn) {
                    certificatePem = chain;
                    return result;
                }
                certificatePem = EncodeCertificate(certContext);
                return result;
            } finally {
                // The chain context is freed on every path, including early returns and throws.
                if (chainContext != System.IntPtr.Zero) {
                    WinSSL.CertFreeCertificateChain(chainContext);
                }
            }
        }
        /// <summary>
        /// Reads the header, maximum message and trailer sizes for the finished context and
        /// allocates sendBuffer to hold one full record. Example: sizes 5, 16384 and 36 give a
        /// 16425-byte buffer.
        /// </summary>
        private void QueryStreamSizes() {
            SecPkgContext_StreamSizes streamSizes = default(SecPkgContext_StreamSizes);
            int status = SSLSockFilter.QueryContextAttributes(contextHandle, ref streamSizes);
            // A failed query throws a SystemException with the status in hex, leaving the sizes
            // and sendBuffer unchanged.
            if (status != 0) {
                Rethrow(new System.SystemException("Could not retrieve needed SSL parameters from the system: 0x" + status.ToString("x")));
                return;
            }
            headerSize = (int)streamSizes.cbHeader;
            maxMessageSize = (int)streamSizes.cbMaximumMessage;
            trailerSize = (int)streamSizes.cbTrailer;
            try {
                sendBuffer = new byte[headerSize + maxMessageSize + trailerSize];
            } catch (System.SystemException ex) {
                Rethrow(ex);
            }
        }
        /// <summary>
        /// Wraps a non-BleException error, passes the result to the sink's WQ and, when the handler
        /// is an EmptyBytes, also calls R with the code and the original message. Nothing here
        /// stops the handshake.
        /// </summary>
        private void ReportError(System.Exception error) {
            BleException bleError;
            if (error is BleException) {
                bleError = (BleException)error;
            } else {
                bleError = new BleException(error);
            }
            if (recordSink != null) {
                recordSink.WQ(bleError);
            }
            if (eventHandler != null && eventHandler is EmptyBytes) {
                ((EmptyBytes)eventHandler).R(bleError.ErrorCode(), error.Message);
            }
        }
        /// <summary>
        /// Sends a security token's bytes unencrypted through nX with mode 1; without a sink the
        /// token is dropped.
        /// </summary>
        private void SendToken(SecBuffer token) {
            byte[] data = SSLSockFilter.GetBuffer(token);
            if (recordSink != null) {
                recordSink.nX(data, 0, data.Length, 1, data.Length);
            }
        }
        /// <summary>
        /// Clears the handle after deleting it, so a second call does nothing.
        /// </summary>
        private void DeleteContext() {
            if (contextHandle != null) {
                WinSSL.DeleteSecurityContext(contextHandle);
                contextHandle = null;
            }
        }
        /// <summary>
        /// Builds and sends the close token: ApplyControlToken prepares the context, then a further
        /// initialize call produces the bytes. encrypting is cleared only when both steps get that
        /// far, so an early return leaves it set.
        /// </summary>
        private void SendCloseNotify() {
            if (!encrypting) {
                return;
            }
            SecBuffer outSecBuffer = default(SecBuffer);
            uint outFlags = 0u;
            ulong expiry = 0uL;
            if (contextHandle == null || SSLSockFilter.ApplyControlToken(ref outSecBuffer, ref contextHandle) < 0) {
                return;
            }
            uint contextFlags = 49436u;
            int status = SSLSockFilter.InitalizeSecurityContext(credentials.u(), targetHost, contextFlags, ref outFlags, ref expiry, ref contextHandle, null, 0u, ref outSecBuffer);
            if (status >= 0 && SSLSockFilter.GetPVBuffer(outSecBuffer) != System.IntPtr.Zero && outSecBuffer.cbBuffer != 0) {
                try {
                    SendToken(outSecBuffer);
                } finally {
                    SSLSockFilter.FreeContextBuffer(outSecBuffer);
                }
            }
            encrypting = false;
        }
        /// <summary>
        /// Sends the close token, passing any exception to j instead of throwing.
        /// </summary>
        public void Shutdown() {
            try {
                SendCloseNotify();
            } catch (System.Exception ex) {
                j(ex);
            }
        }
        /// <summary>
        /// Closes the TLS layer and then, when the handler is a TcpConnection2, disconnects the
        /// transport.
        /// </summary>
        private void Abort() {
            Shutdown();
            if (eventHandler != null && eventHandler is TcpConnection2) {
                ((TcpConnection2)eventHandler).Disconnect();
            }
        }
        /// <summary>
        /// Builds an alert token, with !isClient telling whether this side is the server; a
        /// negative status throws, and an empty token sends nothing.
        /// </summary>
        private void SendAlert(bool fatal, int alertCode) {
            SecBuffer outSecBuffer = default(SecBuffer);
            uint contextFlags = 49436u;
            int status = SSLSockFilter.BuildAlertMessage(ref outSecBuffer, credentials.u(), contextHandle, contextFlags, !isClient, fatal, (uint)alertCode);
            if (status < 0) {
                throw new BleException("Error during build alert message: " + NSSystem.FormatMessage(status));
            }
            if (SSLSockFilter.GetPVBuffer(outSecBuffer) != System.IntPtr.Zero && outSecBuffer.cbBuffer != 0) {
                try {
                    SendToken(outSecBuffer);
                } finally {
                    SSLSockFilter.FreeContextBuffer(outSecBuffer);
                }
            }
        }
        /// <summary>
        /// Queries the negotiated parameters, builds a one-line summary and stores version, cipher,
        /// key size, key exchange and exchange size in connectionInfo. Unknown codes appear in hex,
        /// and nothing is stored if the query fails.
        /// </summary>
        private string DescribeConnection() {
            SecPkgContext_ConnectionInfo info = default(SecPkgContext_ConnectionInfo);
            if (SSLSockFilter.QueryContextAttributes(contextHandle, ref info) != 0) {
                return "Connection info not available.";
            }
            string description = "Negotiated SSL parameters:";
            uint hashBits = 0u;
            description += " Protocol: ";
            string protocol = "";
            // Each protocol has two values here, the same bit pairs that DescribeEnabledProtocols
            // tests.
            switch (info.dwProtocol) {
                case 4096:
                case 8192:
                    protocol = "TLS1.3";
                    break;
                case 1024:
                case 2048:
                    protocol = "TLS1.2";
                    break;
                case 256:
                case 512:
                    protocol = "TLS1.1";
                    break;
                case 64:
                case 128:
                    protocol = "TLS1";
                    break;
                case 16:
                case 32:
                    protocol = "SSL3";
                    break;
                case 4:
                case 8:
                    protocol = "SSL2";
                    break;
                case 1:
                case 2:
                    protocol = "PCT1";
                    break;
                default:
                    protocol = info.dwProtocol.ToString("X8");
                    break;
            }
            description = description + protocol + " Cipher: ";
            string cipher = "";
            switch ((int)info.aiCipher) {
                case 26625:
                    cipher = "RC4";
                    break;
                case 26115:
                    cipher = "Triple DES";
                    break;
                case 26114:
                    cipher = "RC2";
                    break;
                case 26113:
                case 26124:
                    cipher = "DES";
                    break;
                case 26122:
                    cipher = "Skipjack";
                    break;
                case 26126:
                case 26127:
                case 26128:
                case 26129:
                    cipher = "AES";
                    break;
                default:
                    cipher = info.aiCipher.ToString("X4");
                    break;
            }
            description = description + cipher + " Cipher strength: " + info.dwCipherStrength;
            description += " Hash: ";
            switch (info.aiHash) {
                case 32771:
                    description += "MD5";
                    hashBits = 128u;
                    break;
                case 32772:
                    description += "SHA";
                    hashBits = 160u;
                    break;
                case 32780:
                    description += "SHA256";
                    hashBits = 256u;
                    break;
                case 32781:
                    description += "SHA384";
                    hashBits = 384u;
                    break;
                case 32782:
                    description += "SHA512";
                    hashBits = 512u;
                    break;
                default:
                    description += info.aiHash.ToString("X4");
                    break;
            }
            // A reported hash strength of 0 falls back to the width set by the hash case above.
            // Example: SHA256 with dwHashStrength 0 prints 256, while an unknown hash with 0
            // prints 0.
            description = description + " Hash strength: " + ((info.dwHashStrength == 0) ? hashBits : info.dwHashStrength);
            description += " Key exchange: ";
            string exchange = "";
            switch (info.aiExch) {
                case 9216:
                case 41984:
                    exchange = "RSA";
                    break;
                case 43524:
                    exchange = "KEA";
                    break;
                case 43522:
                    exchange = "DH Ephemeral";
                    break;
                case 44550:
                    exchange = "ECDH Ephemeral RSA";
                    break;
                default:
                    exchange = info.aiExch.ToString("X4");
                    break;
            }
            description = description + exchange + " Key exchange strength: " + info.dwExchStrength;
            SystemHelper.SyncSet(connectionInfo, "SSLNegotiatedVersion", protocol);
            SystemHelper.SyncSet(connectionInfo, "SSLNegotiatedCipher", cipher);
            SystemHelper.SyncSet(connectionInfo, "SSLNegotiatedKeySize", info.dwCipherStrength.ToString() ?? "");
            SystemHelper.SyncSet(connectionInfo, "SSLNegotiatedKeyExchange", exchange);
            SystemHelper.SyncSet(connectionInfo, "SSLNegotiatedKeyExchangeSize", info.dwExchStrength.ToString() ?? "");
            return description;
        }
        /// <summary>
        /// Always throws the given exception, so code after a call to it never runs.
        /// </summary>
        private void Rethrow(System.Exception error) {
            throw error;
        }
        /// <summary>
        /// Ends the handshake in success (null) or failure. A failure is wrapped as a BleException
        /// and passed to j, a TcpConnection2 handler receives the result either way, and the sink's
        /// WF is called last.
        /// </summary>
        private void CompleteHandshake(System.Exception error) {
            BleException bleError = null;
            if (error != null) {
                bleError = ((!(error is BleException)) ? new BleException(error) : ((BleException)error));
                j(bleError);
            }
            if (eventHandler != null && eventHandler is TcpConnection2) {
                ((TcpConnection2)eventHandler).OnSslHandshakeResult(bleError);
            }
            if (recordSink != null) {
                recordSink.WF();
            }
        }
        /// <summary>
        /// Encodes the comma-separated alpnProtocols: each name becomes a length byte followed by
        /// its bytes from hb, and names over 255 characters are skipped. The list is then wrapped
        /// with e(list length plus 6), e(2) and V(list length). Example: names of 2 and 8
        /// characters give a 12-byte list and a first value of 18. Returns null when hZ is true for
        /// alpnProtocols or the split yields nothing.
        /// </summary>
        private byte[] BuildAlpnExtension() {
            if (DataUtil.hZ(alpnProtocols)) {
                return null;
            }

            ByteWriter extension = new ByteWriter();
            string[] protocols = DataUtil.G(alpnProtocols, ",");
            if (protocols.Length == 0) return null;

            ByteWriter protocolList = new ByteWriter();
            for (int i = 0; i < protocols.Length; i++) {
                if (protocols[i].Length > 255) {
                    continue;
                }

                protocolList.M((byte)(protocols[i].Length & 255));
                protocolList.q(DataUtil.hb(protocols[i]));
            }

            byte[] data = protocolList.k();

            extension.e(data.Length + 4 + 2);
            extension.e(2);
            extension.V(data.Length);
            extension.q(data);
            return extension.k();
        }
        /// <summary>
        /// Reads a record header, checks the declared length against the array and passes the
        /// message body to t on a new TlsHandshakeInfo; any read error or bad length gives null.
        /// </summary>
        private TlsHandshakeInfo ParseServerHello(byte[] record) {
            TlsHandshakeInfo info = new TlsHandshakeInfo();
            try {
                RawDataBuilder reader = new RawDataBuilder();
                reader.t(record);
                reader.N();
                reader.u();
                int length = reader.u();
                // The third value read is the record body length, and that length plus five must
                // fit in the array; for example, a length of 100 needs at least 105 bytes.
                if (length + 5 > record.Length) {
                    return null;
                }

                // An oversized record only produces a message; parsing carries on.
                if (length >= 16384) {
                    eventHandler.XL("Error in response record: The server returned a record larger than the maximum supported size (16K).");
                }
                reader.N();
                length = reader.V();
                // The body length read next must not exceed what q returns, otherwise the result
                // is null.
                if (length > reader.q())
                    return null;

                info.t(reader.fw(length), new int[1]);
            }
            catch {
                return null;
            }
            return info;
        }
        /// <summary>
        /// Walks the client hello's fixed fields and extension list, returning true only if the
        /// extension lengths add up exactly; length ends up holding the value read by V.
        /// </summary>
        private bool IsValidClientHello(byte[] record, ref int length) {
            try {
                RawDataBuilder reader = new RawDataBuilder();
                reader.t(record);
                reader.N();
                reader.u();
                length = reader.u();

                if (length + 5 > record.Length)
                    return false;

                if (length >= 16384) {
                    eventHandler.XL("Error in response record: The client returned a record larger than the maximum supported size (16K).");
                }

                reader.N();
                length = reader.V();

                reader.u();

                reader.fw(32);
                reader.fw(reader.N());
                reader.fw(reader.u());
                reader.fw(reader.N());

                int extensionsLength = reader.u();

                // The position after reading the extensions length, plus that length, must equal
                // the V length plus 9.
                if (reader.G() + extensionsLength != length + 9)
                    return false;

                // Each step subtracts 4 plus the body length, and the total must reach exactly 0.
                // Example: bodies of 8 and 4 in a 20-byte list give 20 - 12 - 8 = 0; overshooting
                // leaves a negative remainder and fails.
                while (extensionsLength > 0) {
                    reader.u();
                    int extensionLength = reader.u();
                    reader.fw(extensionLength);
                    extensionsLength -= 4 + extensionLength;
                }

                if (extensionsLength != 0)
                    return false;
            }
            catch {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Skips three header values and returns the next one read; ProcessHandshake treats 1 as a
        /// client hello and 2 as a server hello, and the -1 returned on any read error matches
        /// neither.
        /// </summary>
        private int GetHandshakeType(byte[] record) {
            try {
                RawDataBuilder reader = new RawDataBuilder();
                reader.t(record);
                reader.N();
                reader.u();
                reader.u();
                return reader.N();
            }
            catch {
                return -1;
            }
        }
        /// <summary>
        /// Skips to the cipher-suite list of a hello message and names each two-byte entry with
        /// StringMatcher.t, one per line. Example: a list length of 6 gives 3 entries. On a read
        /// error it calls Iv(0) and returns whatever the writer holds.
        /// </summary>
        private string DescribeCipherSuites(byte[] record) {
            JsonWriter res = new JsonWriter();
            try {
                RawDataBuilder reader = new RawDataBuilder();
                reader.t(record);
                reader.N();
                reader.u();
                reader.u();
                reader.N();
                reader.V();
                reader.u();
                reader.fw(32);
                reader.fw(reader.N());
                int count = reader.u() / 2;

                res.IX("Cipher Suites:\r\n    ");
                for (int i = 0 ; i < count ; i++) {
                    int suite = reader.u() & 0xFFFF;
                    if (i > 0) res.IX(";\r\n    ");
                    res.IX(StringMatcher.t(suite));
                }
            }
            catch {
                res.Iv(0);
            }
            return res.Y();
        }
        /// <summary>
        /// Each version is tested with a two-bit mask, so either bit of a pair names it. Example:
        /// 3072 alone gives 'Enabling TLS versions: TLS1.2 ', and 0 gives only the prefix.
        /// </summary>
        private string DescribeEnabledProtocols(int protocols) {
            string res = "Enabling TLS versions: ";
            if ((protocols & 12288) != 0) res += "TLS1.3 ";
            if ((protocols & 3072) != 0) res += "TLS1.2 ";
            if ((protocols & 768) != 0) res += "TLS1.1 ";
            if ((protocols & 192) != 0) res += "TLS1.0 ";
            if ((protocols & 48) != 0) res += "SSL3.0 ";
            if ((protocols & 12) != 0) res += "SSL2.0 ";
            if ((protocols & 0xC0000000) != 0) res += "UNI ";
            if ((protocols & 3) != 0) res += "PCT1";
            return res;
        }
    }
}
