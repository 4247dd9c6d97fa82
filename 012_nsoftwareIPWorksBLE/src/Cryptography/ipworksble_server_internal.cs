/*
 * Provides two connection bases. HttpComponentBase collects incoming data in bld, takes lines
 * ending in the terminator from GetEncryptionKey into ble, and writes received content to the
 * stream F or to a file opened from X, releasing both in GetPendingBytes. WebServerHandle owns the
 * listening socket bri: SetListening creates, configures, binds and listens on it, then starts
 * thread U on GetSynchronizeEvents, which accepts sockets, tests capacity with QZ and hands each
 * to QK while r is true. SetAllowWeakDhKeys clears r, closes bri and can wait for U to end.
 */
using System.Security;
using System.Threading;
using System.Net.Sockets;

namespace nsoftware.IPWorksBLE.Cryptography {
internal partial class HttpComponentBase : TcpConnection2 {
  /// <summary>
  /// When GetProxyType() is 0, the mode comes from the remote port: 2 when it equals blj and 1
  /// otherwise. Any other type is used as it is.
  /// </summary>
  internal override void UpdateEffectiveProxy() {
    this.effectiveProxyMode = this.GetProxyType();
    if (this.effectiveProxyMode == 0) {
      this.effectiveProxyMode = this.GetRemotePort() == blj ? 2 : 1;
    }
  }

  public virtual int GetUseCustomEventQueue() {
    return this.Q;
  }

  public virtual void SetMode(int value) {
    this.Q = value;
  }

  public virtual string CaptureMasterThread() {
    return this.X;
  }

  public virtual void SetLocalFile(string fileName) {
    this.X = DataUtil.k(fileName);
    // A non-empty file name drops any stream set by SetLocalStream, so output goes to the file; an
    // empty name leaves the stream in place.
    if ((this.X.Length != 0)) {
      this.F = null;
    }
  }

  public void SetLocalStream(IDataStream stream) {
    this.F = stream;
  }

  public virtual void SetUploadStream(IDataStream stream) {
    this.P = stream;
  }

  internal override void ResetState() {
    base.ResetState();
    sslState = 1;
  }

  internal void SendString(string text, int mode) {
    this.nv(ResponseReader.o(text), mode);
  }

  internal void SetRange(string text) {
    this.WriteString(text, null);
  }

  internal void WriteString(string text, IDataStream stream) {
    // Mode 1 keeps text written to a stream out of the OnIncomingBinary count.
    this.WriteBytes(ResponseReader.o(text), 1, stream);
  }

  internal override void nv(byte[] data, int mode) {
    this.WriteBytes(data, 0, data.Length, mode, null);
  }

  internal void WriteBytes(byte[] data, int mode, IDataStream stream) {
    this.WriteBytes(data, 0, data.Length, mode, stream);
  }

  /// <summary>
  /// With a stream, the bytes go to it and, unless mode is 1, are counted through OnIncomingBinary;
  /// IO errors become error 304. Without a stream they go to k with the given mode.
  /// </summary>
  internal void WriteBytes(byte[] data, int offset, int count, int mode, IDataStream stream) {
    if (stream != null) {
      try {
        stream.nX(data, offset, count);
        if (mode != 1) this.OnIncomingBinary(count, data);
      }
      catch (System.IO.IOException e) {
        throw new BleException(304, e.Message);
      }
    }
    else {
      this.k(data, offset, count, mode);
    }
  }

  /// <summary>
  /// Does nothing once connected; otherwise, under crr, reading is turned off, bld.S() runs and
  /// ProcessConnection(true, true) is called.
  /// </summary>
  internal virtual void GetTls13KeyShareGroups() {
    lock(this.crr) {
      if (this.IsConnected()) {
        return;
      }
      this.SetReadEnabled(false);
      this.bld.S();
      this.ProcessConnection(true, true);
    }
  }

  /// <summary>
  /// Empty or null text gives an empty string. Otherwise a CRLF pair is appended, or \n\r\n when
  /// the text already ends in CR, so a blank line always exists, and the index of the first one
  /// plus 2 is passed to DataUtil.vv. Example: "A: 1" becomes "A: 1\r\n\r\n", end is 4 and vv gets
  /// 6.
  /// </summary>
  protected internal static string SetThreadCulture(string text) {
    if (text == null || text.Length == 0) {
      return "";
    }
    string padded = text.EndsWith("\r", System.StringComparison.Ordinal) ? text + "\n\r\n" : text + "\r\n\r\n";
    int end = padded.IndexOf("\r\n\r\n", System.StringComparison.Ordinal);
    return DataUtil.vv(padded, 0, (end + 2));
  }

  /// <summary>
  /// True when output has a target, either a stream or a non-empty file name.
  /// </summary>
  protected internal bool WaitShort() {
    return this.F != null || this.X.Length != 0;
  }

  /// <summary>
  /// With stream P, returns Length minus Position, so 100 and 30 give 70. An empty, unread
  /// MemoryStream with P.Qy() above zero gives Qy(), and so does an IOException from the stream;
  /// any other exception gives 0. Without P, a non-empty blf returns file.d() and raises error 303
  /// when file.S() is false; otherwise the result is 0.
  /// </summary>
  protected internal long GetNtlmLog() {
    if (this.P != null) {
      try {
        try {
          System.IO.Stream stream = this.P.F;
          if (stream.Length == 0 && stream.Position == 0
              && stream is System.IO.MemoryStream && this.P.Qy() > 0) return this.P.Qy();
          return stream.Length - stream.Position;
        }
        catch (System.IO.IOException ) {
          // do nothing
        }
        return this.P.Qy();
      }
      catch (System.Exception ) {
        return 0;
      }
    }
    if (blf != null && blf.Length > 0) {
      AddressParser file = new AddressParser(blf);
      if (!(file.S())) {
        throw new BleException(303, "Specified file does not exist.");
      }
      return file.d();
    }
    return 0;
  }

  /// <summary>
  /// Offset 0 first calls w() on the existing file when S() holds. The file X is then opened
  /// through SfE with "w", k(offset) is called, and S(offset) is called too when offset is
  /// positive. An IOException becomes error 304, which is thrown when blg is 0, passed to BJ when
  /// it is 1 and dropped for any other value.
  /// </summary>
  protected internal virtual void OpenLocalFile(long offset) {
    try {
      if (offset == 0) {
        AddressParser file = new AddressParser(this.X);
        if (file.S()) file.w();
      }
      this.W = new SfE(this.X, "w");
      this.W.k(offset);
      if (offset > 0) this.W.S(offset);
    }
    catch (System.IO.IOException ) {
      BleException error = new BleException(304, "Cannot open/write file \"" + this.X + "\".");
      switch (this.blg) {
        case 0:
          throw error;
        case 1:
          this.BJ(error);
        break;
      }
    }
  }

  /// <summary>
  /// The stream F wins over the file W, and the terminator is written after the data only when it
  /// is non-empty; with neither set, nothing is written. On an IO error both outputs are released
  /// through GetPendingBytes before error 304 is raised.
  /// </summary>
  protected internal void WriteLocalData(byte[] data, int offset, int count, byte[] terminator) {
    if (this.F != null) {
      try {
        this.F.nX(data, offset, count);
        if (terminator.Length != 0) this.F.QU(terminator);
      }
      catch (System.IO.IOException ) {
        this.GetPendingBytes();
        throw new BleException(304, "Cannot write to local stream.");
      }
    }
    else if (this.W != null) {
      try {
        this.W.k(data, offset, count);
        if (terminator.Length != 0) this.W.N(terminator);
      }
      catch (System.IO.IOException ) {
        this.GetPendingBytes();
        throw new BleException(304, "Cannot write file \"" + this.X + "\".");
      }
    }
  }

  /// <summary>
  /// F is closed with QR() and detached only when GetCloseStreamAfterTransfer() is true; otherwise
  /// it stays set. W is always finished with N() and detached. IO errors are ignored, so the second
  /// release still runs if the first fails.
  /// </summary>
  protected internal void GetPendingBytes() {
    if (this.F != null && this.GetCloseStreamAfterTransfer()) {
      try {
        this.F.QR();
      }
      catch (System.IO.IOException ) {
        // do nothing
      }
      finally {
        this.F = null;
      }
    }
    if (this.W != null) {
      try {
        this.W.N();
      }
      catch (System.IO.IOException ) {
        // do nothing
      }
      finally {
        this.W = null;
      }
    }
  }

  internal bool GetTimeout() {
    return this.TryExtractLine(true);
  }

  /// <summary>
  /// When bld.FN finds the terminator at index i and extract is true, bytes 0 to i-1 of bld.V() are
  /// decoded into ble and bld.k(0, i plus the terminator length) is called. An empty terminator
  /// never matches. Example: i of 3 with a two-byte terminator decodes three bytes and passes 5.
  /// </summary>
  internal bool TryExtractLine(bool extract) {
    int index = -1;
    int terminatorLength = 0;
    byte[] terminator = this.GetEncryptionKey();
    if (terminator.Length != 0) {
      index = this.bld.FN(terminator);
      terminatorLength = terminator.Length;
    }
    if ((index != -1 & extract)) {
      byte[] buffer = this.bld.V();
      this.ble = this.DecodeString(buffer, 0, index);
      this.bld.k(0, (index + terminatorLength));
    }
    return index != -1;
  }

  /// <summary>
  /// Blocks until a line is in ble. A buffered line is taken at once; otherwise reading is turned
  /// on and WaitRemaining repeats until FireDataIn fills ble. If the connection closes first, it
  /// throws the stored cro or error 32000.
  /// </summary>
  internal virtual void ResetState2() {
    this.FN();
    this.ble = null;
    if (this.bld.l() > 0 && this.GetTimeout()) {
    }
    else {
      this.SetReadEnabled(true);
      this.WaitForTimeout(0);
      while (this.ble == null) {
        if (!(this.IsConnected())) {
          throw this.cro != null ? this.cro : new BleException(32000, "Connection closed.");
        }
        this.WaitRemaining();
      }
    }
  }

  /// <summary>
  /// Waits once under crr: it takes a buffered line when there is one, otherwise it turns reading
  /// on for one WaitRemaining and off again, so ble may still be null on return.
  /// </summary>
  internal virtual void GetConnectionTimeout() {
    lock (this.crr) {
      this.FN();
      this.ble = null;
      if (this.bld.l() > 0) {
        if (this.GetTimeout()) return;
      }
      this.SetReadEnabled(true);
      this.WaitRemaining();
      this.SetReadEnabled(false);
    }
  }

  protected internal virtual string DecodeString(byte[] data, int offset, int count) {
    return DataUtil.vw(data, offset, count);
  }

  /// <summary>
  /// A full line arriving while bld is empty is decoded straight into ble. Otherwise the data goes
  /// into bld, bld.r(DataUtil.hx(GetEncryptionKey())) is called at end of line, and if GetTimeout
  /// finds no line the method returns with reading still on. Reading is turned off only once ble
  /// holds a line.
  /// </summary>
  public override void FireDataIn(byte[] data, bool endOfLine) {
    if (this.bld.l() == 0 & endOfLine) {
      this.ble = this.DecodeString(data, 0, data.Length);
    }
    else {
      this.bld.A(data);
      if (endOfLine) {
        this.bld.r(DataUtil.hx(this.GetEncryptionKey()));
      }
      if (!this.GetTimeout()) {
        return;
      }
    }
    this.SetReadEnabled(false);
  }

  /// <summary>
  /// Adds count to the running total blh and reports the total, but only while no error is stored
  /// in cro.
  /// </summary>
  public override void OnIncomingBinary(int count, byte[] data) {
    if (this.cro == null) {
      this.blh += count;
      this.RaiseTransferEvent(0, this.blh, data);
    }
  }

  public override void FireError(int errorCode, string description) {
    //do nothing
  }

  public virtual void OnStatus(int code, string description) {
    //do nothing
  }

  public virtual void RaiseStartTransfer(int direction) {
    //do nothing
  }

  /// <summary>
  /// Passes DataUtil.u(data, offset, count) to the three-argument overload, which does nothing here
  /// but can be overridden.
  /// </summary>
  public virtual void RaiseTransferEvent(int direction, long bytesTransferred, byte[] data, int offset, int count) {
    this.RaiseTransferEvent(direction, bytesTransferred, DataUtil.u(data, offset, count));
  }

  public virtual void RaiseTransferEvent(int direction, long bytesTransferred, byte[] data) {
    //do nothing
  }

  public virtual void RaiseEndTransfer(int direction) {
    //do nothing
  }

  static HttpComponentBase() {
    h = DataUtil.hb("" + ((char) (32)));
    n = DataUtil.hb("" + ((char) (45)));
  }
}

internal abstract partial class WebServerHandle : TcpConnection2 {
  /// <summary>
  /// BindExclusively and ShareLocalPort share brj, with ShareLocalPort in the opposite sense:
  /// setting it true stores false, and reading it returns "false" while brj is true.
  /// ServerSocketHandle is read-only and gives the listening socket's handle, or empty when there
  /// is none.
  /// </summary>
  protected internal override string XD(ConfigLine config) {
    if (config.u("BindExclusively")) {
      if (config.Y()) {
        return this.GetNtlmLog().ToString() ?? "";
      }
      this.SetBindExclusively(config.d());
    }
    else if (config.u("ShareLocalPort")) {
      if (config.Y()) {
        return this.GetNtlmLog() ? "false" : "true";
      }
      this.SetBindExclusively(!(config.d()));
    }
    else if (config.u("ServerSocketHandle") && config.Y()) {
      return this.bri != null && this.bri.Handle != System.IntPtr.Zero
          ? this.bri.Handle.ToString() : "";
    }
    else if (config.u("UseBackgroundThread")) {
      if (config.Y()) {
        return this.T.ToString() ?? "";
      }
      this.T = config.d();
    }
    else {
      return base.XD(config);
    }
    return "";
  }

  public override void SetLocalPort(int port) {
    lock(this.crr) {
      // LocalPort and LocalHost cannot change while r marks the server as listening; the test runs
      // under crr.
      if (this.r) {
        throw new BleException(106, "Cannot change LocalPort when Listening is true.");
      }
      base.SetLocalPort(port);
    }
  }

  public override void SetLocalHost(string host) {
    lock (this.crr) {
      if (this.r) {
        throw new BleException(107, "Cannot change LocalHost when Listening is true.");
      }
      this.localHost = host;
      this.socketCore.vI(DataUtil.k(host));
    }
  }

  public override int GetLocalPort() {
    lock(this.crr) {
      // While listening, the port is read from the live socket; if that fails or gives null, the
      // configured value is returned.
      if (this.bri != null && this.r) {
        try {
          BluetoothAddress address = SocketInternals.GetLocalAddress(this.bri);
          if (address != null) {
            return (int) address.port;
          }
        }
        catch(System.Exception ) {
          /* do nothing */
        }
      }
      return base.GetLocalPort();
    }
  }

  public override string GetLocalHost() {
    lock(this.crr) {
      if (this.bri != null && this.r) {
        try {
          BluetoothAddress address = SocketInternals.GetLocalAddress(this.bri);
          if (address != null) {
            return address.ToString();
          }
        }
        catch(System.Exception ) {
          /* do nothing */
        }
      }
      return this.localHost;
    }
  }

  protected internal virtual string GetThreadCulture() {
    return SystemHelper.GetHostName();
  }

  public void SetBindExclusively(bool value) {
    this.brj = value;
  }

  public bool GetNtlmLog() {
    return this.brj;
  }

  public bool GetThreadUICulture() {
    return this.r;
  }

  public override void SetBtAuthenticate(bool value) {
    lock(this.crr) {
      // The option reaches a live socket only when it is being enabled, and failures there are
      // ignored; the base always gets the value. SetListening calls these setters again with their
      // getters' values after creating each socket.
      if (value && this.bri != null) {
        try {
          this.bri.SetSocketOption(
              (SocketOptionLevel) 3,
              (SocketOptionName) (-2147483647),
              value);
        }
        catch(System.Exception ) {
          /* do nothing */
        }
      }
      base.SetBtAuthenticate(value);
    }
  }

  public override void SetBtEncrypt(bool value) {
    lock(this.crr) {
      if (value && this.bri != null) {
        try {
          this.bri.SetSocketOption(
              (SocketOptionLevel) 3,
              SocketOptionName.AcceptConnection,
              value);
        }
        catch(System.Exception ) {
          /* do nothing */
        }
      }
      base.SetBtEncrypt(value);
    }
  }

  public override void SetBtMtuMax(int value) {
    lock(this.crr) {
      // Values of 0 or less are not sent to the socket.
      if (value > 0 && this.bri != null) {
        try {
          this.bri.SetSocketOption(
              (SocketOptionLevel) 3,
              (SocketOptionName) (-2147483640),
              value);
        }
        catch(System.Exception ) {
          /* do nothing */
        }
      }
      base.SetBtMtuMax(value);
    }
  }

  public override void SetBtMtuMin(int value) {
    lock(this.crr) {
      if (value > 0 && this.bri != null) {
        try {
          this.bri.SetSocketOption(
              (SocketOptionLevel) 3,
              (SocketOptionName) (-2147483638),
              value);
        }
        catch(System.Exception ) {
          /* do nothing */
        }
      }
      base.SetBtMtuMin(value);
    }
  }

  public virtual void SetListening(bool listen) {
    if (listen) {
      // A running listener is stopped, and its end awaited, before a new socket is made.
      if (this.r) this.GetTls12Groups();
      try {
        this.bri = SocketInternals.CreateSocket(this.GetBoundPort());
      }
      catch(System.Exception ex) {
        // Creation and configuration failures clear bri and throw with the SocketException error
        // code, or 0 for other exceptions.
        this.bri = null;
        string message = "Could not create server socket: " + BleException.MessageOf(ex);
        throw new BleException((ex is System.Net.Sockets.SocketException) ?
            ((System.Net.Sockets.SocketException)ex).ErrorCode : 0, message);
      }

      try {
        this.SetBtAuthenticate(this.GetBtAuthenticate());
        this.SetBtEncrypt(this.GetBtEncrypt());
        this.SetBtMtuMax(this.GetBtMtuMax());
        this.SetBtMtuMin(this.GetBtMtuMin());
      }
      catch(System.Exception ex) {
        this.bri = null;
        string message = "Could not configure server socket: " + BleException.MessageOf(ex);
        throw new BleException((ex is System.Net.Sockets.SocketException) ?
            ((System.Net.Sockets.SocketException)ex).ErrorCode : 0, message);
      }

      try {
        BluetoothAddress address;
        address = BluetoothAddress.Parse(this.GetLocalHost());
        if (address == null) address = new BluetoothAddress();
        // A configured port of 0 or less is bound as -1 cast to UInt32.
        address.port = (System.UInt32)(this.GetLocalPort() > 0 ? this.GetLocalPort() : -1);
        SocketInternals.BindSocket(this.bri, address, this.GetBoundPort());
        // A backlog brk of 0 becomes 4.
        this.bri.Listen(brk == 0 ? 4 : brk);
      }
      catch(System.Exception ex) {
        int errorCode = BleException.ErrorCodeOf(ex);
        string message = "Could not bind server socket: " + BleException.MessageOf(ex);
        // With port ranges in P, a bind failure advances brl through NextPort, moves localPort to
        // it and only fires an error. Otherwise, or when NextPort gives -1, bri is cleared and the
        // error is thrown.
        if (this.P != null && this.P.Length != 0 && (this.brl =
        WebServerHandle.NextPort(this.P, this.brl)) != -1) {
          this.localPort = this.brl;
          this.FireError(errorCode, message);
        }
        else {
          this.bri = null;
          throw new BleException(errorCode, message);
        }
      }

      try {
        // The accept thread sets r to true when it starts, which the following wait loop watches
        // for; a BleException while waiting stops the listener before it is rethrown.
        this.U = new System.Threading.Thread(new System.Threading.ThreadStart(this.GetSynchronizeEvents));
        this.U.Start();
        while (!(r)) this.WaitRemaining();
      }
      catch(BleException ) {
        this.GetTls12Groups();
        throw;
      }
    }
    else {
      if (this.r) this.GetTls12Groups();
    }
  }

  /// <summary>
  /// For each part, a low bound above current is returned, and a high bound above current returns
  /// current + 1; parts that fail to parse are ignored. With no hit, the first low bound is
  /// returned, wrapping round, or -1 if none parsed. Example with bounds 5000 and 5002 in the first
  /// part and 6000 alone in the second: current 5000 gives 5001, 5002 gives 6000, and 6000 gives
  /// 5000.
  /// </summary>
  public static int NextPort(string ranges, int current) {
    string[] parts = DataUtil.k(ranges, ",", true);
    int first = -1;
    for (int i = 0; i < parts.Length; i += 1) {
      if (parts[i].Length == 0) continue;
      if (parts[i].Trim().EndsWith("-", System.StringComparison.Ordinal)) {
        // An open-ended part such as "7000-" gets 65535 appended as its high bound.
        parts[i] += "65535";
      }
      string[] bounds = DataUtil.k(parts[i], "-", true);
      int low = 0;
      int high;
      try {
        if (bounds.Length != 0) {
          low = int.Parse(bounds[0]);
          if (first < 0) first = low;
          if (low > current) {
            return low;
          }
        }
        if (bounds.Length > 1) {
          high = int.Parse(bounds[1]);
          if (current < high) {
            return (current + 1);
          }
        }
        else if (low == current) {
          continue;
        }
      }
      catch(System.Exception ) {
        /* do nothing */
      }
    }
    return first;
  }

  protected internal void GetTls12Groups() {
    this.SetAllowWeakDhKeys(true);
  }

  /// <summary>
  /// Returns at once when r is false and no accept thread U exists. Otherwise r is cleared, bri is
  /// closed with any IOException ignored, and waiters on crr are pulsed. With wait true, it waits
  /// on crr in steps of 20 until the accept thread sets U to null.
  /// </summary>
  protected internal virtual void SetAllowWeakDhKeys(bool wait) {
    lock(this.crr) {
      if (!(this.r) && this.U == null) {
        return;
      }
      this.r = false;
      if (this.bri != null) {
        try {
          this.bri.Close();
        }
        catch(System.IO.IOException ) {
          // do nothing
        }
      }
      SystemHelper.PulseAll(this.crr);
      if (wait) {
        while (this.U != null) {
          SystemHelper.WaitMonitor(this.crr, 20);
        }
      }
    }
  }

  /// <summary>
  /// Runs on thread U, and setting r first releases SetListening's wait. Each accepted socket is
  /// tested with QZ under crr and closed with an 'Out of connection slots.' error when there is no
  /// room; otherwise QK decides, and a refused socket is shut down and closed. Socket and IO
  /// exceptions end the iteration quietly, other exceptions fire an error, and the loop then
  /// rechecks r.
  /// </summary>
  protected internal virtual void GetSynchronizeEvents() {
    this.r = true;
    while (this.r) {
      lock(this.crr) {
        if (!(this.r)) {
          break;
        }
      }
      try {
        Socket socket = SocketInternals.AcceptSocket(this.bri);
        lock(this.crr) {
          if (!(this.QZ())) {
            this.FireError(0, "Out of connection slots.");
            try {
              socket.Shutdown(System.Net.Sockets.SocketShutdown.Both);
            }
            catch(System.Exception ) {
              /* do nothing */
            }
            try {
              socket.Close();
            }
            catch(System.Exception ) {
              /* do nothing */
            }
            continue;
          }
          try {
            if (!(this.QK(socket))) {
              try {
                socket.Shutdown(System.Net.Sockets.SocketShutdown.Both);
              }
              catch(System.Exception ) {
                /* do nothing */
              }
              try {
                socket.Close();
              }
              catch(System.Exception ) {
                /* do nothing */
              }
            }
            // When listening stopped during QK, this path clears bri and U itself, wakes waiters
            // and returns.
            if (!(this.r)) {
              this.bri = null;
              this.U = null;
              SystemHelper.PulseAll(this.crr);
              return;
            }
          }
          catch(System.Exception ex) {
            // Exceptions from QK close the socket, fire a listening error and are passed to j.
            try {
              socket.Shutdown(System.Net.Sockets.SocketShutdown.Both);
            }
            catch(System.Exception ) {
              /* do nothing */
            }
            try {
              socket.Close();
            }
            catch(System.Exception ) {
              /* do nothing */
            }
            string message = "Listening error: "+ BleException.MessageOf(ex);
            this.FireError(0, message);
            this.j(ex);
          }
        }
      }
      catch(System.Net.Sockets.SocketException ) {
        /* do nothing */
      }
      catch(System.IO.IOException ) {
        /* do nothing */
      }
      catch(System.Exception ex) {
        this.FireError(0, BleException.MessageOf(ex));
      }
    }
    // After the loop, bri is cleared and waiters are woken; U is cleared last, outside crr, which
    // ends the wait in SetAllowWeakDhKeys.
    lock (this.crr) {
      this.bri = null;
      SystemHelper.PulseAll(this.crr);
    }
    this.U = null;
  }
}
}
