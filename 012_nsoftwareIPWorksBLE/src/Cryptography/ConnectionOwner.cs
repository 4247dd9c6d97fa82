/*
 * Keeps the table of accepted connections and relays their events. When the accept loop hands over
 * a socket, QK checks the blocked and allowed host lists, lets FireConnectionRequest change the
 * decision, creates a connection carrying the server's settings, stores it in bky under a
 * generated ID and runs it on the thread pool. The Handle methods raise events through u and keep
 * bky and the connected-ID list bkz in step under the crr lock. GetNtlmLog stops listening and
 * waits until bky is empty, and XD reads and writes settings by key name.
 */
using System.Globalization;
using System.Security;
using System.Threading;
using System.Net.Sockets;

namespace nsoftware.IPWorksBLE.Cryptography {
internal partial class ConnectionOwner : WebServerHandle {
  public override void Reset() {
    this.InitializeDefaults();
  }
  /// <summary>
  /// Sets the values Reset restores: room for 100000 connections in bkv, an empty connection table
  /// bky and connected list bkz, a preferred DH group size of 2048 in bkx, a maximum line length of
  /// 2048 in g, no default connection timeout and a BTDefaultMTU value d of 0.
  /// </summary>
  private void InitializeDefaults() {
    this.bkv = 100000;
    this.P = false;
    this.F = false;
    this.n = new CertificateValidator();
    this.bkx = 2048;
    this.bky = new System.Collections.Hashtable();
    this.bkz = new ObjectList();
    this.bla = EmptyBytes.h;
    this.J = false;
    this.r = 0;
    this.blb = 0;
    this.g = 2048;
    this.d = 0;
    SetTimeout(0);
    // Buffer sizes change only when Constants.N() is 6 or more; below that the inherited sizes
    // stay.
    if (!(Constants.N() < 6)) {
      this.SetInBufferSize(65536);
      this.SetOutBufferSize(16384);
    }
    base.i = false;
    this.domain = true;
  }

  /// <summary>
  /// Turning the value on while crq is false first runs GetNtlmLog, which stops listening and waits
  /// for all connections to leave the table, before the base sees the value.
  /// </summary>
  public override void XU(bool value) {
    if (value && !this.crq) {
      this.GetNtlmLog();
    }
    base.XU(value);
  }

  /// <summary>
  /// GetConnection raises error 126 for an unknown ID, so this method, the other send methods and
  /// Disconnect fail at once on a stale connection ID.
  /// </summary>
  public virtual void SendFile(object connectionId, string fileName) {
    ((TcpConnection2) this.GetConnection(connectionId)).SendFile(fileName);
  }

  public void SendBytes(object connectionId, byte[] data) {
    ((TcpConnection2) this.GetConnection(connectionId)).WriteAll(data);
  }

  public void SendRaw(object connectionId, byte[] data) {
    ((TcpConnection2) this.GetConnection(connectionId)).SendDataRaw(data);
  }

  public virtual void SendText(object connectionId, string text) {
    this.SendRaw(connectionId, DataUtil.JC(text, this.FF()));
  }

  public virtual void Disconnect(object connectionId) {
    ((TcpConnection2) this.GetConnection(connectionId)).ChangeConnection(false);
  }

  /// <summary>
  /// The P flag is tested and set under crr, so a call that arrives while another is running
  /// returns at once. A BleException from stopping the listener is ignored so shutdown goes on, and
  /// P is cleared in finally so later calls can run.
  /// </summary>
  public virtual void GetNtlmLog() {
    lock (this.crr) {
      if (this.P) {
        return;
      }
      this.P = true;
      try {
        this.SetListening(false);
      }
      catch (BleException) {
        // do nothing
      }
    }
    try {
      // Waits until bkz holds as many IDs as bky, that is until each stored connection has either
      // reported success or been removed by a failing HandleConnected.
      while (this.bkz.Count < SystemHelper.CountOf(this.bky)) {
        this.WaitRemaining();
      }
      // A clone is iterated because ProcessConnection can lead to HandleDisconnected removing
      // entries from bky; each ID is looked up again under crr and skipped when it is already
      // gone.
      System.Collections.Hashtable connections = (System.Collections.Hashtable) (((System.Collections.Hashtable) this.bky).Clone());
      System.Collections.IEnumerator keys = SystemHelper.GetKeysEnumerator(connections);
      while (keys.MoveNext()) {
        object connectionID = keys.Current;
        object connection = null;
        lock (this.crr) {
          connection = SystemHelper.SyncGet(this.bky, connectionID);
        }
        if (connection != null && connection is TcpConnection2) {
          ((TcpConnection2) connection).ProcessConnection(false, false);
        }
      }
      // Finishes only when bky is empty, emptied by HandleDisconnected and failed HandleConnected
      // calls; bkz is then cleared for the next run.
      while (SystemHelper.CountOf(this.bky) > 0) {
        this.WaitRemaining();
      }
      this.bkz.Clear();
    }
    finally {
      this.P = false;
    }
  }

  /// <summary>
  /// The value stored in F is what CanUseSecureLayer returns and what QK hands to each new
  /// connection's OnSecureChanged.
  /// </summary>
  public override void OnSecureChanged(bool value) {
    this.F = value;
  }

  public override bool CanUseSecureLayer() {
    return this.F;
  }

  /// <summary>
  /// Each branch matches a key name with config.u. When config.Y() is true it returns the current
  /// value as text; otherwise it applies the value from the config line and returns an empty
  /// string. Unmatched keys go to base.XD.
  /// </summary>
  protected internal override string XD(ConfigLine config) {
    if (config.u("MaxConnections")) {
      if (config.Y()) {
        return this.CloseRecordFile().ToString() ?? "";
      }
      this.SetMaxConnections(config.x());
    }
    else if (config.u("MaxLineLength") || config.u("DefaultMaxLineLength")) {
      if (config.Y()) {
        return this.ResetState2().ToString() ?? "";
      }
      // MaxLineLength and DefaultMaxLineLength are two names for the same g value, which QK gives
      // each new connection as its maximum line length.
      this.SetDefaultMaxLineLength(config.x());
    }
    else if (config.u("PreferredDHGroupBits")) {
      if (config.Y()) {
        return this.bkx.ToString() ?? "";
      }
      this.bkx = config.x();
    }
    else if (config.u("SSLProvider")) {
      if (config.Y()) {
        return this.GetSslProviderName() ?? "";
      }
      this.SetSslProviderName(config.V());
    }
    else if (config.u("SSLCipherStrength")) {
      if (config.Y()) {
        return this.GetCipherStrength().ToString() ?? "";
      }
      this.SetCipherStrength(config.x());
    }
    else if (config.u("SSLEnabledProtocols")) {
      if (config.Y()) {
        return this.GetEnabledProtocols().ToString() ?? "";
      }
      this.SetEnabledProtocols(config.x());
    }
    else if (config.u("SSLEnabledCipherSuites") || config.u("DefaultSSLEnabledCipherSuites")) {
      // A non-empty config.H() names a connection, and the key then acts on that BleConnection;
      // without it the server-wide algorithm list is read or set.
      if (!DataUtil.hZ(config.H())) {
        BleConnection id = (BleConnection) this.GetConnection(config.H());
        if (config.Y()) return id.ResetState2();
        id.SetPeerAddress(config.V());
      }
      else {
        if (config.Y()) return this.GetSslAlgorithmList();
        this.SetSslAlgorithmList(config.j());
      }
    }
    else if (config.u("SSLSecurityFlags")) {
      if (config.Y()) {
        return this.GetSecurityFlags().ToString() ?? "";
      }
      this.SetSecurityFlags(config.x());
    }
    else if (config.u("SSLClientMode")) {
      if (config.Y()) {
        return this.GetSslClientMode().ToString() ?? "";
      }
      this.SetSslClientMode(config.d());
    }
    else if (config.u("KeepAlive")) {
      if (config.Y()) {
        return this.GetTcpKeepAlive().ToString() ?? "";
      }
      this.SetTcpKeepAlive(config.d());
    }
    else if (config.u("Linger")) {
      if (config.Y()) {
        return this.GetLinger().ToString() ?? "";
      }
      this.SetLinger(config.d());
    }
    else if (config.u("DefaultConnectionTimeout")) {
      // The getter returns GetThreadUICulture(), which reads the same blb field that
      // SetDefaultConnectionTimeout writes.
      if (config.Y()) {
        return this.GetThreadUICulture().ToString() ?? "";
      }
      this.SetDefaultConnectionTimeout(config.x());
    }
    else if (config.u("AllowedClients")) {
      // AllowedClients is kept in h through SetTls13KeyShareGroups and read back by
      // GetPendingBytes; IsAllowed checks h for every accepted socket.
      if (config.Y()) return this.GetPendingBytes();
      this.SetTls13KeyShareGroups(config.V());
    }
    else if (config.u("BlockedClients")) {
      // BlockedClients is kept in v under crr and read back through GetUseCustomEventQueue, which
      // IsBlocked also uses.
      if (config.Y()) return this.GetUseCustomEventQueue();
      this.SetBlockedClients(config.V());
    }
    else if (config.u("DefaultIdleTimeout")) {
      if (config.Y()) return this.GetDefaultIdleTimeout().ToString() ?? "";
      this.SetDefaultIdleTimeout(config.x());
    }
    else if (config.u("IdleTimeout")) {
      // IdleTimeout acts only on a named connection; without an ID both reading and setting fall
      // through and return an empty string.
      if (!DataUtil.hZ(config.H())) {
        TcpConnection2 id = this.GetConnection(config.H());
        if (config.Y()) return id.GetPendingBytes().ToString() ?? "";
        id.j(config.x());
      }
    }
    else if ((config.u("SSLNegotiatedVersion") || config.u("SSLNegotiatedCipherEncAlg")
        || config.u("SSLNegotiatedCipher") || config.u("SSLNegotiatedCipherSuite")
        || config.u("SSLNegotiatedKeySize") || config.u("SSLNegotiatedKeyExchange")
        || config.u("SSLNegotiatedKeyExchangeSize")) && config.Y()
    ) {
      // The negotiated TLS keys are read-only and per connection: they are handled only when
      // config.Y() is true, and config.l() is passed to that connection's own XD.
      if (!DataUtil.hZ(config.H())) {
        TcpConnection2 id = this.GetConnection(config.H());
        return id.XD(config.l());
      }
    }
    else if (config.u("BTDefaultMTU")) {
      if (config.Y()) {
        return this.d.ToString() ?? "";
      }
      // d is copied onto each new connection with SetBtMtu in QK.
      this.d = config.x();
    }
    else {
      return base.XD(config);
    }
    return "";
  }

  public byte[] GetThreadCulture() {
    return this.bla;
  }

  public bool GetTls12Groups() {
    return this.J;
  }

  public void SetSingleLine(bool value) {
    this.J = value;
  }

  public string GetPendingBytes() {
    return this.h;
  }

  public void SetTls13KeyShareGroups(string value) {
    this.h = value;
  }

  public string GetUseCustomEventQueue() {
    lock (this.crr) {
      return this.v;
    }
  }

  public void SetBlockedClients(string value) {
    lock (this.crr) {
      this.v = value;
    }
  }

  public int GetConnectionTimeout() {
    return this.r;
  }

  /// <summary>
  /// r is what GetConnectionTimeout returns and what QK gives each new connection as its timeout;
  /// socketCore.vE receives whether it is positive.
  /// </summary>
  public virtual void SetDefaultTimeout(int value) {
    this.r = value;
    this.socketCore.vE(value > 0);
  }

  public int GetThreadUICulture() {
    return this.blb;
  }

  public void SetDefaultConnectionTimeout(int value) {
    this.blb = value;
  }

  public virtual int GetDefaultIdleTimeout() {
    return this.blc;
  }

  public virtual void SetDefaultIdleTimeout(int value) {
    this.blc = value;
  }

  public int ResetState2() {
    return this.g;
  }

  public void SetDefaultMaxLineLength(int value) {
    this.g = value;
  }

  /// <summary>
  /// This is the capacity test the accept loop runs before QK. With bkv at 2 and two stored
  /// connections, 2 &lt; 2 is false, and the socket is closed with an 'Out of connection slots.'
  /// error.
  /// </summary>
  protected internal override bool QZ() {
    return this.bky.Count < this.bkv;
  }

  /// <summary>
  /// Checks run only when starting with IsProxyEnabled() true. A server certificate is required
  /// (error 282). With sslProvider 1 and all bits of 12288 set in the enabled protocols,
  /// IsTls13Supported() must hold (error 202). The cipher suite list is also validated.
  /// </summary>
  public override void SetListening(bool listen) {
    if (listen) {
      if (this.IsProxyEnabled()) {
        if (this.GetServerCertificate() == null) {
          string exceptionMessage = "A valid certificate is required before the server can be activated.";
          throw new BleException(282, exceptionMessage);
        }
        if (base.sslProvider == 1 && (this.GetEnabledProtocols() & 12288) == 12288) {
          if (!(this.IsTls13Supported())) {
            throw new BleException(202, "TLS1.3 is not supported on the current version of Windows.");
          }
        }
        TcpConnection2.ValidateCipherSuites(((EmptyBytes) this).H(), this.GetSslAlgorithmList());
      }
    }
    base.SetListening(listen);
  }

  protected internal override bool QK(Socket socket) {
    // The decision lives in a one-element array so FireConnectionRequest can change it; it is set
    // from the block and allow lists, with blocking tested first.
    bool[] flagAcceptConnection = new bool[] { this.bky.Count < this.bkv };
    flagAcceptConnection[0] = !this.IsBlocked(SystemHelper.SocketAddressText(socket)) && this.IsAllowed(SystemHelper.SocketAddressText(socket));
    FireConnectionRequest(SystemHelper.SocketAddressText(socket), SystemHelper.GetSocketPort(socket), flagAcceptConnection);
    if (flagAcceptConnection[0]) {
      // The ID joins the socket's hash code and BufferUtil.IQ() as text; for example, hash code
      // 1234 and IQ() of 5 give "12345".
      string connectionID = socket.GetHashCode().ToString() + BufferUtil.IQ().ToString();
      TcpConnection2 connection = CreateConnection(
          socket,
          connectionID);
      // The server's settings are copied one by one. SSL client mode is always set false for
      // accepted connections, and the server certificate and CA certificates go along.
      connection.SetAutoPause(false);
      connection.SetTimeout(this.GetConnectionTimeout());
      connection.SetConnectionTimeout(this.GetThreadUICulture());
      connection.SetEncryptionKey(this.GetThreadCulture());
      connection.SetSingleLineMode(this.GetTls12Groups());
      connection.SetMaxLineLength(this.ResetState2());
      connection.SetLinger(this.GetLinger());
      connection.SetTcpNoDelay(this.GetTcpNoDelay());
      connection.SetKeepAliveTime(this.GetKeepAliveTime());
      connection.SetTcpKeepAlive(this.GetTcpKeepAlive());
      connection.SetOutBufferSize(this.GetOutBufferSize());
      connection.SetInBufferSize(this.GetInBufferSize());
      connection.SetCloseStreamAfterTransfer(this.GetCloseStreamAfterTransfer());
      connection.SetMaxTransferRate(this.GetMaxTransferRate());
      ((EmptyBytes) connection).l(this.FP());
      ((EmptyBytes) connection).p(this.FF());
      connection.SetThreadCulture(((ComponentBase) this).GetThreadCulture());
      connection.SetThreadUICulture(((ComponentBase) this).GetThreadUICulture());
      connection.SetKeepAliveInterval(this.GetKeepAliveInterval());
      connection.SetBlocking(this.IsBlocking());
      connection.SetMasterThread(this.crs);
      connection.SetProviderName(this.GetProviderName());
      connection.SetCipherStrength(this.GetCipherStrength());
      connection.SetSslAlgorithmList(this.GetSslAlgorithmList());
      connection.SetEnabledProtocols(this.GetEnabledProtocols());
      connection.SetTls12Groups(((TcpConnection2) this).GetTls12Groups());
      connection.SetTls13SupportedGroups(this.GetTls13SupportedGroups());
      connection.SetTls13KeyShareGroups(this.GetTls13KeyShareGroups());
      connection.SetTls13SignatureAlgorithms(this.MarkWriteStart());
      connection.SetSecurityFlags(this.GetSecurityFlags());
      connection.SetReuseSslSession(this.GetReuseSslSession());
      connection.SetProxyType(this.GetProxyType());
      connection.SetProviderName(this.GetProviderName());
      connection.SetSslClientMode(false);
      connection.SetServerCertificate(this.GetServerCertificate());
      connection.SetServerCaCerts(this.GetServerCaCerts());
      connection.OnSecureChanged(this.CanUseSecureLayer());
      connection.CopyFrom(this);
      connection.SetEnableRenegotiation(this.GetEnableRenegotiation());
      connection.dhParamSize = this.bkx;
      connection.j(this.GetDefaultIdleTimeout());
      connection.SetAllowPlatformAes(this.GetAllowPlatformAes());
      connection.SetLogSslPackets(base.GetUseCustomEventQueue());
      connection.SetAllowWeakDhKeys(this.GetAllowWeakDhKeys());
      connection.SetSslKeyLogFile(this.GetSslKeyLogFile());
      connection.SetCertConfig(this.GetCertConfig());
      connection.SetSslProvider(this.GetSslProvider());
      connection.SetBtMtu(this.d);
      // The entry is stored before the work item is queued, so by the time the connection reports
      // through HandleConnected its ID is already in bky.
      SystemHelper.SyncSet((System.Collections.IDictionary) this.bky, (object) connectionID, (object) connection);
      System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(this.RunConnection), (object) connection);
    }
    return flagAcceptConnection[0];
  }

  /// <summary>
  /// Runs on a thread-pool thread. The component's culture names, when set, are applied to this
  /// thread, and any failure such as an unknown culture name is ignored. ProcessConnection(true,
  /// false) then runs while holding the connection's r() lock object.
  /// </summary>
  protected internal virtual void RunConnection(object state) {
    try {
      if (!DataUtil.hZ(((ComponentBase) this).GetThreadUICulture())) {
        System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(
            ((ComponentBase) this).GetThreadUICulture());
      }
      if (!DataUtil.hZ(((ComponentBase) this).GetThreadCulture())) {
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo(
            ((ComponentBase) this).GetThreadCulture());
      }
    }
    catch(System.Exception ) {
      /* do nothing */
    }
    BleConnection connection = (BleConnection) state;
    object syncRoot = ((EmptyBytes) connection).r();
    lock (syncRoot) {
      connection.ProcessConnection(true, false);
    }
  }

  /// <summary>
  /// The default connection shares the server's crr lock and receives the CertificateValidator n
  /// made in InitializeDefaults; an override changes the type that QK configures.
  /// </summary>
  protected internal virtual TcpConnection2 CreateConnection(Socket socket, string connectionId) {
    BleConnection connection = new BleConnection(
        this,
        socket,
        this.crr,
        connectionId);
    connection.SetCertificateHandler(this.n);
    return connection;
  }

  public void SetMaxConnections(int value) {
    lock (this.crr) {
      this.bkv = value;
    }
  }

  public int CloseRecordFile() {
    lock (this.crr) {
      return this.bkv;
    }
  }

  /// <summary>
  /// The lookup runs under crr; an unknown ID raises error 126, so callers never receive null.
  /// </summary>
  protected internal TcpConnection2 GetConnection(object connectionId) {
    object connection = null;
    lock (this.crr) {
      connection = SystemHelper.SyncGet(this.bky, connectionId);
    }
    if (connection == null) {
      throw new BleException(126, "Invalid connectionID.");
    }
    return (TcpConnection2) connection;
  }

  public bool IsHostName(string host) {
    if ((host.Contains(":"))) {
      return false;
    }
    for (int i = 0; i < host.Length; i++) {
      if (((host[i] >= 'a' && host[i] <= 'z') || (host[i] >= 'A' && host[i] <= 'Z')) || host[i] == '-') {
        return true;
      }
    }
    return false;
  }

  public bool IsAllowed(string entry) {
    // A null list, "*" or a blank list allows every client; the null test comes first, so Trim is
    // never called on null.
    if (!(this.h != null && !this.h.Equals("*")) || this.h.Trim().Equals("")) {
      return true;
    }
    // Entries are tried in order: first SNx.S against the address, then, for entries that look
    // like host names, an exact match against any address they resolve to.
    string[] hosts = DataUtil.G(this.h, ",");
    for (int i = 0; i < hosts.Length; i++) {
      string allowHostItem = hosts[i].Trim();
      if (SNx.S(entry, allowHostItem)) return true;
      if (IsHostName(allowHostItem)) {
        string[] addresses = SystemHelper.ResolveAllAddresses(allowHostItem);
        for (int j = 0; j < addresses.Length; j++) {
          if (addresses[j].ToString().Equals(entry)) return true;
        }
      }
    }
    return false;
  }

  /// <summary>
  /// Uses the same matching as IsAllowed, except that nothing is blocked when DataUtil.hZ holds for
  /// the list; the list is read under crr.
  /// </summary>
  public bool IsBlocked(string entry) {
    string blockedHosts = this.GetUseCustomEventQueue();
    if (DataUtil.hZ(blockedHosts)) return false;
    string[] hosts = DataUtil.G(blockedHosts, ",");
    for (int i = 0; i < hosts.Length; i++) {
      string blockHostItem = hosts[i].Trim();
      if (SNx.S(entry, blockHostItem)) return true;
      if (IsHostName(blockHostItem)) {
        string[] addresses = SystemHelper.ResolveAllAddresses(blockHostItem);
        for (int j = 0; j < addresses.Length; j++) {
          if (addresses[j].ToString().Equals(entry)) return true;
        }
      }
    }
    return false;
  }

  protected internal virtual void FireConnectionRequest(string address, int port, bool[] accept) {
    if (this.u != null) {
      this.u.f(address, port, accept);
    }
  }

  /// <summary>
  /// IDs not in bky are ignored. Status 0 adds the ID to bkz before Connected fires. Any other
  /// status fires Connected and then drops the ID from bky, which lets GetNtlmLog's count wait
  /// finish for failed connections.
  /// </summary>
  public void HandleConnected(object connectionId, int statusCode, string description) {
    if (this.bky.ContainsKey(connectionId)) {
      if (statusCode == 0) {
        lock (this.crr) {
          this.bkz.Add(connectionId);
        }
      }
      this.FireConnected((string) connectionId, statusCode, description);
      if (statusCode != 0) {
        lock (this.crr) {
          if (this.bky.ContainsKey(connectionId)) {
            this.bky.Remove(connectionId);
          }
        }
      }
    }
  }

  protected internal virtual void FireConnected(string connectionId, int statusCode, string description) {
    if (this.u != null) {
      this.u.X(connectionId, statusCode, description);
    }
  }

  public void HandleDataIn(object connectionId, byte[] data, bool endOfLine) {
    this.FireDataIn((string) connectionId, data, endOfLine);
  }

  protected internal virtual void FireDataIn(string connectionId, byte[] data, bool endOfLine) {
    if (this.u != null) {
      this.u.A(connectionId, data, endOfLine);
    }
  }

  /// <summary>
  /// Disconnected fires while the ID is still in bky, so GetConnection still works inside the
  /// handler; the ID leaves bkz and bky afterwards.
  /// </summary>
  public void HandleDisconnected(object connectionId, int statusCode, string description) {
    if (this.bky.ContainsKey(connectionId)) {
      this.FireDisconnected((string) connectionId, statusCode, description);
      lock (this.crr) {
        if (this.bkz.Contains(connectionId)) {
          this.bkz.r(connectionId);
        }
        this.bky.Remove(connectionId);
      }
    }
  }

  protected internal virtual void FireDisconnected(string connectionId, int statusCode, string description) {
    if (this.u != null) {
      this.u.o(connectionId, statusCode, description);
    }
  }

  public void HandleReady(object connectionId) {
    this.FireConnectionReady((string) connectionId);
  }

  public virtual void FireConnectionReady(string connectionId) {
    if (this.u != null) {
      this.u.t(connectionId);
    }
  }

  public void HandleError(object connectionId, int errorCode, string description) {
    this.FireConnectionError((string) connectionId, errorCode, description);
  }

  protected internal virtual void FireConnectionError(string connectionId, int errorCode, string description) {
    if (this.u != null) {
      // The description gets the ID as a prefix; FireError uses ID "0", so a server error reads
      // like "0: Out of connection slots.".
      this.u.n(connectionId, errorCode, connectionId + ": " + description);
    }
  }

  public override void FireError(int errorCode, string description) {
    this.FireConnectionError("0", errorCode, description);
  }

  /// <summary>
  /// These forwarders pass values on through bkw and do nothing while bkw is null.
  /// </summary>
  public virtual void ForwardResult(object connectionId, string value) {
    if (this.bkw != null) {
      this.bkw.L((string) connectionId, value);
    }
  }

  public virtual void ForwardUpdate(object connectionId, byte[] data, string first, string second, string third, bool[] accept) {
    if (this.bkw != null) {
      this.bkw.X((string) connectionId, data, first, second, third, accept);
    }
  }

  public virtual void ForwardCharacteristics(object connectionId, string first, string second, int[] codes, string[] names, string[] values, string[] descriptions) {
    if (this.bkw != null) {
      this.bkw.B((string) connectionId, first, second, codes, names, values, descriptions);
    }
  }

  /// <summary>
  /// After the base wait, it also waits on each connection whose GetPendingBytes() is above zero,
  /// iterating a clone so connections may leave bky meanwhile.
  /// </summary>
  internal override void WaitForTimeout(int timeout) {
    base.WaitForTimeout(timeout);
    System.Collections.Hashtable connections = (System.Collections.Hashtable) (((System.Collections.Hashtable) this.bky).Clone());
    System.Collections.IEnumerator keys = SystemHelper.GetKeysEnumerator(connections);
    while (keys.MoveNext()) {
      object connectionID = keys.Current;
      TcpConnection2 connection = (TcpConnection2) SystemHelper.SyncGet(connections, connectionID);
      if (connection != null && connection.GetPendingBytes() > 0) {
        connection.WaitForTimeout(timeout);
      }
    }
  }
}
}
