/*
 * Frames each outgoing packet with a four-byte length prefix and writes it over the base-class
 * connection, reconnecting first when the context's remote host or port differs from the current
 * one. Incoming bytes are buffered per remote host and port until a whole length-prefixed packet
 * is present, which is then handed to the context. Errors go to the listener when one was
 * supplied.
 */
using System;
using System.Collections;
using nsoftware.IPWorksBLE;

/* This class implements a custom RCV class for receving chunked data.
 * It contains code to reassemble the chunks into complete data for
 * processing.
*/
namespace nsoftware.IPWorksBLE.Cryptography {
internal sealed class FragmentingChannel : TcpConnection2 {
  ConnectionContext context = null;
  ClientListener listener = null;
  /// <summary>
  /// Keyed by "host:port"; replaced with an empty table on every call to SetAllowWeakDhKeys, which
  /// discards any partially received data.
  /// </summary>
  Hashtable buffers = new Hashtable();
  bool active = false;

  public FragmentingChannel(object listenerObj, object owner, ConnectionContext ctx) : base(null, owner) {
    context = ctx;
    if (listenerObj is ClientListener) {
      listener = (ClientListener)listenerObj;
    }
  }

  public bool GetThreadCulture() { return active; }

  /// <summary>
  /// Throws only when already active and asked to activate again; deactivating also drops the
  /// connection.
  /// </summary>
  public void SetAllowWeakDhKeys(bool val) {
    if (this.GetThreadCulture() & val)
      throw new BleException(104, "Control is already Active.");
    active = val;
    buffers = new Hashtable();
    if (!val) SetConnected(false);
  }

  public void ProcessPacket(byte[] Byte, int l) {
    if (Byte == null || l == 0)
      return;

    // For example, a 10-byte packet is sent as 14 bytes: its length, then the data.
    byte[] b = DataUtil.IntToBytes(l);
    Byte = DataUtil.Concat(b, Byte);
    l += 4;

    string addr = context.GetRemoteHost();
    int toff = context.GetRemotePort();

    WaitForTimeout(0);
    if (this.IsConnected()) {
      if (!this.GetRemoteHost().Equals(addr) || !(GetRemotePort() == toff)) {
        SetConnected(false);
        SetRemoteHost(addr);
        this.SetRemotePort(toff);
        SetConnected(true);
      }
    }
    else {
      SetLocalHost(context.GetLocalHost());
      SetLocalPort(context.GetLocalPort());
      SetRemoteHost(addr);
      this.SetRemotePort(toff);
      SetConnected(true);
    }
    WriteBuffer(Byte, 0, l);
  }

  private void SetConnected(bool val) {
    // The connection change runs under a fixed timeout of 60, then the context's timeout is
    // restored.
    SetTimeout(60);
    ChangeConnection(val);
    SetTimeout(context.GetTimeout());
  }

  private void ReassembleChunk(byte[] b, string s, int i) {
    string k = s + ":" + i.ToString();
    ByteBuffer buf = null;
    if (!buffers.ContainsKey(k)) {
      buf = new ByteBuffer();
      SystemHelper.SyncSet(buffers, k, buf);
    }
    else {
      buf = (ByteBuffer)SystemHelper.SyncGet(buffers, k);
    }
    buf.Append(b);
    int len = DataUtil.BytesToInt(buf.GetBytes(), 0, 4);
    // Delivers every complete packet now in the buffer; a trailing partial packet stays buffered
    // for the next chunk.
    while (buf.Length() >= (len + 4)) {
      byte[] data = new byte[len];
      Array.Copy(buf.GetBytes(), 4, data, 0, len);
      context.OnDataReceived(data, s, i);
      buf.Remove(0, len + 4);
      // At least four bytes are needed to read the next length header.
      if (buf.Length() < 4) break;
      len = DataUtil.BytesToInt(buf.GetBytes(), 0, 4);
    }
  }

  public override void FireConnectResult(int errorCode, string description) { }

  public override void FireDataIn(byte[] b, bool eor) { this.ReassembleChunk(b, GetRemoteHost(), GetRemotePort()); }

  public override void FireDisconnect(int i, string s) { }

  public override void FireError(int i, string s) { NotifyListener(i, s); }

  public override void FireReady() { }

  public override void Log(string s) { }

  public override void ValidateCertificateCore(byte[] bytes, string s, string s1, string s2, bool[] tfs) { }

  public void NotifyListener(int i, string s) {
    if (listener != null)
      listener.NotifyError(i, s);
  }
}
}
