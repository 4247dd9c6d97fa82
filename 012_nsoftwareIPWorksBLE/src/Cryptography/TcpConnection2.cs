/*
 * Runs one client connection over socketCore: it opens and closes the link, tunnels through an
 * HTTP proxy (basic, digest, or NTLM/Negotiate) or a SOCKS 4, 4A or 5 proxy, optionally negotiates
 * TLS through either the platform SecureChannel or InternalSslContext, and passes received bytes
 * to listeners. An open goes from Connect through ChangeConnection and ProcessConnection to
 * socketCore.SetFlags. HandleConnectResult takes the connect outcome and ProcessIncomingData takes
 * the received bytes; between them they run the proxy exchange step by step in proxyState, then
 * OnTunnelEstablished and ContinueConnection finish TLS and raise OnConnectResult. connectionState
 * (0 idle, 1 connecting, 2 connected, 3 closing) is the shared gate that the setters check while
 * holding the lock on crr. When MasterThread is set, callbacks raised on other threads are queued
 * to eventDispatcher, and the caller waits in WaitForConnection.
 */
using System;
using System.Collections;
using System.Net.Sockets;
using nsoftware.Sys.Internal.Public;

namespace nsoftware.IPWorksBLE.Cryptography {
	/// <summary>
	/// Events flow both in and out: clientEvents and eventListener come from the control given to
	/// the constructor, while this instance is handed to eventDispatcher and to every security
	/// channel as their event target.
	/// </summary>
	internal class TcpConnection2 : ComponentBase, IClientEvents {

		/// <summary>
		/// Pushed to socketCore only while connected (SetSingleLineMode) or by RestoreLineSettings
		/// once the connection completes; a proxy exchange overrides it in the meantime.
		/// </summary>
		private bool singleLineMode;
		/// <summary>
		/// 0 disconnected, 1 connecting, 2 connected, 3 disconnecting, as IsDisconnected,
		/// IsConnected and IsDisconnecting read it. Host, port and proxy setters accept only 0 or
		/// 3.
		/// </summary>
		private int connectionState = 0;
		/// <summary>
		/// Step counter inside the current proxy exchange. Its values mean different steps in the
		/// digest, NTLM and SOCKS5 handlers, and ProcessConnection resets it to 0 on each open.
		/// </summary>
		private int proxyState = 0;
		/// <summary>
		/// Set by ProcessConnection to 1 when the caller waits (blocking) and to 2 otherwise. In
		/// mode 1 a failed proxy step drops connectionState straight to 0.
		/// </summary>
		private int connectMode = 0;
		private bool readEnabled = true;
		/// <summary>
		/// Passed to socketCore through SetPayload while connected and again by
		/// RestoreLineSettings; proxy exchanges substitute their own payload until the tunnel is
		/// up.
		/// </summary>
		private byte[] encryptionKey = EmptyBytes.h;
		private int maxLineLength = 2048;
		private int remotePort = 0;
		private string remoteHost = "";
		/// <summary>
		/// Written only by the SOCKS5 BIND path; while connected, GetLocalPort prefers it when it
		/// is non-zero.
		/// </summary>
		protected internal int localPort = 0;
		protected internal string localHost = "";
		protected internal bool requestDone = false;
		/// <summary>
		/// null means the next SOCKS5 reply part carries no address to keep. Otherwise it holds the
		/// partial text of the bound address while the rest of the reply is read.
		/// </summary>
		private string socksBoundAddress = "";
		protected IPropertyAccessor socketCore = null;
		protected internal string domain = "";
		private NtlmAuthenticator ntlmAuth = null;
		private bool noLmResponse = true;
		protected internal bool useSystemSspi = false;
		protected internal bool extendedProtection = false;
		protected internal int pendingCount = 0;
		private string kerberosSpn = "";
		/// <summary>
		/// SetFirewallSettings may store null, so every reader checks for it; the firewall branches
		/// of XD recreate it on demand.
		/// </summary>
		protected internal FirewallSettings firewallSettings = new FirewallSettings();
		private byte[] firewallData = EmptyBytes.h;
		/// <summary>
		/// Copies of socketCore's SingleLineMode and payload, taken by HandleConnectResult before a
		/// proxy exchange changes them. They are given back when a digest or NTLM tunnel succeeds.
		/// </summary>
		private bool savedSingleLineMode = false;
		private byte[] savedEncryptionKey = EmptyBytes.h;
		private DigestAuthenticator digestAuth = new DigestAuthenticator();
		private string proxyExceptions = "";
		/// <summary>
		/// Shared by the digest and NTLM parsers and by SendCommand's reply collection; each clears
		/// it before use.
		/// </summary>
		private ByteBuffer inputBuffer = new ByteBuffer();
		/// <summary>
		/// Holds the captured status line for a basic proxy and, for NTLM, the challenge taken from
		/// Proxy-Authenticate.
		/// </summary>
		private ByteBuffer proxyBuffer = new ByteBuffer();
		/// <summary>
		/// Body tracking for an authenticating proxy's 401 or 407 reply. When chunked is true,
		/// contentLength holds the current chunk size, parsed as hexadecimal.
		/// </summary>
		private int contentLength = 0;
		private int bytesReceived = 0;
		private bool chunked = false;
		/// <summary>
		/// null until the first line of a basic proxy reply is captured; later lines are judged
		/// against it.
		/// </summary>
		private byte[] proxyStatusLine = EmptyBytes.h;
		/// <summary>
		/// Read and written through the FirewallListener setting. When true, SOCKS5 sends BIND
		/// instead of CONNECT.
		/// </summary>
		private bool resolveOnProxy = false;
		private EventDispatcher eventDispatcher = null;
		/// <summary>
		/// When true, LogStatus also marshals status events to MasterThread; the other events are
		/// marshalled regardless of this flag.
		/// </summary>
		private bool syncConnectionStatus = false;
		private IDataStream outputStream = null;
		protected internal bool closeStreamAfterTransfer = true;
		/// <summary>
		/// When true, turning SingleLineMode on also pauses reading.
		/// </summary>
		private bool autoPause = true;
		/// <summary>
		/// Set by SendFile and cleared only by WriteBuffer or SendStream, so GetBytesAvailable
		/// keeps reporting fileBytesSent after the file has finished.
		/// </summary>
		private bool sendingFile = false;
		private bool suppressEvents = false;
		private int fileBytesSent = 0;
		/// <summary>
		/// When above zero, replaces Timeout for a blocking open and for the SSL wait in
		/// ContinueConnection.
		/// </summary>
		private int connectionTimeout = 0;
		internal int cipherStrength = 40;
		internal int securityFlags = 0;
		internal int certChainFlags = 0;
		/// <summary>
		/// Keeps ProcessConnection's blocking loop running after connectionState changes, until
		/// NegotiateSsl leaves.
		/// </summary>
		private bool sslNegotiating = false;
		/// <summary>
		/// The credentials object kept for disposal. It is swapped, and the old one disposed, when
		/// a handshake yields different session credentials; XU disposes the last one.
		/// </summary>
		private object securityCredentials = null;
		public string sslAlgorithmList = "*";
		/// <summary>
		/// Bit set of protocol versions. SetEnabledProtocols and ApplySslProvider treat both bits
		/// of 12288 as TLS 1.3, and ValidateProtocols treats masks 48 and 12 as SSL 3.0 and SSL
		/// 2.0.
		/// </summary>
		public int enabledProtocols = 4032;
		public int dhParamSize = 2048;
		/// <summary>
		/// Last certificate handed to ValidateCertificateCore. GetLocalCertificate returns it, and
		/// it is given to a newly created NTLM authenticator.
		/// </summary>
		private Certificate receivedCertificate = null;
		private CertificateValidator certificateValidator = null;
		/// <summary>
		/// Given to each new security channel. NegotiateSsl drops it when its type does not match
		/// the channel being built.
		/// </summary>
		private object credentials = null;
		private string tls12SignatureAlgorithms = "sha512-ecdsa,sha512-rsa,sha512-dsa,sha384-ecdsa,sha384-rsa,sha384-dsa,sha256-ecdsa,sha256-rsa,sha256-dsa,sha224-ecdsa,sha224-rsa,sha224-dsa,sha1-ecdsa,sha1-rsa,sha1-dsa";
		private string tls12Groups = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";
		private string alpnProtocols = "";
		private string negotiatedProtocol = "";
		private string caCerts = "";
		private string serverCaCerts = "";
		private bool allowWeakDhKeys = false;
		private bool logSslPackets = false;
		private bool sslDebugEnabled = false;
		private byte[] sslExtensions = EmptyBytes.h;
		private string sslKeyLogFile = "";
		private CertificateConfig certConfig = new CertificateConfig();
		private string tls13SignatureAlgorithms = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";
		private string tls13SupportedGroups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";
		private string tls13KeyShareGroups = "ecdhe_x25519,ecdhe_secp256r1,ecdhe_secp384r1,ffdhe_2048,ffdhe_3072";
		public string providerName = "*";
		private Certificate clientCertificate = null;
		protected internal Certificate fallbackCertificate = null;
		protected internal Certificate serverCertificate = null;
		protected internal int sslProvider = 0;
		private bool ignoreUnsupportedTlsVersions = false;
		/// <summary>
		/// 0 after a reset; 1 and 2 are the staged steps that ContinueConnection follows in mode 2;
		/// 3 once a handshake result or SSL close has been handled.
		/// </summary>
		protected internal int sslState = 0;
		/// <summary>
		/// 3 means no proxy, per IsProxyEnabled; UpdateEffectiveProxy copies it into
		/// effectiveProxyMode.
		/// </summary>
		private int proxyType = 3;
		/// <summary>
		/// Chooses the TLS path in ContinueConnection: 1 negotiates at once, 2 goes by sslState, 3
		/// skips TLS.
		/// </summary>
		protected internal int effectiveProxyMode = 3;
		private bool sslClientMode = true;
		private bool useDefaultCredentials = false;
		private bool reuseSslSession = false;
		/// <summary>
		/// The two flags serve the platform path and the internal path separately; base.H() chooses
		/// which one the accessors and NegotiateSsl use.
		/// </summary>
		private bool includeCertChain = false;
		private bool includeCertChainInternal = true;
		private bool acceptAnyServerCert = false;
		private bool enableRenegotiation = true;
		private IClientEvents clientEvents = null;
		private bool allowPlatformAes = true;
		private string targetHostOverride = "";
		/// <summary>
		/// null while SendCommand waits. ProcessIncomingData fills it when a line, or
		/// expectedResponseLength bytes, have arrived.
		/// </summary>
		protected internal string response = "";
		private string responseEncoding = null;
		private IEventListener eventListener = null;
		protected internal bool raiseProxyReadErrors = true;
		private bool useNtlmV2 = false;
		private bool maskSensitive = true;
		/// <summary>
		/// When true, received data is passed on with reducedBufferSize as its count instead of the
		/// array length.
		/// </summary>
		public bool reduceMemoryAllocation = false;
		public int reducedBufferSize = 0;
		protected internal string kerberosKdc = "";
		/// <summary>
		/// When above zero, a SendCommand reply completes once this many bytes are buffered, even
		/// without a line.
		/// </summary>
		private int expectedResponseLength = 0;
		/// <summary>
		/// When above zero, received data goes through ProcessLineInput and is cut into blocks of
		/// this size.
		/// </summary>
		private int lineInputLength = 0;
		private ByteBuffer lineBuffer = new ByteBuffer();
		private bool processingLines = false;
		private string httpErrorEncoding = "UTF-8";
		private string caCertFilePaths = "/etc/ssl/ca-bundle.pem;/etc/pki/tls/certs/ca-bundle.crt;/etc/ssl/certs/ca-certificates.crt;/etc/pki/tls/cacert.pem";
		private bool allowPlatformFallback = true;

		/// <summary>
		/// Passes a null socket, so the connection is made later through Connect.
		/// </summary>
		public TcpConnection2(Object ctl, Object oo) : this(ctl, (Socket)null, oo) {
		}

		/// <summary>
		/// With an existing socket, remoteHost and remotePort are seeded from it, so GetRemoteHost
		/// reports the connected peer from the start.
		/// </summary>
		public TcpConnection2(Object ctl, Socket sock, Object oo) : base(oo) {
			AttachEvents(ctl);
			proxyType = 3;
			eventDispatcher = new EventDispatcher(this);
			socketCore = new TcpConnection(this, sock, oo);
			if (sock != null) {
				remoteHost = SystemHelper.SocketAddressText(sock);
				remotePort = SystemHelper.GetSocketPort(sock);
			}
			// Extended protection is switched on for Windows NT 6.1 and later: major version above
			// 6, or 6 with minor above 0. So 6.0 stays off and 6.1 turns it on. ResetState2 sets
			// it back to false without repeating this test.
			if (System.Environment.OSVersion.Platform == PlatformID.Win32NT && (System.Environment.OSVersion.Version.Major > 6 || (System.Environment.OSVersion.Version.Major == 6 && System.Environment.OSVersion.Version.Minor > 0))) {
				extendedProtection = true;
			}
		}

		public virtual void Reset() {
			ResetState2();
		}

		/// <summary>
		/// Returns fields to their declared defaults and replaces the buffers, the FirewallSettings
		/// and the DigestAuthenticator with new objects. Fields not listed here, such as
		/// sslKeyLogFile, sslExtensions, certConfig, maskSensitive, ignoreUnsupportedTlsVersions,
		/// the event targets and socketCore, keep their values. proxyType changes here without
		/// OnLocalChanged.
		/// </summary>
		protected internal virtual void ResetState2() {
			connectionState = 0;
			proxyState = 0;
			connectMode = 0;
			readEnabled = true;
			encryptionKey = EmptyBytes.h;
			maxLineLength = 2048;
			singleLineMode = false;
			remotePort = 0;
			remoteHost = "";
			localPort = 0;
			localHost = "";
			requestDone = false;
			socksBoundAddress = "";
			domain = "";
			ntlmAuth = null;
			noLmResponse = true;
			useSystemSspi = false;
			extendedProtection = false;
			pendingCount = 0;
			kerberosSpn = "";
			firewallSettings = new FirewallSettings();
			firewallData = EmptyBytes.h;
			savedSingleLineMode = false;
			savedEncryptionKey = EmptyBytes.h;
			digestAuth = new DigestAuthenticator();
			proxyExceptions = "";
			inputBuffer = new ByteBuffer();
			proxyBuffer = new ByteBuffer();
			contentLength = 0;
			bytesReceived = 0;
			chunked = false;
			proxyStatusLine = EmptyBytes.h;
			resolveOnProxy = false;
			syncConnectionStatus = false;
			outputStream = null;
			closeStreamAfterTransfer = true;
			autoPause = true;
			sendingFile = false;
			suppressEvents = false;
			fileBytesSent = 0;
			connectionTimeout = 0;
			// Clearing these turns off WaitForTimeout's write-deadline check until new writes set
			// them again.
			PendingBytes = 0;
			LastWriteTicks = 0;
			cipherStrength = 40;
			securityFlags = 0;
			certChainFlags = 0;
			sslNegotiating = false;
			securityCredentials = null;
			sslAlgorithmList = "*";
			enabledProtocols = 4032;
			dhParamSize = 2048;
			receivedCertificate = null;
			certificateValidator = null;
			credentials = null;
			tls12SignatureAlgorithms = "sha512-ecdsa,sha512-rsa,sha512-dsa,sha384-ecdsa,sha384-rsa,sha384-dsa,sha256-ecdsa,sha256-rsa,sha256-dsa,sha224-ecdsa,sha224-rsa,sha224-dsa,sha1-ecdsa,sha1-rsa,sha1-dsa";
			tls12Groups = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";
			alpnProtocols = "";
			negotiatedProtocol = "";
			caCerts = "";
			serverCaCerts = "";
			allowWeakDhKeys = false;
			logSslPackets = false;
			sslDebugEnabled = false;
			tls13SignatureAlgorithms = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";
			tls13SupportedGroups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";
			tls13KeyShareGroups = "ecdhe_x25519,ecdhe_secp256r1,ecdhe_secp384r1,ffdhe_2048,ffdhe_3072";
			providerName = "*";
			clientCertificate = null;
			fallbackCertificate = null;
			serverCertificate = null;
			sslState = 0;
			proxyType = 3;
			effectiveProxyMode = 3;
			sslClientMode = true;
			useDefaultCredentials = false;
			reuseSslSession = false;
			includeCertChain = false;
			includeCertChainInternal = true;
			acceptAnyServerCert = false;
			enableRenegotiation = true;
			allowPlatformAes = true;
			targetHostOverride = "";
			response = "";
			responseEncoding = null;
			raiseProxyReadErrors = true;
			useNtlmV2 = false;
			kerberosKdc = "";
			expectedResponseLength = 0;
			lineInputLength = 0;
			lineBuffer = new ByteBuffer();
			httpErrorEncoding = "UTF-8";
			caCertFilePaths = "/etc/ssl/ca-bundle.pem;/etc/pki/tls/certs/ca-bundle.crt;/etc/ssl/certs/ca-certificates.crt;/etc/pki/tls/cacert.pem";
		}

		public override void SetContext(Object ctl) {
			base.SetContext(ctl);
			// socketCore receives the context only when it is also an EmptyBytes.
			if ((socketCore != null) && ((object)socketCore is EmptyBytes)) ((EmptyBytes)(object)socketCore).SetContext(ctl);
		}

		/// <summary>
		/// ctl may implement one interface, both or neither. An interface it lacks leaves the
		/// earlier target in place, and only DetachEvents clears both.
		/// </summary>
		public virtual void AttachEvents(Object ctl) {
			if (ctl is IEventListener) {
				eventListener = (IEventListener) ctl;
			}
			if (ctl is IClientEvents) {
				clientEvents = (IClientEvents) ctl;
			}
		}

		public virtual void DetachEvents() {
			eventListener = null;
			clientEvents = null;
		}

		/// <summary>
		/// When feedback is true and crq is false, the link is first closed with errors ignored,
		/// and eventDispatcher is dropped. socketCore and securityCredentials are then disposed if
		/// disposable, and the base class runs last.
		/// </summary>
		public override void XU(bool feedback) {
			if (feedback && !crq) {
				try {
					this.ProcessConnection(false, false);
				} catch (Exception) {
				}
				eventDispatcher = null;
			}
			if (socketCore != null && (object)socketCore is IDisposable) {
				((IDisposable)(object)socketCore).Dispose();
			}
			if (securityCredentials is IDisposable) {
				((IDisposable) securityCredentials).Dispose();
			}
			base.XU(feedback);
		}

		public void SetAutoPause(bool value) {
			autoPause = value;
		}

		public void SetRecordToFile(string value) {
			negotiatedProtocol = value;
		}

		public string CloseRecordFile() {
			return negotiatedProtocol;
		}

		public bool GetUseCustomEventQueue() {
			return logSslPackets;
		}

		public void SetLogSslPackets(bool value) {
			logSslPackets = value;
		}

		/// <summary>
		/// Needs ntlmAuth, which exists only after GetAuthToken has run once.
		/// </summary>
		public string GetNtlmLog() {
			return this.ntlmAuth.S();
		}

		/// <summary>
		/// Each branch matches one setting name with config.u. When config.Y() is true, the branch
		/// returns the current value as text; otherwise it stores the value taken from config, and
		/// control reaches the final empty return. Several names share a branch as aliases, and
		/// unmatched names go to base.XD.
		/// </summary>
		protected internal override string XD(ConfigLine config) {
			if (config.u("Domain")) {
				if (config.Y()) {
					return domain;
				}
				domain = config.j();
			}
			else if (config.u("ShareLocalPort")) {
				if (config.Y()) {
					return socketCore.GetIsRetryPending().ToString() ?? "";
				}
				socketCore.SetReliable(config.d());
			}
			else if (config.u("LocalHost")) {
				if (config.Y()) {
					return GetLocalHost();
				}
				SetLocalHost(config.V());
			}
			else if (config.u("LocalPort")) {
				if (config.Y()) {
					return GetLocalPort().ToString() ?? "";
				}
				SetLocalPort(config.x());
			}
			else if (config.u("FirewallData")) {
				if (config.Y()) {
					return DataUtil.hx(GetFirewallData());
				}
				SetFirewallBytes(DataUtil.hm(config.j()));
			}
			else if (config.u("FirewallListener")) {
				if (config.Y()) {
					return GetResolveOnProxy().ToString() ?? "";
				}
				SetResolveOnProxy(config.d());
			}
			else if (config.u("SingleLineMode")) {
				if (config.Y()) {
					return GetSingleLineMode().ToString() ?? "";
				}
				SetSingleLineMode(config.d());
			}
			else if (config.u("TcpNoDelay")) {
				if (config.Y()) {
					return GetTcpNoDelay().ToString() ?? "";
				}
				SetTcpNoDelay(config.d());
			}
			else if (config.u("InBufferSize")) {
				if (config.Y()) {
					return GetInBufferSize().ToString() ?? "";
				}
				SetInBufferSize(config.x());
			}
			else if (config.u("OutBufferSize")) {
				if (config.Y()) {
					return GetOutBufferSize().ToString() ?? "";
				}
				SetOutBufferSize(config.x());
			}
			else if (config.u("MaxLineLength")) {
				if (config.Y()) {
					return GetMaxLineLength().ToString() ?? "";
				}
				SetMaxLineLength(config.x());
			}
			else if (config.u("UseHTTPPolicyFileMethod")) {
				if (config.Y()) {
					return GetUseHttpPolicyFile().ToString() ?? "";
				}
				SetUseHttpPolicyFile(config.d());
			}
			else if (config.u("hf13FireConnectionStatusFromMainThread") || config.u("SynchronizeConnectionStatusEvent")) {
				// Two names, one flag: both spellings read and write syncConnectionStatus.
				if (config.Y()) {
					return syncConnectionStatus.ToString() ?? "";
				}
				syncConnectionStatus = config.d();
			}
			else if (config.u("HF12FireFromMasterThread")) {
				if (config.Y()) {
					return GetUseMasterThread().ToString() ?? "";
				}
				SetUseMasterThread(config.d());
			}
			else if (config.u("UseIPv6")) {
				if (config.Y()) {
					return GetUseIPv6().ToString() ?? "";
				}
				// The values 2 and 3 go to SetSocketOption as an integer, and any other text is
				// read as a boolean. For example, " 3 " trims to 3 and takes the integer route.
				var value = ((config.V()).Trim());
				if (value.Equals((2).ToString() ?? "") || value.Equals((3).ToString() ?? "")) {
					SetSocketOption(config.x());
				}
				else {
					SetUseIPv6(config.d());
				}
			}
			else if (config.u("MaxTransferRate")) {
				if (config.Y()) {
					return GetMaxTransferRate().ToString() ?? "";
				}
				SetMaxTransferRate(config.G());
			}
			else if (config.u("RaiseProxyReadErrors")) {
				if (config.Y()) {
					return raiseProxyReadErrors.ToString() ?? "";
				}
				raiseProxyReadErrors = config.d();
			}
			else if (config.u("RecvBufferSize")) {
				// Casts socketCore to TcpConnection, the type the constructor creates.
				TcpConnection connection = (TcpConnection) socketCore;
				if (config.Y()) {
					return connection.GetReceiveBufferLength().ToString() ?? "";
				}
				connection.ApplyReceiveBufferSize(config.x());
			}
			else if (config.u("IgnoreResetErrors")) {
				if (config.Y()) {
					return socketCore.GetIsSecure().ToString() ?? "";
				}
				socketCore.SetNotifyOnChange(config.d());
			}
			else if (config.u("MustUseThreadPool")) {
				if (config.Y()) {
					return socketCore.GetIsBonded().ToString() ?? "";
				}
				socketCore.SetAllowPairing(config.d());
			}
			else if (config.u("Blocking")) {
				if (config.Y()) {
					return socketCore.GetIsScanning().ToString() ?? "";
				}
				socketCore.SetSecure(config.d());
			}
			else if (config.u("BTAuthenticate")) {
				if (config.Y()) {
					return GetBtAuthenticate().ToString() ?? "";
				}
				SetBtAuthenticate(config.d());
			}
			else if (config.u("BTEncrypt")) {
				if (config.Y()) {
					return GetBtEncrypt().ToString() ?? "";
				}
				SetBtEncrypt(config.d());
			}
			else if (config.u("BTMTUMax")) {
				if (config.Y()) {
					return GetBtMtuMax().ToString() ?? "";
				}
				SetBtMtuMax(config.x());
			}
			else if (config.u("BTMTUMin")) {
				if (config.Y()) {
					return GetBtMtuMin().ToString() ?? "";
				}
				SetBtMtuMin(config.x());
			}
			else if (config.u("BTMTU")) {
				if (config.Y()) {
					return GetBtMtu().ToString() ?? "";
				}
				SetBtMtu(config.x());
			}
			else if (config.u("ForceDisconnectOnSSLExpiredContext")) {
				if (config.Y()) {
					return GetTimeout().ToString() ?? "";
				}
				SetForceDisconnect(config.d());
			}
			else if (config.u("CertChainFlags")) {
				if (config.Y()) {
					return certChainFlags.ToString() ?? "";
				}
				certChainFlags = config.x();
			}
			else if (config.u("GracefullyShutDownSSL")) {
				if (config.Y()) {
					return socketCore.GetIsStrict().ToString() ?? "";
				}
				socketCore.SetIndicate(config.d());
			}
			else if (config.u("SSLAlgorithmList")) {
				if (config.Y()) {
					return GetSslAlgorithmList();
				}
				SetSslAlgorithmList(config.j());
			}
			else if (config.u("SSLSecurityFlags")) {
				if (config.Y()) {
					return GetSecurityFlags().ToString() ?? "";
				}
				SetSecurityFlags(config.x());
			}
			else if (config.u("CurrentNTLMUser") && config.Y()) {
				// Read-only. A write request fails this test, runs past the later branches and
				// ends in base.XD.
				return this.ntlmAuth == null ? "" : this.ntlmAuth.N();
			}
			else if (config.u("TLS12SignatureAlgorithms")) {
				if (config.Y()) {
					return tls12SignatureAlgorithms;
				}
				tls12SignatureAlgorithms = InternalSslContext.HZ(config.V());
			}
			else if (config.u("ALPNExtension")) {
				if (config.Y()) {
					return alpnProtocols;
				}
				alpnProtocols = config.V();
			}
			else if (config.u("SSLExtensions")) {
				if (config.Y()) {
					return DataUtil.ht(sslExtensions) ?? "";
				}
				sslExtensions = DataUtil.hW(config.V());
			}
			else if (config.u("AllowWeakDHKeys")) {
				if (config.Y()) {
					return allowWeakDhKeys.ToString() ?? "";
				}
				allowWeakDhKeys = config.d();
			}
			else if (config.u("SSLIncludeCertChain")) {
				if (config.Y()) {
					return GetIncludeCertChain().ToString() ?? "";
				}
				SetIncludeCertChain(config.d());
			}
			else if (config.u("SSLEnabledCipherSuites")) {
				if (config.Y()) {
					return GetSslAlgorithmList();
				}
				SetSslAlgorithmList(config.j());
			}
			else if (config.u("ReuseSSLSession")) {
				if (config.Y()) {
					bool flag = GetReuseSslSession();
					return flag.ToString() ?? "";
				}
				SetReuseSslSession(config.d());
			}
			else if (config.u("SSLProvider")) {
				if (config.Y()) {
					return GetSslProviderName() ?? "";
				}
				SetSslProviderName(config.V());
			}
			else if (config.u("SSLCipherStrength")) {
				if (config.Y()) {
					int number = GetCipherStrength();
					return number.ToString() ?? "";
				}
				SetCipherStrength(config.x());
			}
			else if (config.u("SSLEnabledProtocols")) {
				if (config.Y()) {
					int number = GetEnabledProtocols();
					return number.ToString() ?? "";
				}
				SetEnabledProtocols(config.x());
			}
			else if (config.u("SSLClientMode")) {
				if (config.Y()) {
					bool flag = GetSslClientMode();
					return flag.ToString() ?? "";
				}
				SetSslClientMode(config.d());
			}
			else if (config.u("SSLKeyLogFile")) {
				if (config.Y()) {
					return sslKeyLogFile;
				}
				sslKeyLogFile = config.V();
			}
			else if (config.u("UseDefaultCredentials")) {
				if (config.Y()) {
					bool flag = GetUseDefaultCredentials();
					return flag.ToString() ?? "";
				}
				SetUseDefaultCredentials(config.d());
			}
			else if (config.u("AcceptAnyServerCert")) {
				if (config.Y()) {
					bool flag = GetAcceptAnyServerCert();
					return flag.ToString() ?? "";
				}
				SetAcceptAnyServerCert(config.d());
			}
			else if (config.u("SSLEnableRenegotiation")) {
				if (config.Y()) {
					bool flag = GetEnableRenegotiation();
					return flag.ToString() ?? "";
				}
				SetEnableRenegotiation(config.d());
			}
			else if (config.u("ExtendedProtection")) {
				if (config.Y()) {
					return extendedProtection.ToString() ?? "";
				}
				extendedProtection = config.d();
			}
			else if (config.u("FirewallAutoDetect")) {
				// Each firewall branch recreates firewallSettings when SetFirewallSettings stored
				// null, so no firewall value is read from or written to a null object.
				if (firewallSettings == null) {
					firewallSettings = new FirewallSettings();
				}
				if (config.Y()) {
					bool flag = firewallSettings.w();
					return flag.ToString() ?? "";
				}
				firewallSettings.Y(config.d());
			}
			else if (config.u("FirewallType")) {
				if (firewallSettings == null) {
					firewallSettings = new FirewallSettings();
				}
				if (config.Y()) {
					int number = firewallSettings.A();
					return number.ToString() ?? "";
				}
				firewallSettings.A(config.x());
			}
			else if (config.u("FirewallHost")) {
				if (firewallSettings == null) {
					firewallSettings = new FirewallSettings();
				}
				if (config.Y()) {
					return firewallSettings.k();
				}
				firewallSettings.k(config.V());
			}
			else if (config.u("FirewallPort")) {
				if (firewallSettings == null) {
					firewallSettings = new FirewallSettings();
				}
				if (config.Y()) {
					int number = firewallSettings.N();
					return number.ToString() ?? "";
				}
				firewallSettings.N(config.x());
			}
			else if (config.u("FirewallUser")) {
				if (firewallSettings == null) {
					firewallSettings = new FirewallSettings();
				}
				if (config.Y()) {
					return firewallSettings.q();
				}
				firewallSettings.q(config.V());
			}
			else if (config.u("FirewallPassword")) {
				if (firewallSettings == null) {
					firewallSettings = new FirewallSettings();
				}
				if (config.Y()) {
					return firewallSettings.S();
				}
				firewallSettings.S(config.V());
			}
			else if (config.u("FirewallTunnelDigestAuthURI")) {
				if (firewallSettings == null) {
					firewallSettings = new FirewallSettings();
				}
				if (config.Y()) {
					return firewallSettings.H();
				}
				firewallSettings.M(config.j());
			}
			else if (config.u("FirewallAuthorization")) {
				if (firewallSettings == null) {
					firewallSettings = new FirewallSettings();
				}
				if (config.Y()) {
					return firewallSettings.t();
				}
				firewallSettings.t(config.V());
			}
			else if (config.u("CloseStreamAfterTransfer")) {
				if (config.Y()) {
					return closeStreamAfterTransfer.ToString() ?? "";
				}
				closeStreamAfterTransfer = config.d();
			}
			else if (config.u("UseSystemSSPI")) {
				if (config.Y()) {
					return useSystemSspi.ToString() ?? "";
				}
				useSystemSspi = config.d();
			}
			else if (config.u("KerberosSPN")) {
				if (config.Y()) {
					return kerberosSpn;
				}
				kerberosSpn = config.V();
			}
			else if (config.u("TCPKeepAlive")) {
				if (config.Y()) {
					bool flag = GetTcpKeepAlive();
					return flag.ToString() ?? "";
				}
				SetTcpKeepAlive(config.d());
			}
			else if (config.u("KeepAliveTime")) {
				if (config.Y()) {
					int number = GetKeepAliveTime();
					return number.ToString() ?? "";
				}
				SetKeepAliveTime(config.x());
			}
			else if (config.u("KeepAliveInterval")) {
				if (config.Y()) {
					int number = GetKeepAliveInterval();
					return number.ToString() ?? "";
				}
				SetKeepAliveInterval(config.x());
			}
			else if (config.u("LingerTime")) {
				if (config.Y()) {
					int number = GetLingerTime();
					return number.ToString() ?? "";
				}
				SetLingerTime(config.x());
			}
			else if (config.u("Linger")) {
				if (config.Y()) {
					bool flag = GetLinger();
					return flag.ToString() ?? "";
				}
				SetLinger(config.d());
			}
			else if (config.u("NoLMResponseNTLMv1")) {
				if (config.Y()) {
					return noLmResponse.ToString() ?? "";
				}
				noLmResponse = config.d();
			}
			else if (config.u("UseNTLMV2")) {
				if (config.Y()) {
					bool flag = GetUseNtlmV2();
					return flag.ToString() ?? "";
				}
				SetUseNtlmV2(config.d());
			}
			else if (config.u("KerberosKDC")) {
				if (config.Y()) {
					return kerberosKdc;
				}
				kerberosKdc = config.V();
			}
			else if ((config.u("KerberosLog") || config.u("NegotiateLog")) && config.Y()) {
				// Read-only. It returns the authenticator log only when ntlmAuth exists; otherwise
				// the final empty return applies.
				if (ntlmAuth != null) return ntlmAuth.S();
			}
			else if (config.u("HTTPErrorEncoding")) {
				if (config.Y()) {
					return httpErrorEncoding;
				}
				httpErrorEncoding = config.V();
			}
			else if (config.u("ConnectionTimeout")) {
				if (config.Y()) {
					return connectionTimeout.ToString() ?? "";
				}
				connectionTimeout = config.x();
			}
			else if (config.u("CACertFilePaths")) {
				if (config.Y()) {
					return caCertFilePaths ?? "";
				}
				caCertFilePaths = config.j();
			}
			else if (config.u("TLS13SignatureAlgorithms")) {
				if (config.Y()) {
					return tls13SignatureAlgorithms;
				}
				tls13SignatureAlgorithms = InternalSslContext.GF(config.V());
			}
			else if (config.u("TLS13KeyShareGroups")) {
				if (config.Y()) {
					return tls13KeyShareGroups;
				}
				// The TLS 1.3 group lists pass through InternalSslContext.XO with true, and the
				// TLS 1.2 list with false.
				tls13KeyShareGroups = InternalSslContext.XO(config.V(), true);
			}
			else if (config.u("TLS13SupportedGroups")) {
				if (config.Y()) {
					return tls13SupportedGroups;
				}
				tls13SupportedGroups = InternalSslContext.XO(config.V(), true);
			}
			else if (config.u("TLS12SupportedGroups")) {
				if (config.Y()) {
					return tls12Groups;
				}
				tls12Groups = InternalSslContext.XO(config.V(), false);
			}
			else if (config.u("LogSSLPackets")) {
				if (config.Y()) {
					return logSslPackets.ToString() ?? "";
				}
				logSslPackets = config.d();
			}
			else if (config.u("SSLDebugEnabled")) {
				if (config.Y()) {
					return sslDebugEnabled.ToString() ?? "";
				}
				sslDebugEnabled = config.d();
			}
			else if (config.u("ProxyExceptionsList")) {
				if (config.Y()) {
					return GetProxyExceptions();
				}
				SetProxyExceptions(config.j());
			}
			else if (config.u("MaskSensitive")) {
				if (config.Y()) {
					bool flag = GetMaskSensitive();
					return flag.ToString() ?? "";
				}
				SetMaskSensitive(config.d());
			}
			else if (config.u("AllowPlatformAES")) {
				if (config.Y()) {
					return allowPlatformAes.ToString() ?? "";
				}
				allowPlatformAes = config.d();
			}
			else if (config.u("ReduceMemoryAllocation")) {
				if (config.Y()) {
					return reduceMemoryAllocation.ToString() ?? "";
				}
				reduceMemoryAllocation = config.d();
			}
			else if (config.u("CACerts") || config.u("SSLCACerts")) {
				if (config.Y()) {
					return caCerts;
				}
				caCerts = config.j();
			}
			else if (config.u("SSLServerCACerts")) {
				if (config.Y()) {
					return serverCaCerts;
				}
				serverCaCerts = config.j();
			}
			else if (config.u("SSLExcludedCACerts")) {
				if (config.Y()) {
					return certConfig.P;
				}
				certConfig.P = config.j();
			}
			else if (config.u("CheckCRL") || config.u("SSLCheckCRL")) {
				if (config.Y()) {
					return certConfig.u.ToString() ?? "";
				}
				certConfig.u = config.x();
			}
			else if (config.u("CheckOCSP") || config.u("SSLCheckOCSP")) {
				if (config.Y()) {
					return certConfig.O.ToString() ?? "";
				}
				certConfig.O = config.x();
			}
			else if (config.u("RemoteHostIP") && config.Y()) {
				return GetRemoteHostIp();
			}
			else if (config.Y() && (config.u("SSLNegotiatedVersion") || config.u("SSLNegotiatedCipher")
				                    || config.u("SSLNegotiatedCipherEncAlg") || config.u("SSLNegotiatedCipherSuite")
				                    || config.u("SSLNegotiatedKeySize") || config.u("SSLNegotiatedKeyExchange") || config.u("SSLNegotiatedKeyExchangeSize"))) {
				// Read-only values looked up in the table from socketCore's TcpConnection.
				// SSLNegotiatedCipherEncAlg is answered from the SSLNegotiatedCipher entry, and a
				// missing table or key gives an empty string.
				Hashtable negotiated = null;
				if (socketCore != null) negotiated = ((TcpConnection)socketCore).u();
				if (negotiated == null) return "";
				if (config.u("SSLNegotiatedCipherEncAlg") && negotiated.ContainsKey("SSLNegotiatedCipher")) return (string) SystemHelper.SyncGet(negotiated, "SSLNegotiatedCipher");
				if (!negotiated.ContainsKey(config.l())) return "";
				return (string) SystemHelper.SyncGet(negotiated, config.l());
			}
			else if (config.u("IgnoreUnsupportedTLSVersions")) {
				if (config.Y()) return ignoreUnsupportedTlsVersions.ToString() ?? "";
				ignoreUnsupportedTlsVersions = config.d();
			}
			else if (config.u("SSLUseExtendedMasterSecret")) {
				if (config.Y()) return certConfig.t.ToString() ?? "";
				certConfig.t = config.d();
			}
			else if (config.u("SSLRequireReuseSSLSession")) {
				if (config.Y()) return certConfig.f.ToString() ?? "";
				certConfig.f = config.d();
			}
			else {
				return base.XD(config);
			}
			// Reached after every write, and after a read-only name that had nothing to return.
			return "";
		}

		internal void SetBlocking(bool value) {
			socketCore.SetSecure(value);
		}

		internal bool IsBlocking() {
			return socketCore.GetIsScanning();
		}

		internal bool GetTimeout() {
			return socketCore.GetIsReliable();
		}

		internal void SetForceDisconnect(bool value) {
			socketCore.SetSubscribed(value);
		}

		public virtual void SetConnectionTimeout(int value) {
			connectionTimeout = value;
		}

		public virtual int GetConnectionTimeout() {
			return connectionTimeout;
		}

		public string GetTls12Groups() {
			return tls12Groups;
		}

		public void SetTls12Groups(string value) {
			tls12Groups = value;
		}

		public string MarkWriteStart() {
			return tls13SignatureAlgorithms;
		}

		public void SetTls13SignatureAlgorithms(string value) {
			tls13SignatureAlgorithms = value;
		}

		public string GetTls13KeyShareGroups() {
			return tls13KeyShareGroups;
		}

		public void SetTls13KeyShareGroups(string value) {
			tls13KeyShareGroups = value;
		}

		public string GetTls13SupportedGroups() {
			return tls13SupportedGroups;
		}

		public void SetTls13SupportedGroups(string value) {
			tls13SupportedGroups = value;
		}

		public string GetServerCaCerts() {
			return serverCaCerts;
		}

		public void SetServerCaCerts(string value) {
			serverCaCerts = value;
		}

		public bool GetAllowWeakDhKeys() {
			return allowWeakDhKeys;
		}

		public void SetAllowWeakDhKeys(bool value) {
			allowWeakDhKeys = value;
		}

		public void SetUseNtlmV2(bool value) {
			useNtlmV2 = value;
		}

		public bool GetUseNtlmV2() {
			return useNtlmV2;
		}

		public void SetUseIPv6(bool value) {
			socketCore.SetAcceptAll(value);
		}

		public bool GetUseIPv6() {
			return socketCore.GetNotifyOnChange();
		}

		public void SetSocketOption(int value) {
			socketCore.SetPriority(value);
		}

		public string GetHttpErrorEncoding() {
			return httpErrorEncoding;
		}

		public void SetMaskSensitive(bool value) {
			maskSensitive = value;
		}

		public virtual bool GetMaskSensitive() {
			return maskSensitive;
		}

		public string GetSslKeyLogFile() {
			return sslKeyLogFile;
		}

		public void SetSslKeyLogFile(string value) {
			sslKeyLogFile = value;
		}

		public CertificateConfig GetCertConfig() {
			return certConfig;
		}

		public void SetCertConfig(CertificateConfig value) {
			certConfig = value;
		}

		internal override void RestoreMasterThread() {
			base.RestoreMasterThread();
			if (MasterThread == null) {
				eventDispatcher.u();
			}
		}

		/// <summary>
		/// After the base wait, a connected link with PendingBytes and LastWriteTicks set is closed
		/// once LastWriteTicks + PendingBytes * TimeoutMultiplier is no longer ahead of
		/// BufferUtil.IQ(). For example, LastWriteTicks 10000, PendingBytes 3 and a multiplier of
		/// 1000 give 13000, so a reading of 13200 leaves remaining at -200 and closes the link.
		/// </summary>
		internal override void WaitForTimeout(int timeout) {
			try {
				base.WaitForTimeout(timeout);
				// check for connection timeout
				if (PendingBytes > 0 && LastWriteTicks > 0 && IsConnected()) {
					long remaining = LastWriteTicks + PendingBytes * TimeoutMultiplier - BufferUtil.IQ();
					if (!(remaining > 0)) {
						ProcessConnection(false, false);
					}
				}
			} finally {
				// On MasterThread, the finally block also clears socketCore's subscription under
				// the lock and runs eventDispatcher.u() and FN(), even when the wait threw.
				if (SystemHelper.CurrentThread() == MasterThread) { // called from the event proxy thread
					lock (crr) {
						socketCore.ClearSubscription();
					}
					eventDispatcher.u();
					FN();
				}
			}
		}

		/// <summary>
		/// Waits in slices of 20 while the link stays connected or firewallSettings.Y() holds, for
		/// at most Timeout * TimeoutMultiplier. Timeout 5 with a multiplier of 1000 allows 250
		/// slices, and Timeout 0 skips the loop entirely.
		/// </summary>
		protected internal void WaitForSendCompletion() {
			int remaining = ((ComponentBase)this).GetTimeout() * TimeoutMultiplier;
			while (remaining > 0 && (IsConnected() || (firewallSettings != null && firewallSettings.Y()))) {
				lock (crr) {
					SystemHelper.WaitMonitor(crr, 20);
				}
				remaining -= 20;
				if (SystemHelper.CurrentThread() == MasterThread) { // called from the event proxy thread
					lock (crr) {
						socketCore.ClearSubscription();
					}
					eventDispatcher.u();
				}
			}
		}

		public bool GetCloseStreamAfterTransfer() {
			return closeStreamAfterTransfer;
		}

		public void SetCloseStreamAfterTransfer(bool value) {
			closeStreamAfterTransfer = value;
		}

		public bool GetSingleLineMode() {
			return singleLineMode;
		}

		/// <summary>
		/// The flag is stored even when not connected; RestoreLineSettings pushes it to socketCore
		/// when the connection completes.
		/// </summary>
		public void SetSingleLineMode(bool value) {
			lock (crr) {
				singleLineMode = value;
				if (value && autoPause) {
					SetReadEnabled(false);
				}
				bool connected = this.connectionState == 2;
				if (connected) {
					socketCore.SetRequireAuth(value);
				}
			}
		}

		/// <summary>
		/// Allowed only while disconnected or disconnecting, because it decides which SOCKS5
		/// command SendSocks5Command sends.
		/// </summary>
		public void SetResolveOnProxy(bool value) {
			lock (crr) {
				if (connectionState == 0 || connectionState == 3) {
					resolveOnProxy = value;
				}
				else {
					throw new BleException(211, "Action impossible in control's present state.");
				}
			}
		}

		public bool GetResolveOnProxy() {
			return resolveOnProxy;
		}

		public void SetProxyExceptions(string value) {
			proxyExceptions = value;
		}

		public string GetProxyExceptions() {
			return proxyExceptions;
		}

		public virtual string GetKerberosSpn() {
			return kerberosSpn;
		}

		/// <summary>
		/// base.H() is the same test that makes GetSslProviderName report Internal and makes
		/// NegotiateSsl build an InternalSslContext, so each TLS path keeps its own flag.
		/// </summary>
		public bool GetIncludeCertChain() {
			return base.H() ? includeCertChainInternal : includeCertChain;
		}

		public void SetIncludeCertChain(bool value) {
			if (base.H())
				includeCertChainInternal = value;
			else
				includeCertChain = value;
		}

		/// <summary>
		/// Copies only the two certificate-chain flags; nothing else is taken from the other
		/// instance.
		/// </summary>
		public void CopyFrom(TcpConnection2 control) {
			includeCertChain = control.includeCertChain;
			includeCertChainInternal = control.includeCertChainInternal;
		}

		public bool GetReuseSslSession() {
			return reuseSslSession;
		}

		public void SetReuseSslSession(bool value) {
			reuseSslSession = value;
		}

		/// <summary>
		/// Refused while connecting or connected. OnLocalChanged runs only for a real change, so
		/// setting the same value again is silent.
		/// </summary>
		public virtual void SetProxyType(int value) {
			lock (crr) {
				if (connectionState == 1 || connectionState == 2) {
					throw new BleException(212, "Action impossible while connected.");
				}
				if (value != proxyType) {
					proxyType = value;
					OnLocalChanged();
				}
			}
		}

		public virtual int GetProxyType() {
			return proxyType;
		}

		public bool IsProxyEnabled() {
			return !(proxyType == 3);
		}

		/// <summary>
		/// Runs at every open. proxyType 0 becomes 1, so 0 and 1 both negotiate TLS right after the
		/// tunnel, while other values pass through unchanged.
		/// </summary>
		internal virtual void UpdateEffectiveProxy() {
			effectiveProxyMode = proxyType == 0 ? 1 : proxyType;
		}

		public bool GetSslClientMode() {
			return sslClientMode;
		}

		public void SetSslClientMode(bool value) {
			sslClientMode = value;
		}

		public bool GetEnableRenegotiation() {
			return enableRenegotiation;
		}

		public void SetEnableRenegotiation(bool value) {
			enableRenegotiation = value;
		}

		public void SetAllowPlatformAes(bool value) {
			allowPlatformAes = value;
		}

		public bool GetAllowPlatformAes() {
			return allowPlatformAes;
		}

		public bool GetUseDefaultCredentials() {
			return useDefaultCredentials;
		}

		public void SetUseDefaultCredentials(bool value) {
			useDefaultCredentials = value;
		}

		public virtual void SetClientCertificate(Certificate value) {
			clientCertificate = value;
		}

		public virtual Certificate GetClientCertificate() {
			return clientCertificate;
		}

		public Certificate GetSelectedCertificate() {
			return clientCertificate;
		}

		public virtual Certificate GetServerCertificate() {
			return serverCertificate;
		}

		public int GetSslProvider() {
			return sslProvider;
		}

		/// <summary>
		/// The checks run in order: an unchanged value returns before any check, 1 is refused while
		/// EmptyBytes.f is false, and values outside 0 to 2 are refused. EmptyBytes.f is static and
		/// set by SetSslProviderName, so it is shared by every instance.
		/// </summary>
		public void SetSslProvider(int value) {
			if (value == sslProvider) return;
			if (!EmptyBytes.f && value == 1)
				throw new BleException(202, "The value set for SSLProvider is not compatible with the value set for UseInternalSecurityAPI");
			if (value < 0 || value > 2)
				throw new BleException(202, "Invalid value for SSLProvider");
			sslProvider = value;
		}

		/// <summary>
		/// null clears the certificate without checks. Otherwise the certificate must carry a
		/// private key, must not come from a remote store, and needs a native handle unless it
		/// belongs to the internal API.
		/// </summary>
		public virtual void SetServerCertificate(Certificate value) {
			if (value != null) {
				if (!value.HasPrivateKey()) {
					throw new BleException(223, "SSLCert must have a private key.");
				}
				if (value.IsRemoteStore()) {
					throw new BleException(702, "PKCS11 certificates are not yet supported for this operation.");
				}
				if (!value.IsInternalApi() && value.GetHandle() == System.IntPtr.Zero) {
					throw new BleException(281, "SSLCert must have an X509 certificate.");
				}
			}
			serverCertificate = value;
		}

		public void SetProviderName(string value) {
			lock (crr) {
				providerName = DataUtil.k(value);
			}
		}

		/// <summary>
		/// The wildcard * is reported as the platform provider's display name; any other value is
		/// returned as stored.
		/// </summary>
		public string GetProviderName() {
			if (providerName.Equals("*")) {
				return "Microsoft Unified Security Protocol Provider";
			}
			return providerName;
		}

		/// <summary>
		/// Internal clears the static EmptyBytes.f for every instance, and InternalThisInstance
		/// calls w(true) on this instance alone; both return before providerName is touched. Any
		/// other name sets EmptyBytes.f and becomes providerName.
		/// </summary>
		public void SetSslProviderName(string value) {
			lock (crr) {
				if (DataUtil.Jk(value, "Internal")) {
					EmptyBytes.f = false;
					return;
				}
				if (DataUtil.Jk(value, "InternalThisInstance")) {
					((EmptyBytes) this).w(true);
					return;
				}
				EmptyBytes.f = true;
				SetProviderName(value);
			}
		}

		public string GetSslProviderName() {
			if (base.H()) return "Internal"; else return GetProviderName();
		}

		public void SetAcceptAnyServerCert(bool value) {
			acceptAnyServerCert = value;
		}

		public bool GetAcceptAnyServerCert() {
			return acceptAnyServerCert;
		}

		public virtual void OnSecureChanged(bool value) {
		}

		public virtual bool CanUseSecureLayer() {
			return false;
		}

		public virtual Certificate GetLocalCertificate() {
			return receivedCertificate;
		}

		public void SetCipherStrength(int value) {
			cipherStrength = value;
		}

		public int GetCipherStrength() {
			return cipherStrength;
		}

		public string GetSslAlgorithmList() {
			return sslAlgorithmList;
		}

		public void SetSslAlgorithmList(string value) {
			sslAlgorithmList = value;
		}

		/// <summary>
		/// Bit value 2 of crs is set only when both bits of 12288 are present; -3 is the complement
		/// of 2, so otherwise only that bit is cleared. The default 4032 shares no bits with 12288
		/// and clears it, while 16320 (4032 + 12288) sets it.
		/// </summary>
		public void SetEnabledProtocols(int value) {
			if ((value & 12288) == 12288) {
				crs |= 2;
			}
			else {
				crs &= -3;
			}
			enabledProtocols = value;
		}

		public int GetEnabledProtocols() {
			return enabledProtocols;
		}

		public void SetSecurityFlags(int value) {
			securityFlags = value;
		}

		public int GetSecurityFlags() {
			return securityFlags;
		}

		/// <summary>
		/// Any exception from CFLib counts as not available, so callers never see it.
		/// </summary>
		public static bool IsCfAvailable() {
			try {
				return CFLib.IsCFAvailable();
			} catch (Exception) {
				return false;
			}
		}

		/// <summary>
		/// Exceptions are swallowed, and host and port keep their incoming values;
		/// DetectSystemProxy treats an empty host or a port of -1 as no proxy found.
		/// </summary>
		public static void GetMacProxy(string url, ref string host, ref int port) {
			try {
				CFLib.GetMacProxy(url, ref host, ref port);
			} catch (Exception) {
			}
		}

		public static bool TryParseCipher(string name, ref uint value) {
			return NativeSecurity.i(name, ref value);
		}

		public void SetCertificateHandler(CertificateValidator value) {
			certificateValidator = value;
		}

		/// <summary>
		/// Allowed only in state 0, which is stricter than the host and port setters that also
		/// accept state 3.
		/// </summary>
		public virtual void SetSocket(Socket socket) {
			lock (crr) {
				if (connectionState != 0) {
					throw new BleException(211, "Action impossible in control's present state.");
				}
				socketCore.SetTag((object)socket);
			}
		}

		public virtual void ConnectDefault() {
			Connect(GetRemoteHost(), GetRemotePort());
		}

		/// <summary>
		/// Host and port are stored first, so their state checks can throw before
		/// ChangeConnection's own checks run.
		/// </summary>
		public virtual void Connect(string host, int port) {
			SetRemoteHost(host);
			SetRemotePort(port);
			ChangeConnection(true);
		}

		public virtual void Disconnect() {
			ChangeConnection(false);
		}

		/// <summary>
		/// Setting response to null makes ProcessIncomingData gather the next bytes into
		/// inputBuffer. Reading is then enabled, and the call waits until a line, or
		/// expectedResponseLength bytes, arrive. If the link drops meanwhile, cro is thrown when
		/// set, else error 32000.
		/// </summary>
		internal string SendCommand(int length, string encoding) {
			if (connectionState != 2) {
				throw new BleException(1117, "Action impossible while not connected.");
			}
			expectedResponseLength = length;
			responseEncoding = encoding;
			response = null;
			inputBuffer.S();
			inputBuffer.N(ResponseReader.r());
			SetReadEnabled(true);
			while (response == null) {
				if (!IsConnected()) {
					throw cro == null ? new BleException(32000, "Connection closed.") : cro;
				}
				WaitRemaining();
			}
			// Reset so that later data is not taken as a sized reply. response stays set, so the
			// normal outputStream path resumes.
			expectedResponseLength = 0;
			responseEncoding = null;
			return response;
		}

		public virtual void SendData(byte[] data) {
			WriteAll(data);
		}

		public virtual void SendDataRaw(byte[] data) {
			WriteAll(data);
		}

		public virtual void SendBuffered(byte[] data, int offset, int count) {
			WriteBuffer(data, offset, count);
		}

		public virtual void SendText(string text) {
			WriteAll(DataUtil.JC(text, FF()));
		}

		public virtual FirewallSettings GetFirewallSettings() {
			return firewallSettings;
		}

		/// <summary>
		/// A clone is stored, so later changes by the caller do not reach this connection; if Clone
		/// throws, the caller's own object is kept. The stored object gets o(false), and null turns
		/// proxy use off.
		/// </summary>
		public virtual void SetFirewallSettings(FirewallSettings value) {
			lock (crr) {
				if (connectionState == 0 || connectionState == 3) {
					if (value != null) {
						try {
							firewallSettings = (FirewallSettings) value.Clone();
						} catch (Exception) {
							firewallSettings = value;
						}
						firewallSettings.o(false);
					}
					else {
						firewallSettings = null;
					}
				}
				else {
					throw new BleException(211, "Action impossible in control's present state.");
				}
			}
		}

		public byte[] GetFirewallData() {
			return firewallData;
		}

		/// <summary>
		/// Copies count bytes from offset into a new array, so the caller may reuse its buffer;
		/// null stores the empty array. The bytes follow the first CONNECT request of the basic,
		/// NTLM and digest exchanges.
		/// </summary>
		public void SetFirewallData(byte[] data, int offset, int count) {
			lock (crr) {
				if ((connectionState == 0) || (connectionState == 3)) {
					if (data == null) {
						firewallData = EmptyBytes.h;
					}
					else {
						firewallData = new byte[count];
						BufferUtil.H((Array)data, offset, (Array)firewallData, 0, count);
					}
				}
				else {
					throw new BleException(211, "Action impossible in control's present state.");
				}
			}
		}

		public void SetFirewallBytes(byte[] data) {
			SetFirewallData(data, 0, (data == null) ? 0 : data.Length);
		}

		/// <summary>
		/// Keeps the raw value for GetLocalHost and passes the DataUtil.k form to socketCore.
		/// </summary>
		public virtual void SetLocalHost(string value) {
			lock (crr) {
				if ((connectionState == 0) || (connectionState == 3)) {
					localHost = value;
					socketCore.SetUserName(DataUtil.k(value));
				}
				else {
					const string message = "Cannot change the LocalHost at this time. A connection is in progress.";
					throw new BleException(107, message);
				}
			}
		}

		/// <summary>
		/// While connected, a non-empty localHost wins, including an address learned from a SOCKS5
		/// BIND reply; otherwise socketCore's value is returned.
		/// </summary>
		public virtual string GetLocalHost() {
			lock (crr) {
				return connectionState == 2 && localHost.Length > 0 ? localHost : socketCore.GetUserName();
			}
		}

		/// <summary>
		/// Unlike SetLocalHost, this leaves the localPort field alone; that field is written only
		/// by the SOCKS5 BIND path.
		/// </summary>
		public virtual void SetLocalPort(int value) {
			lock (crr) {
				if ((connectionState == 0) || (connectionState == 3)) {
					socketCore.SetTimeout(value);
				}
				else {
					const string message = "Cannot change the LocalPort at this time. A connection is in progress.";
					throw new BleException(106, message);
				}
			}
		}

		public virtual int GetLocalPort() {
			lock (crr) {
				return connectionState == 2 && localPort != 0 ? localPort : socketCore.GetTimeout();
			}
		}

		public virtual void SetRemoteHost(string value) {
			lock (crr) {
				if ((connectionState == 0) || (connectionState == 3)) {
					remoteHost = DataUtil.k(value);
				}
				else {
					const string message = "Cannot change the RemoteHost at this time. A connection is in progress.";
					throw new BleException(101, message);
				}
			}
		}

		public virtual string GetRemoteHost() {
			return remoteHost;
		}

		/// <summary>
		/// Any error from socketCore becomes an empty string.
		/// </summary>
		public string GetRemoteHostIp() {
			try {
				if (socketCore != null) {
					return socketCore.GetDescription();
				}
			} catch (Exception) {
			}
			return "";
		}

		public void SetRemotePort(int value) {
			lock (crr) {
				if ((connectionState == 0) || (connectionState == 3)) {
					remotePort = value;
				}
				else {
					const string message = "Cannot change the RemotePort at this time. A connection is in progress.";
					throw new BleException(100, message);
				}
			}
		}

		public virtual int GetRemotePort() {
			return remotePort;
		}

		public int GetBoundPort() {
			lock (crr) {
				return socketCore.GetPort();
			}
		}

		public virtual string GetSocketHost() {
			lock (crr) {
				return socketCore.GetProfile();
			}
		}

		public virtual void SetBtAuthenticate(bool value) {
			lock (crr) {
				socketCore.SetEnabled(value);
			}
		}

		public virtual bool GetBtAuthenticate() {
			lock (crr) {
				return socketCore.GetEnabled();
			}
		}

		public virtual void SetBtEncrypt(bool value) {
			lock (crr) {
				socketCore.SetAutoReconnect(value);
			}
		}

		public virtual bool GetBtEncrypt() {
			lock (crr) {
				return socketCore.GetAutoReconnect();
			}
		}

		public virtual void SetBtMtu(int value) {
			lock (crr) {
				socketCore.SetMtu(value);
			}
		}

		public virtual int GetBtMtu() {
			lock (crr) {
				return socketCore.GetMtu();
			}
		}

		public virtual void SetBtMtuMax(int value) {
			lock (crr) {
				socketCore.SetScanInterval(value);
			}
		}

		public virtual int GetBtMtuMax() {
			lock (crr) {
				return socketCore.GetScanInterval();
			}
		}

		public virtual void SetBtMtuMin(int value) {
			lock (crr) {
				socketCore.SetScanWindow(value);
			}
		}

		public virtual int GetBtMtuMin() {
			lock (crr) {
				return socketCore.GetScanWindow();
			}
		}

		/// <summary>
		/// Adds an SSL reset to the base reset; ChangeConnection calls it when it starts the timer.
		/// </summary>
		internal override void ResetState() {
			base.ResetState();
			sslState = 0;
		}

		/// <summary>
		/// A timer is used when Timeout is set, or when opening with connectionTimeout set. It is
		/// started here only if no outer call already started one (TimeoutStartTicks is 0). Only
		/// that starting call clears TimeoutStartTicks and restores MasterThread in the finally
		/// block, so nested calls share one deadline.
		/// </summary>
		public virtual void ChangeConnection(bool open) {
			lock (crr) {
				bool timed = base.Timeout > 0 || (open && connectionTimeout > 0);
				bool startTimer = timed && TimeoutStartTicks == 0;

				if (open) {
					// Opening is refused while connecting or connected; a link in state 3 may be
					// reopened.
					if (connectionState == 1) {
						throw new BleException(1105, "Already connecting. If you want to reconnect, close the current connection first.");
					}
					if (connectionState == 2) {
						throw new BleException(104, "Already connected. If you want to reconnect, close the current connection first.");
					}
					// ResetState also clears sslState, so both branches begin with sslState 0.
					if (startTimer) {
						ResetState();
					}
					else {
						sslState = 0;
					}
				}

				try {
					ProcessConnection(open, timed);
				} finally {
					if (startTimer) {
						TimeoutStartTicks = 0;
						if (SynchronizeEvents) {
							RestoreMasterThread();
						}
					}
				}
			}
		}

		/// <summary>
		/// For a blocking open with connectionTimeout above 0, Timeout is swapped for
		/// connectionTimeout and restored in the finally block, along with the start time when
		/// AbsoluteTimeout is set. With Timeout 60 and connectionTimeout 10, the open gets 10 and
		/// Timeout reads 60 again afterwards. A blocking close with Timeout set starts its own
		/// timer.
		/// </summary>
		internal virtual void ProcessConnection(bool open, bool wait) {
			int savedTimeout = base.Timeout;
			long savedStart = TimeoutStartTicks;
			bool restore = false;
			if (open & wait) {
				if (connectionTimeout > 0) {
					base.Timeout = connectionTimeout;
					restore = true;
				}
				if (base.Timeout > 0) ResetState();
			}
			else if (!open & wait && base.Timeout > 0) {
				StartTimeout();
			}
			try {
				if (open) {
					UpdateEffectiveProxy();
					ValidateProtocols();
					// Proxy auto-detection runs only while the link is down and FirewallAutoDetect
					// (firewallSettings.w()) is on. When ProxyConfigReader.S is true for the
					// target, FirewallType is set to 0 instead of detecting.
					if (!IsConnected() && firewallSettings != null && firewallSettings.w() && !firewallSettings.M()) {
						if (!ProxyConfigReader.S(remoteHost, remotePort, (string)null)) {
							DetectSystemProxy();
						}
						else {
							firewallSettings.A(0);
						}
					}
					// Matching against ProxyExceptionsList is redone on every open, and its
					// negation is handed to firewallSettings.e.
					bool excluded = ProxyConfigReader.G(GetProxyExceptions(), remoteHost, remotePort, (string)null);
					if (firewallSettings != null) {
						firewallSettings.e(!excluded);
					}
					// socketCore is handed the proxy's host and port when UsesFirewall holds, and
					// the remote ones otherwise.
					if (UsesFirewall()) {
						socketCore.SetDescription(firewallSettings.k());
						socketCore.SetMaxRetries(firewallSettings.N());
					}
					else {
						socketCore.SetDescription(remoteHost);
						socketCore.SetMaxRetries(remotePort);
					}
					// Prepares a fresh attempt: the previous negotiated protocol is cleared, the
					// state becomes connecting, and the proxy step and input buffer are reset
					// before socketCore starts.
					negotiatedProtocol = "";
					connectionState = 1;
					proxyState = 0;
					inputBuffer.S();
					j(null);
					socketCore.SetNotifyRequested(true);
				}
				else { // closing
					// Closing an idle link only resets socketCore and returns, leaving the state
					// at 0.
					if (connectionState == 0) {
						socketCore.SetFlags(false, false);
						return;
					}
					connectionState = 3;
				}

				// previousState holds 1 for an open or 3 for a close; the blocking loop below
				// waits for a callback to move connectionState away from it.
				connectMode = wait ? 1 : 2;
				int previousState = connectionState;
				try {
					socketCore.SetFlags(open, wait);
				}
				catch (BleException ex) {
					// A failing start returns the state to 0 before rethrowing, so the next
					// Connect is not refused as already connecting.
					connectionState = 0;
					throw ex;
				}
				// In blocking mode, WaitRemaining repeats until connectionState changes and no SSL
				// negotiation is running. A wait error forces state 0 and a socket reset, and
				// raises OnConnectFailed only if the link had reached state 2.
				if (connectMode == 1) {
					while (previousState == connectionState || sslNegotiating) {
						try {
							WaitRemaining();
						} catch (BleException ex) {
							bool wasConnected = connectionState == 2;
							connectionState = 0;
							socketCore.SetFlags(false, false);
							if (wasConnected) OnConnectFailed(ex);
							throw ex;
						}
					}
				}
			} finally {
				if (restore) {
					base.Timeout = savedTimeout;
					if (AbsoluteTimeout) TimeoutStartTicks = savedStart;
				}
			}
		}

		/// <summary>
		/// Where EmptyBytes.N() and CFLib allow, the system settings are asked first for an https
		/// URL, which gives FirewallType 1, and then for a socks URL, which gives 3. Otherwise the
		/// semicolon list from ProxyConfigReader.vv is scanned for socks= and https= entries, and
		/// https wins when both appear. For http=a:80;https=b:8443;socks=c:1080 the https entry
		/// gives port 8443 and type 1.
		/// </summary>
		private void DetectSystemProxy() {
			if (EmptyBytes.N()) {
				if (IsCfAvailable()) {
					string proxyHost = "";
					int proxyPort = -1;
					GetMacProxy("https://" + remoteHost, ref proxyHost, ref proxyPort);
					if (proxyHost.Length > 0 && proxyPort > -1) {
						firewallSettings.k(proxyHost);
						firewallSettings.N(proxyPort);
						firewallSettings.A(1);
						return;
					}
					GetMacProxy("socks://" + remoteHost + ":" + remotePort.ToString(), ref proxyHost, ref proxyPort);
					if (proxyHost.Length > 0 && proxyPort > -1) {
						firewallSettings.k(proxyHost);
						firewallSettings.N(proxyPort);
						firewallSettings.A(3);
						return;
					}
				}
			}

			// When ProxyConfigReader.vh is false, no settings are read and firewallSettings stays
			// as it was.
			if (!ProxyConfigReader.vh(raiseProxyReadErrors)) {
				return;
			}
			Tokenizer tokens = new Tokenizer(ProxyConfigReader.vv(raiseProxyReadErrors), ";");
			string socksHost = "";
			string httpsHost = "";
			int socksPort = -1;
			int httpsPort = -1;
			while (tokens.w()) {
				string entry = tokens.Y();
				int equalsIndex = entry.IndexOf("=", StringComparison.Ordinal);
				int colonIndex = entry.IndexOf(":", StringComparison.Ordinal);
				if (equalsIndex > -1 && colonIndex > -1 && entry.StartsWith("socks=", StringComparison.Ordinal)) {
					socksHost = DataUtil.vv(entry, equalsIndex + 1, colonIndex);
					// The port is the text after the entry's first colon; a non-numeric port makes
					// int.Parse throw out of the open call.
					socksPort = int.Parse(DataUtil.JJ(entry, colonIndex + 1).Trim());
				}
				else if (equalsIndex > -1 && colonIndex > -1 && entry.StartsWith("https=", StringComparison.Ordinal)) {
					httpsHost = DataUtil.vv(entry, equalsIndex + 1, colonIndex);
					httpsPort = int.Parse(DataUtil.JJ(entry, colonIndex + 1).Trim());
				}
			}
			if (httpsHost.Length > 0 && httpsPort > -1) {
				firewallSettings.k(httpsHost);
				firewallSettings.N(httpsPort);
				firewallSettings.A(1);
			}
			else if (socksHost.Length > 0 && socksPort > -1) {
				firewallSettings.k(socksHost);
				firewallSettings.N(socksPort);
				firewallSettings.A(3);
			}
		}

		public void SetSuppressEvents(bool value) {
			suppressEvents = value;
		}

		public bool IsDisconnected() {
			return connectionState == 0;
		}

		public virtual bool IsConnected() {
			return connectionState == 2;
		}

		public bool IsDisconnecting() {
			return connectionState == 3;
		}

		public virtual void Pause() {
			SetReadEnabled(false);
		}

		public virtual void Resume() {
			SetReadEnabled(true);
		}

		/// <summary>
		/// The flag is always stored but reaches socketCore only while connected;
		/// ContinueConnection applies it once the connection completes.
		/// </summary>
		public virtual void SetReadEnabled(bool value) {
			lock (crr) {
				readEnabled = value;
				if (connectionState == 2) {
					socketCore.SetNotifyRequested(value);
				}
			}
		}

		public bool GetReadEnabled() {
			return readEnabled;
		}

		/// <summary>
		/// Applied to socketCore at once only while connected; otherwise RestoreLineSettings
		/// applies it after the proxy and SSL steps.
		/// </summary>
		public void SetEncryptionKey(byte[] value) {
			lock (crr) {
				encryptionKey = DataUtil.N(value);
				if (connectionState == 2) {
					socketCore.SetPayload(encryptionKey);
				}
			}
		}

		public byte[] GetEncryptionKey() {
			return encryptionKey;
		}

		/// <summary>
		/// Only a failure to open the file becomes error 303: read errors inside SendStreamData
		/// become 305, and close errors are ignored. closeStream is passed as true, so the file
		/// stream is closed after the transfer.
		/// </summary>
		public virtual void SendFile(string fileName) {
			try {
				sendingFile = true;
				fileBytesSent = 0;
				SendStreamData((IDataStream) new StreamAdapter((System.IO.Stream) (IDataStream) new FileReadStream(fileName)), true);
			} catch (System.IO.IOException ex) {
				string message = "Could not open file: " + BleException.MessageOf(ex);
				throw new BleException(303, message);
			}
		}

		public void SendStream(IDataStream stream) {
			sendingFile = false;
			SendStreamData(stream, closeStreamAfterTransfer);
		}

		/// <summary>
		/// Refused with 702 when IsBlocking is false and Timeout is 0, because the loop sends
		/// synchronously. Each read fills a buffer of OutBufferSize bytes, or 65536 when that is 0,
		/// and each piece is sent under the lock through SendChunked.
		/// </summary>
		public virtual void SendStreamData(IDataStream stream, bool closeStream) {
			try {
				try {
					if (!socketCore.GetIsScanning() && ((ComponentBase)this).GetTimeout() == 0) {
						throw new BleException(702, "This operation cannot be performed in a non-blocking manner.");
					}
					bool startTimer = base.Timeout > 0 && TimeoutStartTicks == 0;
					if (startTimer) {
						ResetState();
					}
					try {
						byte[] buffer = new byte[GetOutBufferSize() == 0 ? 65536 : GetOutBufferSize()];
						int read = -1;
						while ((read = stream.L(buffer, 0, buffer.Length)) > 0) {
							lock (crr) {
								SendChunked(buffer, 0, read, 1);
								if (sendingFile) {
									fileBytesSent += read;
								}
							}
						}
					} finally {
						if (startTimer) {
							TimeoutStartTicks = 0;
							if (SynchronizeEvents) {
								RestoreMasterThread();
							}
						}
					}
				} catch (System.IO.IOException ex) {
					throw new BleException(305, "Cannot read from stream: " + BleException.MessageOf(ex));
				}
			} finally {
				// The stream is closed even when reading or sending threw, as long as closeStream
				// is true.
				try {
					if (closeStream && stream != null) stream.QR();
				} catch (System.IO.IOException) {
					// the stream may already have been closed by the caller
				}
			}
		}

		public virtual void SetOutputStream(IDataStream stream) {
			outputStream = stream;
		}

		protected internal virtual void TryDisconnect() {
			try {
				ProcessConnection(false, false);
			} catch (BleException) {
			}
		}

		public void WriteAll(byte[] data) {
			if (data == null || data.Length == 0) return;
			WriteBuffer(data, 0, data.Length);
		}

		/// <summary>
		/// Any plain write clears sendingFile, which ends file-progress reporting. null data or a
		/// zero count is ignored even when not connected; otherwise a closed link gives error 1117.
		/// A timer starts only when none is running, as in ChangeConnection.
		/// </summary>
		public virtual void WriteBuffer(byte[] data, int offset, int count) {
			sendingFile = false;

			if ((data == null) || (count == 0)) {
				return;
			}

			lock (crr) {
				if (connectionState == 2) {
					bool startTimer = base.Timeout > 0 && TimeoutStartTicks == 0;
					if (startTimer) {
						ResetState();
					}
					try {
						socketCore.WriteRange(data, offset, count);
					} finally {
						if (startTimer) {
							TimeoutStartTicks = 0;
							if (SynchronizeEvents) {
								RestoreMasterThread();
							}
						}
					}
				}
				else {
					throw new BleException(1117, "Action impossible while not connected.");
				}
			}
		}

		/// <summary>
		/// Splits the range into pieces of at most chunkSize and rechecks the connection before
		/// each one, so a drop midway throws 1117 after the earlier pieces have been written.
		/// 150000 bytes with chunks of 65536 are written as 65536, 65536 and 18928.
		/// </summary>
		internal void WriteChunks(byte[] data, int offset, int count, int flags, int chunkSize) {
			lock (crr) {
				while (count > 0) {
					if (connectionState != 2) {
						throw new BleException(1117, "Action impossible while not connected.");
					}
					int length = count > chunkSize ? chunkSize : count;
					socketCore.WriteBlock(data, offset, length, flags);
					offset += length;
					count -= length;
				}
			}
		}

		internal virtual void SendAll(byte[] data, int flags) {
			WriteChunks(data, 0, data.Length, flags, 65536);
		}

		internal void SendChunked(byte[] data, int offset, int count, int flags) {
			WriteChunks(data, offset, count, flags, 65536);
		}

		/// <summary>
		/// Order matters: not connected gives 0, a running or last file send gives fileBytesSent, a
		/// non-zero Timeout gives 0, and only after that is socketCore.GetMaxWriteLength() asked.
		/// </summary>
		public virtual int GetBytesAvailable() {
			lock (crr) {
				if (connectionState != 2) {
					return 0;
				}
				if (sendingFile) {
					return fileBytesSent;
				}
				if (((ComponentBase)this).GetTimeout() != 0) {
					return 0;
				}
				return socketCore.GetMaxWriteLength();
			}
		}

		public virtual bool IsRequestDone() {
			return requestDone;
		}

		/// <summary>
		/// Proxy exchanges pass their own values to the same socketCore call, and
		/// RestoreLineSettings puts maxLineLength back afterwards.
		/// </summary>
		public void SetMaxLineLength(int value) {
			lock (crr) {
				maxLineLength = value;
				socketCore.SetTxPower(value);
			}
		}

		public int GetMaxLineLength() {
			return maxLineLength;
		}

		public bool GetUseHttpPolicyFile() {
			return socketCore.GetRequireAuth();
		}

		public void SetUseHttpPolicyFile(bool value) {
			lock (crr) {
				socketCore.SetEncryptionRequired(value);
			}
		}

		public void SetLinger(bool value) {
			lock (crr) {
				socketCore.SetDebugMode(value);
			}
		}

		public bool GetLinger() {
			return socketCore.GetIsTxPowerSet();
		}

		public void SetLingerTime(int value) {
			lock (crr) {
				socketCore.SetLatency(value);
			}
		}

		public int GetLingerTime() {
			return socketCore.GetLatency();
		}

		public void SetTcpNoDelay(bool value) {
			lock (crr) {
				socketCore.SetCacheEnabled(value);
			}
		}

		public bool GetTcpNoDelay() {
			return socketCore.GetIsReadOnly();
		}

		public virtual void SetTcpKeepAlive(bool value) {
			lock (crr) {
				socketCore.SetLogEnabled(value);
			}
		}

		public virtual bool GetTcpKeepAlive() {
			return socketCore.GetIsVerbose();
		}

		public void SetKeepAliveTime(int value) {
			lock (crr) {
				socketCore.SetLogLevel(value);
			}
		}

		public int GetKeepAliveTime() {
			return socketCore.GetCacheSize();
		}

		public virtual void SetKeepAliveInterval(int value) {
			lock (crr) {
				socketCore.SetBufferSize(value);
			}
		}

		public virtual int GetKeepAliveInterval() {
			return socketCore.GetLogLevel();
		}

		public virtual void SetInBufferSize(int value) {
			lock (crr) {
				socketCore.SetQueueDepth(value);
			}
		}

		public int GetInBufferSize() {
			return socketCore.GetBufferSize();
		}

		public virtual void SetOutBufferSize(int value) {
			lock (crr) {
				socketCore.SetPayloadLength(value);
			}
		}

		public int GetOutBufferSize() {
			return socketCore.GetQueueDepth();
		}

		internal void SetMaxTransferRate(long value) {
			lock (crr) {
				socketCore.SetTimestamp(value);
			}
		}

		internal long GetMaxTransferRate() {
			return socketCore.GetTimestamp();
		}

		/// <summary>
		/// Timeout above 0 also sets the socketCore flag that the Blocking setting writes, and 0
		/// clears it.
		/// </summary>
		public override void SetTimeout(int value) {
			base.SetTimeout(value);
			socketCore.SetSecure((value > 0));
		}

		/// <summary>
		/// True only when a settings object exists, FirewallType is not 0, and firewallSettings.l()
		/// holds. HandleConnectResult and ProcessIncomingData apply the same test to choose the
		/// proxy path.
		/// </summary>
		public bool UsesFirewall() {
			return firewallSettings != null && firewallSettings.A() != 0 && firewallSettings.l();
		}

		/// <summary>
		/// Empty when DataUtil.hZ is true for the configured value; otherwise one header line
		/// ending in CRLF, added to each CONNECT request.
		/// </summary>
		private string GetUserAgentHeader() {
			string userAgent = firewallSettings.e();
			if (!DataUtil.hZ(userAgent)) {
				return "User-Agent: " + userAgent + "\r\n";
			}
			return "";
		}

		/// <summary>
		/// Builds an HTTP/1.0 CONNECT for remoteHost:remotePort and adds Basic authorization when
		/// FirewallAuthorization is non-empty. For port 443 the first line ends in :443 HTTP/1.0.
		/// firewallData, when present, and then EmptyBytes.Q are sent as separate writes after the
		/// headers.
		/// </summary>
		private void SendBasicConnect() {
			string request = "CONNECT " + remoteHost + ":" + remotePort.ToString() + " HTTP/1.0\r\n";
			string authorization = firewallSettings.t();
			if (authorization.Length > 0) {
				request = request + "Proxy-Authorization: Basic " + authorization + "\r\n";
			}
			request += GetUserAgentHeader();
			SendRaw(DataUtil.hm(request));
			if (firewallData.Length != 0) {
				SendRaw(firewallData);
			}
			SendRaw(EmptyBytes.Q);
		}

		/// <summary>
		/// Until proxyStatusLine is set, incoming data is gathered in proxyBuffer. The first
		/// complete line becomes the status line with one trailing carriage return (byte 13)
		/// removed, and the forwarded copy is shortened to match. Later, an empty line or one
		/// starting with a carriage return ends the headers, and the status line is judged.
		/// </summary>
		private void ProcessBasicResponse(byte[] data, bool isLine) {
			int length = data.Length;
			if (proxyStatusLine == null) {
				if (isLine) {
					proxyBuffer.l(data, 0, data.Length);
					int count = proxyBuffer.l();
					if (proxyBuffer.FO(count - 1) == 13) {
						count--;
						length--;
					}
					proxyStatusLine = proxyBuffer.j(0, count);
				}
				else { // check for next status code
					proxyBuffer.A(data);
				}
			}
			else if (isLine && ((data.Length == 0) || (data[0] == 13))) {
				try {
					// Index 9 is the first digit of the status code in a line such as HTTP/1.0 200
					// Connection established. A 2 completes the tunnel, a 4 or 5 fails with error
					// 118, and any other digit does neither. A line too short to have index 9 also
					// ends as error 118 through the catch.
					if (proxyStatusLine[9] == 50) { // '2'
						OnTunnelEstablished();
					}
					else if (proxyStatusLine[9] == 52 || proxyStatusLine[9] == 53) { // '4' or '5'
						throw new BleException(118, "Firewall error. " + DataUtil.JN(proxyStatusLine, httpErrorEncoding) + ".");
					}
				} catch (Exception) {
					throw new BleException(118, "Firewall error. " + DataUtil.JN(proxyStatusLine, httpErrorEncoding) + ".");
				}
			}
			// Every call forwards the received bytes to OnDataReceived, minus any removed carriage
			// return. ProcessIncomingData skips its own forwarding for this proxy type for that
			// reason.
			if (length == data.Length) {
				OnDataReceived(data);
			}
			else {
				OnDataReceived(DataUtil.u(data, 0, length));
			}
		}

		/// <summary>
		/// FirewallType 4 uses NTLM and type 5 uses Negotiate; the request header and the
		/// Proxy-Authenticate parsing both use this word.
		/// </summary>
		private string GetAuthScheme() {
			return (firewallSettings.A() == 4 ? "NTLM" : "Negotiate");
		}

		/// <summary>
		/// Channel binding comes from the current security session when one exists, else null.
		/// </summary>
		private object GetChannelBinding() {
			return socketCore.GetSession() == null ? null : socketCore.GetSession().GetContextHandle();
		}

		/// <summary>
		/// The authenticator is created on first use with the NTLMv2 choice and the last received
		/// certificate, and later calls do not update those. Each call applies NoLMResponseNTLMv1,
		/// builds a token from the challenge (empty for the first message), returns empty text when
		/// no token results, and removes CRLF pairs from the encoded form. Any failure is rethrown
		/// as a BleException with code 0 and the same message.
		/// </summary>
		internal string GetAuthToken(string scheme, string user, string password, string host, string challenge) {
			if (ntlmAuth == null) {
				ntlmAuth = new NtlmAuthenticator(false, useSystemSspi, extendedProtection);
				ntlmAuth.x(GetUseNtlmV2());
				ntlmAuth.k(GetLocalCertificate());
			}
			try {
				ntlmAuth.G(noLmResponse);
				byte[] challengeBytes = DataUtil.i(DataUtil.hb(challenge));
				byte[] token = ntlmAuth.G(scheme, user, domain, password, host, challengeBytes, GetChannelBinding());
				if (token == null) return "";
				string encoded = DataUtil.hf(DataUtil.x(token));
				return encoded.Replace("\r\n", "");
			} catch (Exception ex) {
				throw new BleException(0, BleException.MessageOf(ex));
			}
		}

		protected internal virtual void SendRaw(byte[] data) {
			socketCore.LoadBytes(data);
		}

		/// <summary>
		/// First leg of the NTLM or Negotiate exchange: the authenticator log is raised through
		/// OnErrorDetail, then a CONNECT carrying a token built with no challenge is sent, followed
		/// by firewallData, and proxyState 1 waits for the proxy's status line.
		/// </summary>
		private void SendNtlmConnect() {
			string token = GetAuthToken(GetAuthScheme(), firewallSettings.q(), firewallSettings.S(), GetRemoteHost(), "");
			OnErrorDetail(2, GetNtlmLog(), "Info");
			string request = "CONNECT " + remoteHost + ":" + remotePort.ToString() + " HTTP/1.0\r\nProxy-Authorization: " +
			            GetAuthScheme() +
			            " " + token + "\r\n" +
			            "Proxy-Connection: Keep-Alive\r\n" + GetUserAgentHeader()
			            + "\r\n";
			SendRaw(DataUtil.hm(request));
			if (firewallData.Length != 0) {
				SendRaw(firewallData);
			}
			proxyState = 1;
		}

		/// <summary>
		/// Opens the digest exchange with an unauthenticated CONNECT, so that the proxy's 401 or
		/// 407 reply supplies the challenge read in state 2.
		/// </summary>
		private void SendDigestConnect() {
			string request = "CONNECT " + remoteHost + ":" + remotePort.ToString() + " HTTP/1.0\r\nHost: " + remoteHost + ":" + remotePort.ToString() + "\r\nContent-Length: 0\r\nProxy-Connection: Keep-Alive\r\nPragma: no-cache\r\n" + GetUserAgentHeader() + "\r\n";
			SendRaw(DataUtil.hm(request));
			if (firewallData.Length != 0) {
				SendRaw(firewallData);
			}
			proxyState = 1;
		}

		/// <summary>
		/// Passes the firewall user and password, then the CONNECT method and the
		/// FirewallTunnelDigestAuthURI value, to digestAuth. It places digestAuth.N() in the
		/// Proxy-Authorization header, sends the request, and moves to state 5, where the final
		/// status is read.
		/// </summary>
		private void SendDigestAuthorization() {
			digestAuth.N(firewallSettings.q(), firewallSettings.S());
			digestAuth.t("CONNECT", firewallSettings.H(), EmptyBytes.h);
			string authorization = digestAuth.N();
			string request = "CONNECT " + GetRemoteHost() + ":" + GetRemotePort().ToString() + " HTTP/1.0\r\nContent-Length: 0\r\nProxy-Connection: Keep-Alive\r\nPragma: no-cache\r\nProxy-Authorization: " +
			            authorization + "\r\n" + GetUserAgentHeader() + "\r\n";
			SendRaw(DataUtil.hm(request));
			proxyState = 5;
		}

		/// <summary>
		/// Runs the digest exchange in proxyState steps: 1 reads the first status, 2 reads headers,
		/// 7 reads a chunk size, 3 counts body bytes, 4 sends the authorized CONNECT, 5 reads the
		/// final status, and 6 marks the tunnel as up. Data is appended to inputBuffer, and
		/// non-line data returns early while socketCore.GetAcceptAll() is true. inputBuffer is
		/// cleared at the end of every call.
		/// </summary>
		private void ProcessDigestResponse(byte[] data, bool isLine) {
			inputBuffer.A(data);
			if (!isLine && socketCore.GetAcceptAll()) {
				return;
			}

			string line = "";
			int firstSpace = 0;
			int secondSpace = 0;
			string statusCode = "";
			string statusText = "";
			switch (proxyState) {
				// For HTTP/1.0 407 Proxy Authentication Required, firstSpace is 8, secondSpace is
				// 12 and the status parsed is 407. A 401 or 407 leads to header reading, a 2xx
				// means no authentication was needed and the tunnel is up at once, and anything
				// else closes the link and throws 118. A non-numeric code makes int.Parse throw.
				case 1:
					// get status code from original CONNECT
					line = inputBuffer.d();
					firstSpace = line.IndexOf(" ", StringComparison.Ordinal);
					secondSpace = line.IndexOf(" ", firstSpace + 1, StringComparison.Ordinal);
					statusCode = DataUtil.vv(line, firstSpace + 1, secondSpace);
					statusText = DataUtil.JJ(line, secondSpace + 1);
					int status = int.Parse(statusCode.Trim());
					if (!((status == 401) || (status == 407)) && statusCode[0] != '2') {
						ProcessConnection(false, false);
						FireError(118, line);
						string message = "Firewall error while attempting digest authentication. Expected 401 or 407 but got: " + status.ToString() + " " + statusText;
						throw new BleException(118, message);
					}
					inputBuffer.S();
					if (statusCode[0] == '2') {
						proxyState = 6;
						socketCore.SetRequireAuth(savedSingleLineMode);
						socketCore.SetPayload(savedEncryptionKey);
						OnTunnelEstablished();
					}
					else {
						proxyState = 2;
					}
					break;
				case 2:
					// gather any relevant headers from original CONNECT response
					line = inputBuffer.d();
					// An empty line ends the headers. Chunked bodies go to state 7 for their size
					// line; other bodies go to state 3 with SingleLineMode and payload cleared on
					// socketCore. The empty line still passes through the header checks below.
					if (line.Length == 0) {
						if (chunked) {
							proxyState = 7;
							break;
						}
						proxyState = 3;
						socketCore.SetRequireAuth(false);
						socketCore.SetPayload(EmptyBytes.h);
					}
					string headerName = HeaderParser.w(line);
					string headerValue = HeaderParser.Y(line);
					if (DataUtil.Jk(headerName, "Content-Length")) {
						contentLength = int.Parse(headerValue.Trim());
						bytesReceived = 0;
						chunked = false;
					}
					else if (DataUtil.Jk(headerName, "Proxy-Authenticate")) {
						// Only a Proxy-Authenticate value that starts with digest, in any letter
						// case, is handed to digestAuth.
						if (headerValue.ToLower(System.Globalization.CultureInfo.InvariantCulture).Trim().StartsWith("digest", StringComparison.Ordinal)) {
							digestAuth.N(headerValue);
						}
					}
					else if (DataUtil.Jk(headerName, "Transfer-Encoding")) {
						if ((headerValue.Length > 0) && (DataUtil.Jk(headerValue, "Chunked"))) {
							chunked = true;
						}
					}
					break;
				case 7:
					try {
						// Chunk sizes are hexadecimal, so 1A gives 26. A zero size ends the body,
						// and state 4 sends the authorization on the next call; any other size
						// goes to state 3. Parse errors become error 118.
						contentLength = int.Parse((inputBuffer.d()).Trim(), System.Globalization.NumberStyles.HexNumber);
						bytesReceived = 0;
						if (contentLength == 0) {
							socketCore.SetRequireAuth(false);
							socketCore.SetPayload(EmptyBytes.h);
							proxyState = 4;
						}
						else {
							proxyState = 3;
						}
					} catch (Exception ex) {
						throw new BleException(118, "Failed to parse trunked length: " + BleException.MessageOf(ex));
					}
					break;
				case 3:
					// Without chunking, bytes are counted until contentLength is reached, and then
					// the authorized CONNECT is sent at once. With chunking, 2 is added to the
					// count while it is still short of the chunk size; once it reaches the size,
					// state 7 reads the next size line.
					bytesReceived += data.Length;
					if (!chunked && bytesReceived < contentLength) {
						break;
					}
					if (chunked) {
						if (bytesReceived < contentLength) {
							bytesReceived += 2;
						}
						else {
							proxyState = 7;
						}
						break;
					}
					proxyState = 4;
					SendDigestAuthorization();
					break;
				case 4:
					SendDigestAuthorization();
					break;
				case 5:
					// Final status after authorization: anything but 2xx closes the link and
					// throws 118. A 2xx gives back the saved SingleLineMode and payload and
					// completes the tunnel.
					line = inputBuffer.d();
					firstSpace = line.IndexOf(" ", StringComparison.Ordinal);
					secondSpace = line.IndexOf(" ", firstSpace + 1, StringComparison.Ordinal);
					statusCode = DataUtil.vv(line, firstSpace + 1, secondSpace);
					statusText = DataUtil.JJ(line, secondSpace + 1);
					if (statusCode[0] != '2') {
						ProcessConnection(false, false);
						FireError(118, proxyBuffer.d());
						string message = "Firewall error after digest authentication. Expected a status code beginning with 2 but got: " + statusCode + " " + statusText;
						throw new BleException(118, message);
					}
					inputBuffer.S();
					proxyState = 6;
					socketCore.SetRequireAuth(savedSingleLineMode);
					socketCore.SetPayload(savedEncryptionKey);
					OnTunnelEstablished();
					break;
			}
			inputBuffer.S();
		}

		/// <summary>
		/// Counts the buffered body bytes. Once contentLength is reached, it sets socketCore's
		/// SingleLineMode back on. A chunked body with a non-zero chunk returns to state 6 for the
		/// next size line; otherwise the challenge kept in proxyBuffer becomes the next token, the
		/// authenticated CONNECT is sent, and state 4 waits for its status.
		/// </summary>
		private void ContinueNtlmBody() {
			bytesReceived += inputBuffer.l();
			inputBuffer.S();
			if (!(bytesReceived < contentLength)) { // ready for next request
				socketCore.SetPayload(EmptyBytes.Q);
				socketCore.SetRequireAuth(true);
				if (chunked && contentLength > 0) { // need to strip next chunked header off
					proxyState = 6;
					return;
				}
				string token = GetAuthToken(GetAuthScheme(), firewallSettings.q(), firewallSettings.S(), GetRemoteHost(), proxyBuffer.d());
				string request = "CONNECT " + GetRemoteHost() + ":" + GetRemotePort().ToString() + " HTTP/1.0\r\nProxy-Authorization: " + GetAuthScheme() + " " + token +
				            "\r\nProxy-Connection: Keep-Alive\r\n" + GetUserAgentHeader() + "\r\n";
				SendRaw(DataUtil.hm(request));
				chunked = false;
				// The counters reset so that the reply to the authenticated CONNECT starts from
				// zero.
				contentLength = bytesReceived = 0;
				proxyState = 4;
			}
		}

		/// <summary>
		/// States: 1 reads the first status, 2 gathers headers up to the empty line, 6 reads a
		/// hexadecimal chunk size, 3 consumes the body through ContinueNtlmBody, 4 reads the status
		/// of the authenticated CONNECT, and 5 skips the remaining headers until an empty line,
		/// then gives back the saved line settings and completes the tunnel. A 2xx in state 1 goes
		/// straight to state 5.
		/// </summary>
		private void ProcessNtlmResponse(byte[] data, bool isLine) {
			inputBuffer.A(data);
			if (!isLine && socketCore.GetAcceptAll()) {
				return;
			}

			string line = "";
			int firstSpace = 0;
			int secondSpace = 0;
			string statusCode = "";
			string statusText = "";
			switch (proxyState) {
				case 1:
					// get status code from original CONNECT
					line = inputBuffer.d();
					firstSpace = line.IndexOf(" ", StringComparison.Ordinal);
					secondSpace = line.IndexOf(" ", firstSpace + 1, StringComparison.Ordinal);
					statusCode = DataUtil.vv(line, firstSpace + 1, secondSpace);
					statusText = DataUtil.JJ(line, secondSpace + 1);
					int status = int.Parse(statusCode.Trim());
					if (!((status == 401) || (status == 407)) && statusCode[0] != '2') {
						ProcessConnection(false, false);
						FireError(118, line);
						string message = "Firewall error while attempting NTLM authentication. Expected 401 or 407 but got: " + status.ToString() + " " + statusText;
						throw new BleException(118, message);
					}
					inputBuffer.S();
					proxyState = statusCode[0] == '2' ? 5 : 2;
					break;
				case 2:
					// gather any relevant headers from original CONNECT response
					line = inputBuffer.d();
					string headerName = HeaderParser.w(line);
					string headerValue = HeaderParser.Y(line);
					if (DataUtil.Jk(headerName, "Content-Length")) {
						contentLength = int.Parse(headerValue.Trim());
						bytesReceived = 0;
					}
					else if (DataUtil.Jk(headerName, "Proxy-Authenticate")) {
						string scheme = GetAuthScheme();
						// The challenge is the header value after the scheme word and one space;
						// with NTLM, whose length is 4, it is the text from index 5 on. A value no
						// longer than that leaves proxyBuffer unchanged.
						if (headerValue.Length > scheme.Length + 1) {
							proxyBuffer.H(DataUtil.JJ(headerValue, scheme.Length + 1));
						}
					}
					else if (DataUtil.Jk(headerName, "Transfer-Encoding")) {
						if ((headerValue.Length > 0) && (DataUtil.Jk(headerValue, "Chunked"))) {
							chunked = true;
						}
					}
					// The empty line ends the headers: a chunked body waits for its size line in
					// state 6, and any other body is read in state 3 with SingleLineMode off. With
					// no body at all, ContinueNtlmBody runs at once, so the next token goes out
					// without waiting for more data.
					if (isLine && data.Length == 0) {
						proxyState = chunked ? 6 : 3;
						if (proxyState == 3) {
							socketCore.SetPayload(EmptyBytes.h);
							socketCore.SetRequireAuth(false);
						}
					}
					inputBuffer.S();
					if (proxyState == 3 && contentLength == 0) {
						ContinueNtlmBody();
					}
					break;
				case 3:
					ContinueNtlmBody();
					break;
				case 6:
					// An empty size line is ignored. A non-empty one is read as hexadecimal, so 2F
					// means 47 body bytes to count in state 3.
					if (inputBuffer.l() > 0) {
						contentLength = int.Parse(inputBuffer.d().Trim(), System.Globalization.NumberStyles.HexNumber);
						bytesReceived = 0;
						proxyState = 3;
						socketCore.SetPayload(EmptyBytes.h);
						socketCore.SetRequireAuth(false);
					}
					inputBuffer.S();
					break;
				case 4:
					line = inputBuffer.d();
					firstSpace = line.IndexOf(" ", StringComparison.Ordinal);
					secondSpace = line.IndexOf(" ", firstSpace + 1, StringComparison.Ordinal);
					statusCode = DataUtil.vv(line, firstSpace + 1, secondSpace);
					statusText = DataUtil.JJ(line, secondSpace + 1);
					if (statusCode[0] != '2') {
						ProcessConnection(false, false);
						FireError(118, proxyBuffer.d());
						string message = "Firewall error after NTLM authentication. Expected a status code beginning with 2 but got: " + statusCode + " " + statusText;
						throw new BleException(118, message);
					}
					inputBuffer.S();
					proxyState = 5;
					break;
				case 5:
					inputBuffer.S();
					if (isLine && data.Length == 0) {
						socketCore.SetRequireAuth(savedSingleLineMode);
						socketCore.SetPayload(savedEncryptionKey);
						OnTunnelEstablished();
					}
					break;
			}
		}

		/// <summary>
		/// SOCKS4 carries only a 4-byte address, so a host name is resolved locally first and
		/// remoteHost is replaced by the resolved text; a failure gives error 118. The request is
		/// version 4, command 1, the port high byte then low byte, the address, the FirewallUser
		/// ID, and a closing zero. Port 1080 is sent as bytes 4 and 56.
		/// </summary>
		private void SendSocks4Request() {
			byte[] address = EncodeSocksAddress(remoteHost);

			if (!(address[0] == 1)) { // did not resolve a host to an address, resolve and keep resolved address
				try {
					remoteHost = SystemHelper.ResolveAddressText(remoteHost, GetUseIPv6());
					address = EncodeSocksAddress(remoteHost);
				} catch (Exception) {
					throw new BleException(118, "Firewall error. Only resolved ip addresses are accepted.");
				}
			}
			byte[] user = DataUtil.hm(firewallSettings.q());

			byte[] request = new byte[8 + user.Length + 1];
			request[0] = 4; // version
			request[1] = 1; // command
			request[2] = (byte) (remotePort >> 8); // port
			request[3] = (byte) (remotePort & 0xff);
			// address[0] is the type marker, so the four address bytes start at index 1.
			BufferUtil.H((Array)address, 1, (Array)request, 4, 4);
			BufferUtil.H((Array)user, 0, (Array)request, 8, user.Length);
			request[request.Length - 1] = 0;
			SendRaw(request);
		}

		/// <summary>
		/// Reads the reply code in data[1]. 90 means granted. Codes 91 to 93 are described by
		/// Socks4Errors at code minus 90, so 92 gives index 2; any other code lands in the catch
		/// and reads not known.
		/// </summary>
		private void ProcessSocks4Response(byte[] data, bool isLine) {
			if (data[1] == 90) {
				OnTunnelEstablished();
			}
			else {
				string message;
				try {
					message = data[1].ToString() + ": " + Socks4Errors[data[1] - 90];
				} catch (Exception) {
					message = data[1].ToString() + ": <not known>";
				}
				throw new BleException(118, "Firewall error. " + message + ".");
			}
		}

		private void SendSocks4aRequest() {
			byte[] user = DataUtil.hm(firewallSettings.q());
			byte[] host = DataUtil.hm(remoteHost);
			int hostLength = host.Length;
			// VN, CD, DSTPORT, DSTIP, USERID, NULL, HOSTNAME, NULL
			byte[] request = new byte[8 + user.Length + 1 + hostLength + 1];
			request[0] = 4; // version
			request[1] = 1; // establish a TCP/IP stream connection
			request[2] = (byte) (remotePort >> 8); // port
			request[3] = (byte) (remotePort & 0xff);
			request[4] = 0; // the first three address bytes are zero for SOCKS4A
			request[5] = 0;
			request[6] = 0;
			request[7] = 1; // non-zero as part of the SOCKS4A protocol
			BufferUtil.H((Array)user, 0, (Array)request, 8, user.Length);
			request[8 + user.Length] = 0;
			BufferUtil.H((Array)host, 0, (Array)request, 9 + user.Length, hostLength);
			request[request.Length - 1] = 0;
			SendRaw(request);
		}

		/// <summary>
		/// Offers two methods, 0 for none and 2 for username and password; ProcessSocks5Response
		/// reads the proxy's choice in state 1.
		/// </summary>
		private void SendSocks5Greeting() {
			byte[] request = new byte[4];
			request[0] = 5; // version
			request[1] = 2;
			request[2] = 0; // no authentication
			request[3] = 2;
			SendRaw(request);
		}

		/// <summary>
		/// Username and password subnegotiation, version 1. Each field is preceded by its length in
		/// one byte, so a three-byte user and a two-byte password give 3 + 3 + 2 = 8 bytes.
		/// </summary>
		private void SendSocks5Credentials() {
			byte[] user = DataUtil.hm(firewallSettings.q());
			byte[] password = DataUtil.hm(firewallSettings.S());
			byte[] request = new byte[3 + user.Length + password.Length];
			request[0] = 1;
			request[1] = (byte) user.Length;
			BufferUtil.H((Array)user, 0, (Array)request, 2, user.Length);
			request[2 + user.Length] = (byte) password.Length;
			BufferUtil.H((Array)password, 0, (Array)request, 3 + user.Length, password.Length);
			SendRaw(request);
		}

		/// <summary>
		/// Builds the SOCKS address field: type 1 and four bytes when the text splits on dots into
		/// at most four numbers, otherwise type 3 with a one-byte length and the text itself. Four
		/// numbers give 1 followed by those bytes. A fifth part or any non-number sets index 6 and
		/// uses the name form, so an 11-byte name becomes 3, 11 and its bytes. Fewer than four
		/// numbers keep type 1 with trailing zero bytes, and no parts at all leave index 1 and use
		/// the name form.
		/// </summary>
		private byte[] EncodeSocksAddress(string address) {
			Tokenizer parts = new Tokenizer(address, ".");
			byte[] encoded = new byte[5];
			encoded[0] = 1;
			int index = 1;
			while (parts.w()) {
				try {
					if (index > 4) {
						index = 6;
						break;
					}
					encoded[index++] = (byte) int.Parse(parts.Y().Trim());
				} catch (FormatException) {
					index = 6;
				}
			}

			if (index == 1 || index == 6) {
				byte length = (byte) address.Length;
				encoded = new byte[length + 2];
				encoded[0] = 3;
				encoded[1] = length;
				BufferUtil.H((Array)DataUtil.hm(address), 0, (Array)encoded, 2, (int)length);
			}

			return encoded;
		}

		/// <summary>
		/// Clears socksBoundAddress and passes 5 to SetTxPower, which is the size of the reply's
		/// version, code, reserved and type bytes plus the first address byte. With resolveOnProxy,
		/// the local and remote endpoints are cleared and BIND is sent so the replies can fill
		/// them; otherwise CONNECT is sent.
		/// </summary>
		private void SendSocks5Command() {
			socksBoundAddress = null;
			socketCore.SetTxPower(5);
			if (resolveOnProxy) {
				localHost = "";
				localPort = 0;
				remoteHost = "";
				remotePort = 0;
				SendSocks5Bind();
			}
			else {
				SendSocks5Connect();
			}
		}

		/// <summary>
		/// Version 5, command 1 (CONNECT), a reserved zero, the encoded address, then the port high
		/// byte first. An 11-byte name encodes to 13 bytes, so the request is 18.
		/// </summary>
		private void SendSocks5Connect() {
			byte[] address = EncodeSocksAddress(remoteHost);
			int length = address.Length;
			byte[] request = new byte[length + 5];
			request[0] = 5;
			request[1] = 1;
			request[2] = 0;
			BufferUtil.H((Array)address, 0, (Array)request, 3, length);
			request[3 + length] = (byte) (remotePort >> 8);
			request[4 + length] = (byte) (remotePort & 0xff);
			SendRaw(request);
		}

		/// <summary>
		/// Command 2 (BIND), with the address encoded from empty text and port 0.
		/// </summary>
		private void SendSocks5Bind() {
			byte[] address = EncodeSocksAddress("");
			int length = address.Length;
			byte[] request = new byte[length + 5];
			request[0] = 5;
			request[1] = 2;
			request[2] = 0;
			BufferUtil.H((Array)address, 0, (Array)request, 3, length);
			request[3 + length] = 0;
			request[4 + length] = 0;
			SendRaw(request);
		}

		/// <summary>
		/// Uses the reply's address type and its first address byte to size the rest. IPv4 needs 3
		/// more address bytes plus 2 port bytes (5), a name of length n needs n + 2, and IPv6 needs
		/// 15 + 2 (17). An unknown type fails with 118. socksBoundAddress keeps the partial text
		/// only for BIND, so for CONNECT the next part just completes the tunnel.
		/// </summary>
		private void ReadSocks5AddressHeader(byte addressType, byte firstByte) {
			int remaining;
			string prefix;
			switch (addressType) {
				case 1:
					prefix = (firstByte & 0xff).ToString() + ".";
					remaining = 5;
					break;
				case 3:
					prefix = "";
					remaining = (byte) (firstByte + 2);
					break;
				case 4:
					prefix = DataUtil.hh(firstByte) + ":";
					remaining = 17;
					break;
				default:
					throw new BleException(118, "Firewall error. " + DataUtil.hk(proxyStatusLine) + ".");
			}

			if (resolveOnProxy) {
				socksBoundAddress = prefix;
			}
			proxyState = 4;
			socketCore.SetTxPower(remaining);
		}

		/// <summary>
		/// For IPv4 the prefix already holds the first byte, so data 0, 0, 5, 31, 144 adds three
		/// dotted numbers and gives port 31 * 256 + 144 = 8080. A name uses every byte except the
		/// last two, and IPv6 appends the text of 15 bytes joined by colons, with the port at index
		/// 15. Short data fails with 118.
		/// </summary>
		private void ReadSocks5Address(byte[] data) {
			if (socksBoundAddress == null) {
				OnTunnelEstablished();
				return;
			}

			int port;
			try {
				int index;
				if (socksBoundAddress.EndsWith(".", StringComparison.Ordinal)) {
					index = 3;
					socksBoundAddress = socksBoundAddress + (data[0] & 0xff).ToString() + "." + (data[1] & 0xff).ToString() + "." + (data[2] & 0xff).ToString();
				}
				else if (socksBoundAddress.Length == 0) {
					index = data.Length - 2;
					socksBoundAddress = DataUtil.vw(data, 0, index);
				}
				else {
					index = 0;
					for (; index < 15; index++) {
						socksBoundAddress += DataUtil.hh(data[index]);
						if (index < 14) {
							socksBoundAddress += ":";
						}
					}
				}
				port = ((data[index] & 0xff) << 8) | (data[index + 1] & 0xff);
			} catch (Exception) {
				throw new BleException(118, "Firewall error. " + DataUtil.hk(proxyStatusLine) + ".");
			}

			// BIND produces two replies. The first fills the local endpoint and goes back to state
			// 3 for the second, which supplies the peer as remoteHost and remotePort and completes
			// the tunnel.
			if (localHost.Length == 0) {
				localHost = socksBoundAddress;
				localPort = port;
				proxyState = 3;
			}
			else {
				remoteHost = socksBoundAddress;
				remotePort = port;
				OnTunnelEstablished();
			}
			socksBoundAddress = null;
		}

		/// <summary>
		/// State 1 reads the method chosen in data[1]: 2 sends credentials, 0 goes straight to the
		/// command, and 255 or any other value fails. State 2 needs status 0 after the credentials.
		/// State 3 needs reply code 0; codes 1 to 8 are described from Socks5Errors, and others are
		/// reported as Unassigned.
		/// </summary>
		private void ProcessSocks5Response(byte[] data, bool isLine) {
			switch (proxyState) {
				case 1:
					if (data[1] == 2) {
						proxyState = 2;
						SendSocks5Credentials();
					}
					else if (data[1] == 0) {
						proxyState = 3;
						SendSocks5Command();
					}
					else if (data[1] == 255) {
						proxyState = 0;
						throw new BleException(118, "Firewall error. Authentication method not accepted by server.");
					}
					else {
						throw new BleException(118, "Firewall error. Authentication method not accepted by server.");
					}
					break;
				case 2:
					if (data[1] == 0) {
						proxyState = 3;
						SendSocks5Command();
					}
					else {
						throw new BleException(118, "Firewall error. User " + firewallSettings.q() + " not accepted.");
					}
					break;
				case 3:
					if (data[1] == 0) {
						ReadSocks5AddressHeader(data[3], data[4]);
					}
					else {
						string message;
						try {
							message = data[1].ToString() + ": " + Socks5Errors[data[1]];
						} catch (Exception) {
							message = data[1].ToString() + ": Unassigned";
						}
						throw new BleException(118, "Firewall error." + message + ".");
					}
					break;
				case 4:
					ReadSocks5Address(data);
					break;
			}
		}

		/// <summary>
		/// Gives socketCore back encryptionKey, maxLineLength and singleLineMode after proxy steps
		/// changed them; ContinueConnection calls it just before reporting success.
		/// </summary>
		private void RestoreLineSettings() {
			socketCore.SetPayload(encryptionKey);
			socketCore.SetTxPower(maxLineLength);
			socketCore.SetRequireAuth(singleLineMode);
		}

		protected internal virtual void OnAttach(object value) {
		}

		/// <summary>
		/// An error is logged, stored through j and reported as a failed connect. Without a proxy
		/// in use, the tunnel counts as established at once. Otherwise socketCore's SingleLineMode
		/// and payload are saved, SingleLineMode is switched off, and the first request for the
		/// FirewallType is sent: 1 basic CONNECT, 8 digest, 4 or 5 NTLM or Negotiate, 2 SOCKS4, 10
		/// SOCKS4A, 3 SOCKS5.
		/// </summary>
		internal void HandleConnectResult(BleException error) {
			if (error != null) {
				LogStatus("Remote host disconnected.", error);
				j(error);
				OnConnectResult(error);
				return;
			}
			((ComponentBase)this).MarkWriteStart();
			OpenRecordFile();
			try {
				if (!(firewallSettings != null && firewallSettings.A() != 0) || !firewallSettings.l()) {
					OnTunnelEstablished();
				}
				else {
					savedSingleLineMode = socketCore.GetAcceptAll();
					savedEncryptionKey = socketCore.GetPayload();
					socketCore.SetRequireAuth(false);
					switch (firewallSettings.A()) {
						case 1:
							socketCore.SetPayload(EmptyBytes.X);
							proxyBuffer.S();
							proxyStatusLine = null;
							SendBasicConnect();
							break;
						// Digest and NTLM replies are parsed line by line, so SingleLineMode is
						// turned back on for them.
						case 8:
							socketCore.SetRequireAuth(true);
							proxyBuffer.S();
							proxyStatusLine = null;
							digestAuth.k();
							SendDigestConnect();
							break;
						case 4:
						case 5:
							socketCore.SetRequireAuth(true);
							proxyBuffer.S();
							proxyStatusLine = null;
							SendNtlmConnect();
							break;
						// A SOCKS4 reply is a fixed 8 bytes, the value handed to SetTxPower; both
						// SOCKS4 forms empty the payload.
						case 2:
							// socks4
							socketCore.SetPayload(EmptyBytes.h);
							socketCore.SetTxPower(8);
							SendSocks4Request();
							break;
						case 10:
							// socks4a
							socketCore.SetPayload(EmptyBytes.h);
							socketCore.SetTxPower(8);
							SendSocks4aRequest();
							break;
						// A SOCKS5 method-choice reply is 2 bytes.
						case 3:
							// socks5
							proxyState = 1;
							socketCore.SetPayload(EmptyBytes.h);
							socketCore.SetTxPower(2);
							SendSocks5Greeting();
							break;
					}
				}
			} catch (BleException ex) {
				// A failure while sending the first proxy request drops a blocking connect to
				// state 0 and resets socketCore, ignoring reset errors; the error stays stored
				// through j.
				j(ex);
				if (connectMode == 1) {
					connectionState = 0;
				}
				try {
					socketCore.SetFlags(false, false);
				} catch (BleException) {
				}
			}
		}

		/// <summary>
		/// Once cro is set, further data is dropped. While connected, bytes go to the SendCommand
		/// reply when response is null, or else to outputStream, and are then raised through
		/// ProcessLineInput or FireDataIn. Before the link is up, data either waits for the connect
		/// to finish or drives the parser for the FirewallType.
		/// </summary>
		internal void ProcessIncomingData(byte[] data, bool isLine) {
			if (cro != null) {
				return;
			}
			bool connected = connectionState == 2;

			if (connected) {
				if (response == null) {
					inputBuffer.k(data, 0, reduceMemoryAllocation ? reducedBufferSize : data.Length);
					// The reply is complete on a full line or when expectedResponseLength bytes
					// are buffered; with a length of 10, three 4-byte pieces complete it on the
					// third, at 12 bytes. Reading is then paused, and threads waiting on crr are
					// woken.
					if (isLine || (expectedResponseLength > 0 && !(inputBuffer.l() < expectedResponseLength))) {
						SetReadEnabled(false);
						if (responseEncoding == null) response = inputBuffer.j();
						else response = DataUtil.JN(inputBuffer.Y(), responseEncoding);
						inputBuffer.S();
						SystemHelper.PulseAll(crr);
					}
				}
				else {
					try {
						// Errors from outputStream are stored through j rather than thrown back
						// into the receive path.
						if (outputStream != null) {
							outputStream.nX(data, 0, reduceMemoryAllocation ? reducedBufferSize : data.Length);
						}
					} catch (Exception ex) {
						j(ex);
					}
				}
				if (lineInputLength > 0) {
					ProcessLineInput(data, 0, reduceMemoryAllocation ? reducedBufferSize : data.Length, isLine);
				}
				else FireDataIn(data, isLine);
			}
			else {
				try {
					// Without a proxy, data can arrive before OnConnectResult sets state 2. The
					// thread waits in slices of 100 until that happens and then delivers the data
					// again through this method, or gives up when socketCore's tag changes or
					// closing begins.
					if (!(firewallSettings != null && firewallSettings.A() != 0) || !firewallSettings.l()) {
						object tag = socketCore.GetTag();
						while (tag == socketCore.GetTag() && !(connectionState == 3)) {
							SystemHelper.WaitMonitor(crr, 100);
							if (connectionState == 2) {
								ProcessIncomingData(data, isLine);
								return;
							}
						}
					}
					else {
						// Basic proxy replies forward their own trimmed copy, so only the other
						// types forward the raw data here.
						if (firewallSettings.A() != 1) {
							OnDataReceived(data);
						}
						switch (firewallSettings.A()) {
							case 1:
								// HTTP tunneling
								ProcessBasicResponse(data, isLine);
								break;
							case 8:
								// HTTP tunneling with digest
								ProcessDigestResponse(data, isLine);
								break;
							case 4:
							case 5:
								// HTTP tunneling with NTLM
								ProcessNtlmResponse(data, isLine);
								break;
							case 2:
							case 10:
								// socks4, socks4a
								ProcessSocks4Response(data, isLine);
								break;
							case 3:
								// socks5
								ProcessSocks5Response(data, isLine);
								break;
						}
					}
				} catch (BleException ex) {
					j(ex);
					if (connectMode == 1) {
						connectionState = 0;
					}
					try {
						socketCore.SetFlags(false, false);
					} catch (BleException) {
					}
				}
			}
		}

		protected internal virtual void OnDataReceived(byte[] data) {
		}

		/// <summary>
		/// A close while connecting is reported as a failed connect, using cro or else error 32000.
		/// A close from connected or closing is reported as a disconnect, and state 0 reports
		/// nothing.
		/// </summary>
		internal void OnDisconnected(BleException error) {
			if (error != null) {
				j(error);
			}

			base.CloseRecordFile();
			sslState = 0;
			if (connectionState == 1) {
				OnConnectResult(cro == null ? new BleException(32000, "Could not establish connection.") : cro);
			}
			else if (connectionState != 0) {
				OnConnectFailed(cro);
			}
			if (firewallSettings != null) {
				firewallSettings.o(false);
			}
		}

		internal void OnConnectionLost(BleException error) {
			if (connectionState == 2) {
				BJ(error);
			}
		}

		/// <summary>
		/// With proxyType 1, the test is sslState 3 instead of connectionState 2.
		/// </summary>
		internal void TryFinishSsl() {
			bool ready = connectionState == 2;
			if (proxyType == 1) {
				ready = sslState == 3;
			}
			if (ready) {
				OnTunnelConnected();
			}
		}

		internal void ClearRequestDone() {
			requestDone = false;
		}

		/// <summary>
		/// Runs under the lock. It applies the SSL provider choice, builds either the platform
		/// SecureChannel or an InternalSslContext from the stored settings, checks the cipher list
		/// for that path, and attaches the channel to socketCore. With timeout above zero it waits
		/// up to timeout * 1000 units of BufferUtil.IQ() for sslState 3; with 0 it returns without
		/// waiting. Whenever it returns, it returns true; failures leave by exception.
		/// </summary>
		private bool NegotiateSsl(int timeout) {
			lock (crr) {
				ApplySslProvider();

				bool useInternal = base.H();

				try {
					sslNegotiating = true; // allows the message queue to be spun during negotiation
					ISecurityContext channel = null;

					if (!useInternal) {
						// The platform path needs EmptyBytes.k(); without it, error 702 names the
						// platform given by Constants.w().
						if (!EmptyBytes.k()) {
							throw new BleException(702, "Functionality not available on " + Constants.w() + ".");
						}
						channel = new SecureChannel(sslClientMode, useDefaultCredentials, GetCipherStrength(), GetProviderName(), GetSecurityFlags(), reuseSslSession, certChainFlags, includeCertChain);
						((SecureChannel) channel).SetAlpnProtocols(alpnProtocols);
						((SecureChannel) channel).SetCertOptions(certConfig);
						// Credentials built for the other provider's handle type are dropped, so
						// the new channel starts without them.
						if (credentials != null && !(credentials is ISecurityHandle)) credentials = null;
						Log("Using platform security API.");
					}
					else {
						channel = new InternalSslContext(sslClientMode, GetSecurityFlags());
						((InternalSslContext) channel).G(allowPlatformAes);
						((InternalSslContext) channel).k(tls12SignatureAlgorithms);
						((InternalSslContext) channel).q(tls12Groups);
						((InternalSslContext) channel).j(tls13SignatureAlgorithms);
						((InternalSslContext) channel).l(tls13SupportedGroups);
						((InternalSslContext) channel).Y(tls13KeyShareGroups);
						((InternalSslContext) channel).V(alpnProtocols);
						((InternalSslContext) channel).TG(sslExtensions);
						((InternalSslContext) channel).TF(allowWeakDhKeys);
						((InternalSslContext) channel).TT(dhParamSize);
						((InternalSslContext) channel).TH(caCertFilePaths);
						((InternalSslContext) channel).N(logSslPackets);
						((InternalSslContext) channel).u(caCerts);
						((InternalSslContext) channel).i(certConfig);
						((InternalSslContext) channel).H(allowPlatformFallback);
						((InternalSslContext) channel).SetCaFile(serverCaCerts);
						((InternalSslContext) channel).e(sslKeyLogFile);
						if (credentials != null && !(credentials is InternalSslHandle)) credentials = null;
						Log("Using internal security API.");
					}

					ValidateCipherSuites(useInternal, sslAlgorithmList);
					channel.SetEventHandler((Object) this);
					channel.SetClientCertificate(serverCertificate);
					channel.SetVerifyPeer(CanUseSecureLayer());
					channel.SetCredentials(credentials);
					channel.SetChannelHandler(certificateValidator);
					channel.SetEnabledProtocols(enabledProtocols);
					// In client mode the TLS target is targetHostOverride when set, else
					// RemoteHost; in server mode it is LocalHost.
					channel.SetTargetHost(sslClientMode ? (DataUtil.hZ(targetHostOverride) ? GetRemoteHost() : targetHostOverride) : GetLocalHost());
					channel.SetResumeSession(reuseSslSession);
					channel.SetFullChainReturn(useInternal ? includeCertChainInternal : includeCertChain);
					channel.SetTargetName(sslAlgorithmList);
					channel.SetRenegotiationAllowed(enableRenegotiation);
					channel.SetCaFile(serverCaCerts);
					socketCore.SetSession(channel);

					if (timeout > 0) {
						long deadline = BufferUtil.IQ() + timeout * 1000;
						int startState = connectionState;
						// The loop also ends if connectionState moves. A drop to 0 rethrows the
						// channel's own stored error first, and otherwise error 32000.
						while (sslState != 3 && connectionState == startState) { // process messages while waiting
							WaitForTimeout((int) (deadline - BufferUtil.IQ()));
						}
						if (connectionState == 0) {
							if (!useInternal) {
								SecureChannel platformChannel = (SecureChannel) channel;
								if (platformChannel.FJ() != null) throw platformChannel.FJ();
							}
							else {
								InternalSslContext internalChannel = (InternalSslContext) channel;
								if (internalChannel.cew != null) throw internalChannel.cew;
							}
							throw new BleException(32000, "Remote host disconnected during SSL negotiation.");
						}

						if (!useInternal) {
							// The negotiated application protocol is read back only after a
							// negotiation that was waited for.
							negotiatedProtocol = ((SecureChannel) channel).MarkWriteStart();
						}
						else {
							negotiatedProtocol = ((InternalSslContext) channel).f();
						}
					}

					return true;
				} finally {
					sslNegotiating = false;
				}
			}
		}

		/// <summary>
		/// For provider 1 with both TLS 1.3 bits of 12288 set, platform support is probed once and
		/// cached in the static tls13Probe; if it is unsupported, error 202 follows unless
		/// IgnoreUnsupportedTLSVersions is on. Provider 0 clears bit 8 of crs. Provider 1 calls
		/// w(false), clears bits 1 and 8 (-10 is the complement of 9), and calls Y(0) when TLS 1.3
		/// is usable. Provider 2 sets bit 8.
		/// </summary>
		public void ApplySslProvider() {
			if (!EmptyBytes.f && sslProvider == 1)
				throw new BleException(202, "The value set for SSLProvider is not compatible with the value set for UseInternalSecurityAPI");
			bool tls13Available = false;

			if (sslProvider == 1 && (GetEnabledProtocols() & 12288) == 12288) {
				if (tls13Probe < 0) {
					tls13Probe = IsTls13Supported() ? 1 : 0;
				}
				if (tls13Probe == 1) {
					tls13Available = true;
				}
				else if (!ignoreUnsupportedTlsVersions) throw new BleException(202, "TLS1.3 is not supported on the current version of Windows.");
			}
			if (sslProvider == 0) {
				if ((crs & 8) != 0) {
					crs &= -9;
				}
			}
			else if (sslProvider == 1) {
				((EmptyBytes) this).w(false);
				crs &= -10;
				if (tls13Available) Y(0);
			}
			else if (sslProvider == 2) {
				crs |= 8;
			}
		}

		/// <summary>
		/// Needs a major version of 10 or above in element 0 of NativeSecurity.k(). After that, the
		/// build number in element 2 must reach 20348 when NativeSecurity.w() is true, and 22000
		/// otherwise. Version 10.0.19045 fails both.
		/// </summary>
		public bool IsTls13Supported() {
			if (!EmptyBytes.k()) return false;

			bool serverFeatures = NativeSecurity.w();
			int[] platformVersion = NativeSecurity.k();
			if (platformVersion[0] < 10) return false;
			if (serverFeatures && platformVersion[2] >= 20348) {
				return true;
			}
			if (!serverFeatures && platformVersion[2] >= 22000) {
				return true;
			}
			return false;
		}

		/// <summary>
		/// Only the internal path with effectiveProxyMode 1 rejects SSL 3.0 (mask 48) and SSL 2.0
		/// (mask 12), with one message naming both when both are present. The default 4032 shares
		/// no bits with either mask and passes.
		/// </summary>
		protected internal void ValidateProtocols() {
			ApplySslProvider();

			if (effectiveProxyMode == 1 && base.H()) {
				if ((enabledProtocols & 48) != 0 && (enabledProtocols & 12) != 0) {
					throw new BleException(278, "Unsupported SSL protocols enabled: SSL 3.0, SSL 2.0");
				} else if ((enabledProtocols & 48) != 0) {
					throw new BleException(278, "Unsupported SSL protocol enabled: SSL 3.0");
				} else if ((enabledProtocols & 12) != 0) {
					throw new BleException(278, "Unsupported SSL protocol enabled: SSL 2.0");
				}
			}
		}

		/// <summary>
		/// A list of * accepts everything. Otherwise each semicolon-separated name is checked for
		/// the chosen path: internal names through StringMatcher.k against EmptyBytes.crk, and
		/// platform names upper-cased through TryParseCipher. The first bad name fails with 202.
		/// </summary>
		public static void ValidateCipherSuites(bool useInternal, string cipherList) {
			if (DataUtil.Jk((cipherList.Trim()), "*")) return;
			string[] ciphers = DataUtil.k(cipherList, ";", true);

			for (int i = 0; i < ciphers.Length; i++) {
				bool valid = true;
				if (useInternal) {
					valid = StringMatcher.k(ciphers[i], EmptyBytes.crk) > 0;
				}
				else {
					if (!EmptyBytes.k()) {
						throw new BleException(702, "Functionality not available on " + Constants.w() + ".");
					}
					uint value = 0;
					valid = TryParseCipher(ciphers[i].ToUpper(), ref value);
				}
				if (!valid) throw new BleException(202, "Invalid SSLEnabledCipherSuites Value: " + ciphers[i] + ".");
			}
		}

		/// <summary>
		/// The common end point for every proxy type and for direct connections; the firewall
		/// status line is logged only when UsesFirewall holds.
		/// </summary>
		private void OnTunnelEstablished() {
			((ComponentBase)this).MarkWriteStart();
			if (UsesFirewall()) {
				LogStatus("Firewall connection complete.", (BleException) null);
			}
			LogStatus("Remote host connection complete.", (BleException) null);
			ContinueConnection();
		}

		/// <summary>
		/// Turns socketCore notification off, then picks the SSL timeout: Timeout while a timer
		/// runs, 20 otherwise, and connectionTimeout over both when set. Mode 3 finishes at once,
		/// mode 1 negotiates, and mode 2 follows sslState. On success the line settings are given
		/// back, the connect result is raised, reading resumes according to readEnabled, and
		/// waiters are woken. Any exception is stored and reported through OnConnectResult with
		/// FJ(), and socketCore is reset.
		/// </summary>
		private void ContinueConnection() {
			try {
				socketCore.SetNotifyRequested(false);
				bool ready = true;
				int timeout = TimeoutStartTicks != 0 ? base.Timeout : 20;
				if (GetConnectionTimeout() > 0) {
					timeout = GetConnectionTimeout();
				}

				switch (effectiveProxyMode) {
					case 3:
						break;
					case 1:
						ready = NegotiateSsl(timeout);
						break;
					case 2:
						switch (sslState) {
							case 0:
								break;
							// sslState 1 only advances to 2 and turns notification on again,
							// returning before any result is raised; a later pass through
							// ContinueConnection with state 2 negotiates.
							case 1:
								sslState = 2;
								socketCore.SetPayload(EmptyBytes.Q);
								socketCore.SetNotifyRequested(true);
								return;
							case 2:
								ready = NegotiateSsl(timeout);
								break;
						}
						break;
				}

				if (ready) {
					RestoreLineSettings();
					OnConnectResult(null);
					socketCore.SetNotifyRequested(readEnabled);
					SystemHelper.PulseAll(crr);
				}
			} catch (Exception ex) {
				j(ex);
				OnConnectResult(FJ());
				try {
					socketCore.SetFlags(false, false);
				} catch (BleException) {
				}
			}
		}

		/// <summary>
		/// Wakes other waiters on crr, then waits in slices of 20 until cro is set or
		/// eventDispatcher.l() is true.
		/// </summary>
		protected internal virtual void WaitForConnection() {
			SystemHelper.PulseAll(crr);
			while (cro == null && !eventDispatcher.l()) {
				SystemHelper.WaitMonitor(crr, 20);
			}
		}

		/// <summary>
		/// Appends the data to lineBuffer. With lineInputLength above zero, it raises blocks of
		/// exactly that size as non-line data and keeps the rest: with lineInputLength 4 and 10
		/// bytes buffered, two 4-byte blocks are raised and 2 bytes wait. When
		/// reduceMemoryAllocation is on, reducedBufferSize follows each raised block.
		/// </summary>
		private void ProcessLineInput(byte[] data, int offset, int count, bool isLine) {
			processingLines = true;
			try {
				if (data != null && count > 0) lineBuffer.l(data, offset, offset + count);
				while (lineBuffer.l() >= lineInputLength && lineBuffer.l() > 0) {
					if (lineInputLength > 0) {
						byte[] chunk = lineBuffer.j(0, lineInputLength);
						lineBuffer = lineBuffer.k(0, lineInputLength);
						if (reduceMemoryAllocation) reducedBufferSize = chunk.Length;
						FireDataIn(chunk, false);
					}
					else {
						data = lineBuffer.Y();
						lineBuffer.S();
						if (reduceMemoryAllocation) reducedBufferSize = data.Length;
						FireDataIn(data, isLine);
					}
				}
			} finally {
				processingLines = false;
			}
		}

		/// <summary>
		/// Closes without waiting, ignoring close errors, and signals the interruption while still
		/// holding the lock.
		/// </summary>
		public override void Interrupt() {
			lock (crr) {
				try {
					ProcessConnection(false, false);
				} catch (BleException) {
				}
				SignalInterrupted();
			}
		}

		internal void LogMessage(string message) {
			Log(message);
		}

		public virtual void OnLocalChanged() {
		}

		/// <summary>
		/// When called off MasterThread, the message is queued to eventDispatcher and the caller
		/// waits in WaitForConnection; on the right thread it goes to clientEvents if one is
		/// attached. The handshake, connect and disconnect callbacks below follow the same pattern.
		/// </summary>
		public virtual void Log(string message) {
			if (MasterThread != null && !(SystemHelper.CurrentThread() == MasterThread)) {
				eventDispatcher.V(message);
				WaitForConnection();
				return;
			}
			if (clientEvents != null) {
				clientEvents.Log(message);
			}
		}

		internal void ValidateCertificate(byte[] certData, string subject, string issuer, string status, bool[] accept) {
			ValidateCertificateCore(certData, subject, issuer, status, accept);
		}

		/// <summary>
		/// accept is a one-element array read and written in place. AcceptAnyServerCert accepts
		/// outright. Otherwise the selected certificate (the client certificate), and after it
		/// fallbackCertificate, can accept when DataUtil.l holds against BitLength.G, or else
		/// through DataUtil.o over its data and the received data. The received certificate is kept
		/// for GetLocalCertificate, and clientEvents sees, and can change, the final answer.
		/// </summary>
		public virtual void ValidateCertificateCore(byte[] certData, string subject, string issuer, string status, bool[] accept) {
			if (MasterThread != null && !(SystemHelper.CurrentThread() == MasterThread)) {
				eventDispatcher.S(certData, subject, issuer, status, accept);
				WaitForConnection();
				return;
			}

			Certificate selected = GetSelectedCertificate();
			Certificate received = new Certificate(certData);

			if (acceptAnyServerCert) {
				accept[0] = true;
			}
			else if (selected != null) {
				byte[] selectedData = selected.GetCertificateData();
				if (!accept[0] && selectedData.Length != 0) {
					if (DataUtil.l(selectedData, BitLength.G)) {
						accept[0] = true;
					}
					else {
						accept[0] = DataUtil.o(selectedData, received.GetCertificateData());
					}
				}
			}
			if (!accept[0] && fallbackCertificate != null) {
				byte[] fallbackData = fallbackCertificate.GetCertificateData();
				if (fallbackData.Length != 0) {
					if (DataUtil.l(fallbackData, BitLength.G)) {
						accept[0] = true;
					}
					else {
						accept[0] = DataUtil.o(fallbackData, received.GetCertificateData());
					}
				}
			}

			receivedCertificate = received;

			if (clientEvents != null) {
				clientEvents.ValidateCertificateCore(certData, subject, issuer, status, accept);
			}
		}

		/// <summary>
		/// On success the session's credentials become credentials; when they differ, the old
		/// securityCredentials is disposed and replaced, so only one set is held for disposal. On
		/// failure the error is stored and the link closed. A result is raised when connected or
		/// failed, and sslState 3 ends NegotiateSsl's wait loop.
		/// </summary>
		public virtual void OnSslHandshakeResult(BleException error) {
			if (MasterThread != null && !(SystemHelper.CurrentThread() == MasterThread)) {
				eventDispatcher.A(error);
				WaitForConnection();
				return;
			}
			if (error == null) {
				LogStatus("SSL handshake complete.", cro);
				if (socketCore.GetSession() != null) {
					object sessionCredentials = socketCore.GetSession().GetCredentials();
					if (sessionCredentials != null && !sessionCredentials.Equals(credentials)) {
						if (securityCredentials is IDisposable) {
							((IDisposable) securityCredentials).Dispose();
						}
						securityCredentials = sessionCredentials;
					}
					credentials = sessionCredentials;
				}
			}
			else {
				j(error);
				LogStatus("SSL connection broken.", cro);
				try {
					ProcessConnection(false, false);
				} catch (BleException) {
				}
			}
			if ((connectionState == 2) || (error != null)) {
				OnConnectResult(error);
			}
			sslState = 3;
		}

		internal void OnSslComplete(BleException error, object context, object state) {
			if (error != null) {
				j(error);
				LogStatus("SSL connection broken.", cro);
			}
			else {
				LogStatus("SSL handshake complete.", cro);
			}
			CloseSsl(error, context, state, true);
		}

		/// <summary>
		/// When cro is not set, socketCore gets SetWriteNoResponse(true) and Reset(); otherwise the
		/// link is closed with errors ignored. The connect result and sslState 3 follow, as in
		/// OnSslHandshakeResult.
		/// </summary>
		internal void CloseSsl(BleException error, object context, object state, bool notify) {
			if (cro == null) {
				socketCore.SetWriteNoResponse(true);
				socketCore.Reset();
			}
			else {
				try {
					ProcessConnection(false, false);
				} catch (BleException) {
				}
			}
			if (cro == null) {
				socketCore.SetWriteNoResponse(true);
				socketCore.Reset();
			}
			else {
				try {
					ProcessConnection(false, false);
				} catch (BleException) {
				}
			}
			if ((connectionState == 2) || (error != null)) {
				OnConnectResult(error);
			}
			sslState = 3;
		}

		private void OnTunnelConnected() {
			requestDone = true;
			FireReady();
		}

		/// <summary>
		/// Marshalled only when SynchronizeConnectionStatusEvent is on. With an error, its code and
		/// message replace 0 and OK.
		/// </summary>
		public void LogStatus(string message, BleException error) {
			if (syncConnectionStatus && MasterThread != null && !(SystemHelper.CurrentThread() == MasterThread)) {
				eventDispatcher.S(message, error);
				WaitForConnection();
				return;
			}
			if (error == null) {
				FireStatus(message, 0, "OK", "");
			}
			else {
				FireStatus(message, error.ErrorCode(), error.ErrorMessage(), "");
			}
		}

		/// <summary>
		/// Sets the final state, 2 on success and 0 on error, and passes it to firewallSettings.o
		/// before raising the event. A successful proxied connect also raises FireReady through
		/// OnTunnelConnected.
		/// </summary>
		public void OnConnectResult(BleException error) {
			if (MasterThread != null && !(SystemHelper.CurrentThread() == MasterThread)) {
				eventDispatcher.u(error);
				WaitForConnection();
				return;
			}
			connectionState = (error == null) ? 2 : 0;
			if (firewallSettings != null) {
				firewallSettings.o(connectionState == 2);
			}
			if (error != null) {
				FireConnectResult(error.ErrorCode(), error.ErrorMessage());
			}
			else {
				FireConnectResult(0, "OK");
				if (UsesFirewall()) {
					OnTunnelConnected();
				}
			}
		}

		/// <summary>
		/// SSL and connection state are reset before logging and raising the disconnect, so
		/// handlers already see the link as closed.
		/// </summary>
		public void OnConnectFailed(BleException error) {
			if (MasterThread != null && !(SystemHelper.CurrentThread() == MasterThread)) {
				eventDispatcher.l(error);
				WaitForConnection();
				return;
			}
			sslState = 0;
			connectionState = 0;
			if (firewallSettings != null) {
				firewallSettings.o(false);
			}
			LogStatus("Remote host disconnected.", error);
			if (error != null) {
				FireDisconnect(error.ErrorCode(), error.ErrorMessage());
			}
			else {
				FireDisconnect(0, "OK");
			}
		}

		/// <summary>
		/// Each Fire method forwards to eventListener only when one is attached; otherwise the
		/// event is dropped.
		/// </summary>
		public virtual void FireConnectResult(int code, string description) {
			if (eventListener != null) {
				eventListener.F(code, description);
			}
		}

		public virtual void FireStatus(string message, int code, string description, string detail) {
			if (eventListener != null) {
				eventListener.F(message, code, description);
			}
		}

		public virtual void FireDataIn(byte[] data, bool isLine) {
			if (eventListener != null) {
				eventListener.T(data, isLine);
			}
		}

		public virtual void OnIncomingBinary(int code, byte[] data) {
		}

		public override void FireError(int code, string description) {
			if (eventListener != null) eventListener.G(code, description);
		}

		public virtual void FireReady() {
			if (eventListener != null) {
				eventListener.F();
			}
		}

		public virtual void FireDisconnect(int code, string description) {
			if (eventListener != null) {
				eventListener.H(code, description);
			}
		}

		public virtual void OnErrorDetail(int code, string description, string detail) {
		}

		/// <summary>
		/// Indexed by the SOCKS5 reply code, 1 to 8; entry 0 is never shown, since code 0 means
		/// success.
		/// </summary>
		private static string[] Socks5Errors = new string[]{
			"",
			"General SOCKS server failure.",
			"Connection not allowed by ruleset.",
			"Network unreachable.",
			"Host unreachable.",
			"Connection refused.",
			"TTL expired.",
			"Command not supported.",
			"Address type not supported."
		};

		/// <summary>
		/// Indexed by the SOCKS4 reply code minus 90.
		/// </summary>
		private static string[] Socks4Errors = new string[]{
			"",
			"Request rejected or failed.",
			"Request rejected because SOCKS server cannot connect to identd on the client.",
			"Request rejected because the client program and identd report different user-ids."
		};

		/// <summary>
		/// -1 until the first probe, then 1 or 0. It is static, so one probe serves every instance.
		/// </summary>
		private static int tls13Probe = -1;
	}
}
