/*
 * Relays connection callbacks to a client sink and tracks flow-control limits at both connection
 * and stream level, and routes incoming packets to per-connection server objects. A stream window
 * pushes its acknowledgements and sends into the connection window it holds, and asks that window
 * to grow when its own limit rises. The router keys connections by CID hex plus UDP port and
 * creates one, under a lock, only for a first packet of at least 1200 bytes.
 */
using nsoftware.IPWorksBLE.Cryptography;
using System;
using System.Collections;
using System.Collections.Generic;
namespace nsoftware.IPWorksBLE.Cryptography {
internal class EventForwarder : ConnectionBase {
public EventForwarder(Object svr, Object conn) : base(svr, conn, null) { 
      h = null; 
      // When svr is not a ClientEventSink, h stays null and every override below returns without
      // doing anything.
      if (svr is ClientEventSink) h = ((ClientEventSink)svr);
     }
/// <summary>
/// Each override passes its arguments through unchanged, so argument order here must match the
/// sink's methods.
/// </summary>
public override void OnWarning(int id, string crr) {       if (h != null) h.nX(id, crr);   }
public override void OnStreamData(string id, int code, string description) {       if (h != null) h.C(id, code, description);   }
public override void OnClosed(int code, string description) {       if (h != null) h.nQ(code, description);   }
public override void OnNotify(int id, string crr) {       if (h != null) h.nW(id, crr);   }
public override void OnInfo(int id, string crr, string secret) {       if (h != null) h.J(id, crr, secret);   }
public override void OnStreamOpened(long id) {       if (h != null) h.Qm(id);   }
public override void OnStreamClosed(long id) {       if (h != null) h.QB(id);   }
public override void OnDataReceived(long id, byte[] data, int flags, int offset) {       if (h != null) h.nQ(id, data, flags, offset);   }
public override void OnStreamReset(long id) {       if (h != null) h.QI(id);   }
public override void OnRedirect(string value) {       if (h != null) h.XL(value);   }
public override void OnPacketReceived(byte[] peer, string direction, string TLVs, string CID, bool[] DOP) {       if (h != null) h.Z(peer, direction, TLVs, CID, DOP);   }
} // EventForwarder 

} // namespace nsoftware.IPWorksBLE.Cryptography

namespace nsoftware.IPWorksBLE.Cryptography {

internal class ConnectionFlowWindow : FlowControlledConnection {
public ConnectionFlowWindow(ConnectionBase owner, long dataLimit, long maxDataLimit) : base(owner) {
    this.U = dataLimit;
    this.k = dataLimit;
    this.I = maxDataLimit;
}
public override void OnAcknowledged(long streamSize) {
        base.OnAcknowledged(streamSize);

        if (shouldUpdateReceiveWindow()) {
            this.Log("On should update receive window");
            // The connection level passes false and -1, where a stream passes true and its own ID.
            h.Y(false, -1);
        }
    }
public override long GetWindow() {
        long ret = base.GetWindow();
        return ret;
    }
// Connection level flow control
public void UpdateWindow(long update)
    {
        // The limit only grows and is capped by I: with k=1000 and I=5000, an update of 8000 sets
        // k to 5000, while 800 leaves it at 1000.
        if (update > this.k)
        {
            this.k = Math.Min(update, this.I);
            this.WQ(BufferUtil.IQ());
        }
        else
        {
            return;
        }
    }
public override string ToString()
    {
        return string.Concat("Connection ", base.ToString());
    }

} // ConnectionFlowWindow 

internal partial class StreamFlowWindow : FlowControlledConnection {
public StreamFlowWindow(ConnectionBase owner, long streamID, long dataLimit, long streamDataLimit, long maxStreamDataLimit) : base(owner) {
    t = null;
// Here h holds the stream ID; the inherited h field is reached as base.h.
this.h = 0L;
byr = false;
    t = owner.vX();
    this.h = streamID;
    byr = false;
    this.U = dataLimit;
    this.k = dataLimit;
    this.I = streamDataLimit;
    F = maxStreamDataLimit;
}
/// <summary>
/// Stream accounting runs first, then the connection window t gets the same size, so its own
/// override can signal a connection-level update after the stream one.
/// </summary>
public override void OnStreamAcknowledged(long streamSize) {
        base.OnStreamAcknowledged(streamSize);

        if (CanSend()) {
            this.Log("On should update receive window");
            base.h.Y(true, this.h);
        }

        t.OnAcknowledged(streamSize);
    }
public override void OnStreamSent(long gap) {
        base.OnStreamSent(gap);
        t.OnStreamSent(gap);
    }
public override long GetAvailableCredit() {
        // Credit is bounded by both levels: stream credit 4000 with connection credit 1500 gives
        // 1500.
        return Math.Min(base.GetAvailableCredit(), t.GetAvailableCredit());
    }
public bool CanSend() {
        return !byr && shouldUpdateReceiveWindow();
    }
public override long GetStreamWindow() {
        // With byr set, the window reads as zero and the base is not consulted, so k cannot grow
        // and the connection is not asked to widen.
        if (byr) return 0;

        long oldLimit = this.k;
        long ret = base.GetStreamWindow();

        // When the base call raised k, the connection is asked for 1.5 times the new value,
        // truncated by the cast: k raised to 1001 requests 1501. UpdateWindow ignores the request
        // unless it exceeds the connection's current limit.
        if (this.k > oldLimit)
        {
            t.UpdateWindow((long)(1.5*this.k));
        }
        return ret;
    }
public override string ToString()
    {
        return string.Concat("StreamID(", this.h.ToString(), "), ", base.ToString());
    }

} // StreamFlowWindow 

internal class ConnectionRouter : PacketTransportBase {
public override void ProcessInitialPacket(byte[] peer, string CIDhex, int UDPport)
        {
            // The key joins CID and port, e.g. "ab12" and 443 give "ab12:443", so the same CID on
            // another port gets its own connection.
            string resetID = string.Concat(CIDhex, ":", UDPport.ToString());

            // Lookup, creation and insertion happen under one lock, so two first packets for one
            // key cannot both create a connection.
            lock (crr)
            {
                ServerConnection engine = null;
                if (!P.ContainsKey(resetID))
                {
                    // The length floor applies only to unknown keys; packets for a registered
                    // connection are forwarded at any length.
                    if (peer.Length < 1200) {
                        R(1009, string.Concat("Ignore the QUIC initial packets that length < ",
                            1200.ToString()));
                        return;
                    }
                    engine = createConnection(resetID);
                    // A one-element array lets the callee report rejection by setting it false;
                    // the new connection is then dropped without being stored.
                    bool[] DOP = new bool[] { true };
                    ValidatePacket(CIDhex, UDPport, DOP);
                    if (! DOP[0]) {
                        return;
                    }
                    // The connection is stored before it handles the packet, so later packets with
                    // this key reach it.
                    SystemHelper.SyncSet((System.Collections.IDictionary)P, (object)resetID, (object)engine);
                    engine.nn(peer, CIDhex, UDPport);
                }
                else
                {
                    GetConnection(resetID).nn(peer, CIDhex, UDPport);
                }
            }
        }
    protected internal override string DescribeConnection(ConfigLine s) {
        return base.DescribeConnection(s);
    }
protected internal ServerConnection GetConnection(string connectionID)
        {
            object conn = SystemHelper.SyncGet(P, connectionID);
            if (null == conn) {
                // ProcessInitialPacket calls this only after ContainsKey succeeds under the lock.
                throw new BleException(1008, "Invalid connectionID.");
            }

            return (ServerConnection)conn;
        }
    ServerConnection createConnection(string connectionID) {
        ServerConnection engine = new ServerConnection(null, new object(), this, connectionID);
        return engine;
    }
public void ProcessPacket(byte[] peer, string dir, int UDPport)
      {
        jt(dir);
        jW(UDPport);

        i(peer);
	}
public void ValidatePacket(string peer, int UDPport, bool[] accept) {
    }

} // ConnectionRouter 

internal class ServerConnection : ConnectionBase {
public ServerConnection(Object svr, Object conn, ConnectionRouter owner, string CIDhex) : base(svr, conn, owner) { 
    P = "";
     // The value received is the router's composite key, CID hex plus ":" and port, not the bare
     // CID.
     this.P = CIDhex;
}
} // ServerConnection 

} // namespace nsoftware.IPWorksBLE.Cryptography
