/*
 * Runs one side of a QUIC connection on top of PacketTransportBase. Callers connect, open streams,
 * send, close streams and disconnect through PerformAction, which runs each request under the crr
 * lock and then waits in WaitRemaining until state, the stream table or a deadline allows it to
 * return. Received datagrams enter through nn and are handled packet by packet in HandlePacket,
 * which updates streams, flow windows, the sent-packet tracker and connection IDs, and moves state
 * toward 4 (connected). A background SenderLoop drains pendingPackets and pendingFrames through
 * SendPacket until StopSenderThread sets state to 0.
 */
using System;
using System.Collections;
using nsoftware.IPWorksBLE;

namespace nsoftware.IPWorksBLE.Cryptography{
/// <summary>
/// The caller's thread and the sender thread share the pending lists, the schedule and the streams;
/// PerformAction, SenderLoop and OnProbeTimeout take the base-class lock crr before touching them.
/// </summary>
internal class ConnectionBase : PacketTransportBase {
   /// <summary>
   /// Null on a client; IsClient is defined as this being null, and SendPacket passes encoded
   /// packets to the router instead of writing them to the transport when it is set.
   /// </summary>
   private ConnectionRouter router;
   /// <summary>
   /// Written into every packet built by BuildInitialPacket and BuildHandshakePacket; HandlePacket
   /// throws on a version negotiation packet instead of switching versions.
   /// </summary>
   private long version;
   private bool reservedFlag;
   /// <summary>
   /// Created on the first ResetConnection and reset, not replaced, on later ones; it is passed to
   /// packet parsing in nn and to packet encoding in SendPacket.
   /// </summary>
   private zm tls;
   /// <summary>
   /// Values sent to the peer through SendCryptoData; the IdleTimeout setting writes its n field,
   /// so that setting only takes effect once ApplyPeerTransportParameters compares it with the
   /// peer's value.
   /// </summary>
   private mU localParameters;
   /// <summary>
   /// Stays null until a Handshake CRYPTO frame triggers ApplyPeerTransportParameters, so readers
   /// such as CloseConnection test GetPeerParameters for null first.
   /// </summary>
   private mU peerParameters;
   /// <summary>
   /// Replaced by ResetConnection; HandlePacket records IDs from Initial, Retry and
   /// NEW_CONNECTION_ID frames, and every packet builder reads IDs back from it.
   /// </summary>
   private mS connectionIds;
   private zQ streams;
   /// <summary>
   /// Holds the per-space packet number counters bya, byb and p that the builders post-increment;
   /// rebuilt by ResetConnection and again whenever a Retry packet arrives.
   /// </summary>
   private mv sentPackets;
   private mL ackManager;
   private zr rttEstimator;
   private zY congestionControl;
   private ConnectionFlowWindow flowWindow;
   private bool reservedFlag2;
   /// <summary>
   /// Phase of the connection: 0 tells SenderLoop to exit, 1 connecting, 2 after a verified Retry,
   /// 3 after a Handshake packet, 4 connected, 5 closing locally, 7 closed.
   /// </summary>
   private int state;
   private System.Threading.Thread senderThread;
   /// <summary>
   /// Set by OnProbeTimeout to 1, 2 or 3 for space 0, 1 or 2; SenderLoop sends from that single
   /// space on its next pass and then sets it back to 0.
   /// </summary>
   private int probeRequest;
   /// <summary>
   /// Cleared when a transport write fails with error 135 and set again by WB; while false,
   /// SendPacket waits and GetSendAllowance returns 0.
   /// </summary>
   private bool canSend;
   /// <summary>
   /// Set by ConfirmHandshake; until then SenderLoop skips app packets other than acks, and
   /// QueueAcks still builds separate Initial and Handshake ack packets.
   /// </summary>
   private bool handshakeConfirmed;
   private bool handshakeAcked;
   /// <summary>
   /// Mirrors scheduledStreams by stream ID so ScheduleStream adds a stream only once; STOP_SENDING
   /// handling and CollectAppPacket update both collections together to keep them matching.
   /// </summary>
   private Hashtable scheduledStreamIds;
   private ObjectList scheduledStreams;
   /// <summary>
   /// Frames for the next app packet; SendPendingAck and CollectAppPacket take them from the end of
   /// the list, so the newest frame is sent first.
   /// </summary>
   private ObjectList pendingFrames;
   /// <summary>
   /// Whole Initial and Handshake packets waiting to go out; FindPacket picks the first one of a
   /// given space.
   /// </summary>
   private ObjectList pendingPackets;
   private bool initialKeyDiscarded;
   private bool handshakeKeyDiscarded;
   /// <summary>
   /// -1 until ApplyPeerTransportParameters sets it; only a positive value enables the checks in
   /// WaitForTimeout and SenderLoop.
   /// </summary>
   private long idleTimeout;
   /// <summary>
   /// Set to the receive time by HandlePacket and to 0 by SendPacket, so only the first qualifying
   /// send after a receive restarts the idle timer.
   /// </summary>
   private long lastReceiveTime;
   /// <summary>
   /// Start of the current idle period; WaitForTimeout fails once idleTimeout has passed since it,
   /// and sets it to 0 so the error is raised only once.
   /// </summary>
   private long idleTimerStart;
   /// <summary>
   /// Empty until a verified Retry supplies a token; BuildInitialPacket passes it to each Initial
   /// it builds from then on.
   /// </summary>
   private byte[] retryToken;
   /// <summary>
   /// Receive window sizes: 524288 bytes (512 KiB) to start for the connection and for each stream,
   /// with maxima of 15 MiB and 6 MiB; only the connection pair is passed to ConnectionFlowWindow
   /// here.
   /// </summary>
   private long connectionWindow;
   private long maxConnectionWindow;
   private long streamWindow;
   private long maxStreamWindow;
   private bool keepAlive;
   private bool logCongestionControl;
   private bool logFlowControl;
   private bool logRtt;
   private bool logLossDetection;
   private bool logReceivedPackets;
   private bool useBidirectionalStream;
   /// <summary>
   /// Seconds; 0 makes a connect fall back to the base timeout, or to 60 seconds when that is also
   /// 0.
   /// </summary>
   private int connectionTimeout;
   /// <summary>
   /// Seconds cap on the linger after a local close; a negative value removes the cap.
   /// </summary>
   private int maxCloseDelay;
   /// <summary>
   /// One 1500-byte buffer reused for each outgoing packet; SendPacket clears it before encoding,
   /// so its bytes are only valid until the next send.
   /// </summary>
   private mB sendBuffer;
   /// <summary>
   /// Reassemble CRYPTO data for the Initial and Handshake spaces separately; ConfirmHandshake and
   /// ResetConnection clear both.
   /// </summary>
   private SUO initialCryptoBuffer;
   private SUO handshakeCryptoBuffer;
   /// <summary>
   /// Copies of datagrams that arrived before their keys were ready; OnKeysAvailable feeds them
   /// back through nn and then empties the list.
   /// </summary>
   private ObjectList queuedHandshakePackets;
   private ObjectList queuedAppPackets;
   /// <summary>
   /// Arguments of the current send or close-stream request, kept in fields because PerformAction
   /// takes only an action code.
   /// </summary>
   private long sendStreamId;
   private byte[] sendData;
   private int sendOffset;
   private int sendLength;
   private bool sendFin;
   /// <summary>
   /// When true, action 2 uses SendNonBlocking even if a timeout is configured.
   /// </summary>
   private bool sendDirect;
   private long closeErrorCode;

   /// <summary>
   /// Sets defaults and then calls ResetConnection, which builds tls, streams, the trackers and the
   /// flow window; a null connectionRouter makes this a client.
   /// </summary>
   public ConnectionBase(Object owner, Object context, ConnectionRouter connectionRouter) : base(owner, context) {
      router=null;
      version=1;
      reservedFlag=false;
      tls=null;
      localParameters=new mU();
      peerParameters=null;
      this.connectionIds=new mS();
      streams=null;
      sentPackets=null;
      ackManager=null;
      rttEstimator=new zr();
      congestionControl=null;
      flowWindow=null;
      reservedFlag2=false;
      state=0;
      senderThread=null;
      probeRequest=0;
      canSend=true;
      handshakeConfirmed=false;
      handshakeAcked=false;
      scheduledStreamIds=new Hashtable();
      scheduledStreams=new ObjectList();
      pendingFrames=new ObjectList();
      pendingPackets=new ObjectList();
      initialKeyDiscarded=false;
      handshakeKeyDiscarded=false;
      idleTimeout=-1;
      lastReceiveTime=-1;
      idleTimerStart=-1;
      retryToken=EmptyBytes.h;
      connectionWindow=524288;
      maxConnectionWindow=15728640;
      streamWindow=524288;
      maxStreamWindow=6291456;
      keepAlive=false;
      logCongestionControl=true;
      logFlowControl=true;
      logRtt=true;
      logLossDetection=true;
      logReceivedPackets=true;
      useBidirectionalStream=true;
      connectionTimeout=0;
      maxCloseDelay=3;
      sendBuffer=new mB(new byte[1500]);
      initialCryptoBuffer=new SUO();
      handshakeCryptoBuffer=new SUO();
      queuedHandshakePackets=new ObjectList();
      queuedAppPackets=new ObjectList();
      sendStreamId=0;
      sendData=null;
      sendOffset=0;
      this.sendLength=0;
      sendFin=false;
      sendDirect=false;
      closeErrorCode=0;
      router=connectionRouter;
      ResetConnection();
   }
   /// <summary>
   /// streams is never null here, because the constructor ends with ResetConnection, which assigns
   /// it.
   /// </summary>
   public ObjectList GetStreams() {
      return streams.u();
   }
   public bool IsConnected() {
      // Only state 4 counts as connected; a client reaches it when a HANDSHAKE_DONE frame arrives.
      return state==4;
   }
   public void SetTlsParameter(String value) {
      tls.N(value);
   }
   public int GetLocalParameter() {
      return localParameters.V;
   }
   public long GetStreamWindow() {
      return streamWindow;
   }
   public long GetMaxStreamWindow() {
      return maxStreamWindow;
   }
   /// <summary>
   /// Restores the defaults of ConnectionTimeout, UseBidirectionalStream and MaxCloseDelay and
   /// rebuilds the connection state; the log flags, KeepAlive and window sizes keep their current
   /// values.
   /// </summary>
   public override void WQ() {
      connectionTimeout=0;
      useBidirectionalStream=true;
      maxCloseDelay=3;
      ResetConnection();
   }
   public void Disconnect() {
      // Returns quietly when not connected, so it does not raise OnClosed in that case.
      if(!IsConnected()) return
      ;
      PerformAction(1);
   }
   public long CreateStream() {
      // The direction follows the UseBidirectionalStream setting; a null result is treated as
      // reaching the stream limit and reported as error 202.
      zh stream=streams.u(useBidirectionalStream,IsClient());
      if(stream==null) throw new BleException(202,"The number of streams created exceeded the maximum allowed value")
      ;
      return stream.FF();
   }
   public long CreateUnidirectionalStream() {
      zh stream=streams.u(false,IsClient());
      if(stream==null) throw new BleException(202,"The number of streams created exceeded the maximum allowed value")
      ;
      return stream.FF();
   }
   public void Send(long streamId,byte[] data,int offset,int length) {
      // Returns without sending when data is null or empty; Send always passes fin as false, so a
      // FIN needs SendData.
      if(data==null||data.Length==0) return
      ;
      SendData(streamId,data,offset,length,false);
   }
   public void SendData(long streamId,byte[] data,int offset,int length,bool fin) {
      // The request travels to PerformAction through fields; action 2 needs state 4 and a stream
      // ID that streams still knows.
      sendStreamId=streamId;
      sendData=data;
      sendOffset=offset;
      this.sendLength=length;
      sendFin=fin;
      PerformAction(2);
   }
   public void SendDataDirect(long streamId,byte[] data,int offset,int length,bool fin) {
      // The finally resets the flag even when the send throws, so later SendData calls use
      // blocking mode again whenever a timeout is set.
      sendDirect=true;
      try {
         SendData(streamId,data,offset,length,fin);
      }
       finally {
         sendDirect=false;
      }
      ;
   }
   public void CloseStream(long streamId,long errorCode) {
      // Action 4 uses sendStreamId and closeErrorCode as its arguments.
      sendStreamId=streamId;
      closeErrorCode=errorCode;
      PerformAction(4);
   }
   public void Connect(String host,int port) {
      // Already connected returns at once; otherwise the host and port are stored and action 0
      // blocks until state 4 or its deadline.
      if(IsConnected()) return
      ;
      jt(host);
      jW(port);
      PerformAction(0);
   }
   /// <summary>
   /// After the base wait, throws error 1005 when the idle period has run out; with idleTimeout
   /// 30000 and idleTimerStart 1000 it throws once BufferUtil.IQ() is past 31000.
   /// </summary>
   internal override void WaitForTimeout(int timeout) {
      base.WaitForTimeout(timeout);
      if(idleTimeout>0&&idleTimerStart>0) {
         if(idleTimeout+idleTimerStart<BufferUtil.IQ()) {
            idleTimerStart=0;
            throw new BleException(1005,"Idle timeout")
            ;
         }
      }
   }
   /// <summary>
   /// Reads or writes one configuration setting: when config.Y() is true the current value is
   /// returned as text, otherwise the new value is stored and the method returns an empty string.
   /// </summary>
   protected internal override String XD(ConfigLine config) {
      if(config.u("ConnectionTimeout")) {
         if(config.Y()) return connectionTimeout.ToString();
         connectionTimeout=config.x();
      }
      else if(config.u("IdleTimeout")) {
         // Stored in the local transport parameters, so it is sent to the peer and only becomes
         // idleTimeout through ApplyPeerTransportParameters.
         if(config.Y()) return localParameters.n.ToString();
         localParameters.n=config.x();
      }
      else if(config.u("KeepAlive")) {
         if(config.Y()) return keepAlive?"True":"False";
         keepAlive=config.d();
      }
      else if(config.u("LogCongestionControl")) {
         if(config.Y()) return logCongestionControl?"True":"False";
         logCongestionControl=config.d();
      }
      else if(config.u("LogFlowControl")) {
         if(config.Y()) return logFlowControl?"True":"False";
         logFlowControl=config.d();
      }
      else if(config.u("LogRTT")) {
         if(config.Y()) return logRtt?"True":"False";
         logRtt=config.d();
      }
      else if(config.u("LogLossDetection")) {
         if(config.Y()) return logLossDetection?"True":"False";
         logLossDetection=config.d();
      }
      else if(config.u("LogReceivedPackets")) {
         if(config.Y()) return logReceivedPackets?"True":"False";
         logReceivedPackets=config.d();
      }
      else if(config.u("UseBidirectionalStream")) {
         if(config.Y()) return useBidirectionalStream?"True":"False";
         useBidirectionalStream=config.d();
      }
      else if(config.u("MaxCloseDelay")) {
         if(config.Y()) return maxCloseDelay.ToString();
         maxCloseDelay=config.x();
      }
      else {
         // && binds tighter than ||, so the six names listed first enter only when config.Y() is
         // true, while SSLNegotiatedKeyExchangeSize enters whether or not it is.
         if(config.Y()&&(!(!config.u("SSLNegotiatedVersion")&&!config.u("SSLNegotiatedCipher")&&!config.u("SSLNegotiatedCipherEncAlg")&&!config.u("SSLNegotiatedCipherSuite")&&!config.u("SSLNegotiatedKeySize")&&!config.u("SSLNegotiatedKeyExchange"))||config.u("SSLNegotiatedKeyExchangeSize"))) {
            Hashtable negotiated=null;
            if(tls!=null) negotiated=tls.hh();
            // Before tls exists, or when it returns no table, every SSLNegotiated query gives an
            // empty string.
            if(negotiated==null) return "";
            // SSLNegotiatedCipherEncAlg is answered from the SSLNegotiatedCipher entry when that
            // entry exists.
            if(config.u("SSLNegotiatedCipherEncAlg")&&negotiated.ContainsKey("SSLNegotiatedCipher")) return (String)SystemHelper.SyncGet(negotiated,"SSLNegotiatedCipher");
            if(!negotiated.ContainsKey(config.l())) return "";
            return (String)SystemHelper.SyncGet(negotiated,config.l());
         }
         return base.XD(config);
      }
      ;
      return "";
   }
   protected internal bool IsClient() {
      return router==null;
   }
   /// <summary>
   /// One datagram can hold several packets; the loop parses them from the same reader until no
   /// bytes remain, and the server side does nothing here.
   /// </summary>
   public override void nn(byte[] data,String host,int port) {
      try {
         mB reader=new mB(data);
         jt(host);
         jW(port);
         if(IsClient()) {
            while(reader.q()>0) {
               if(!handshakeConfirmed) {
                  // 224 and 64 are the type values the log messages call handshake and app
                  // packets; while tls.hS() or tls.hP() is false, the whole datagram is copied
                  // aside and the rest of it is skipped.
                  int packetType=zv.p(reader);
                  if(packetType==224&&!tls.hS()) {
                     queuedHandshakePackets.Add(DataUtil.N(data));
                     LogDebug("Queueing handshake packet ("+data.Length.ToString()+"bytes) for later decryption");
                     break;
                  }
                  if(packetType==64&&!tls.hP()) {
                     queuedAppPackets.Add(DataUtil.N(data));
                     LogDebug("Queueing app packet ("+data.Length.ToString()+"bytes) for later decryption");
                     break;
                  }
               }
               zv packet=null;
               try {
                  // A parse failure is logged and ends the loop, so any later packets in the same
                  // datagram are dropped.
                  packet=zv.S(reader,tls);
               }
               catch (Exception ex){
                  LogError(BleException.ErrorCodeOf(ex),"Failed to parse the received packet: "+BleException.MessageOf(ex));
                  break;

               }
               HandlePacket(packet);
            }
         }
         else {
         }
       }
      catch (Exception ex){
         ((EmptyBytes)this).j(ex);
      }

   }
   /// <summary>
   /// Holding crr means connect, send, close-stream and disconnect requests run one at a time and
   /// never overlap with a SenderLoop pass.
   /// </summary>
   void PerformAction(int action) {
      lock(crr) {
         ResetState();
         switch(action) {
         case 0:
            if(IsConnected()) return
            ;
            LogInfo("Start to connect to the remote server");
            ResetConnection();
            // Deadline example: connectionTimeout 10 gives now plus 10000; with it 0, a base
            // timeout of 5 gives now plus 5000; with both 0 it is now plus 60000.
            long deadline=BufferUtil.IQ()+60000;
            if(connectionTimeout>0) deadline=BufferUtil.IQ()+connectionTimeout*1000;
            else if(GetTimeout()>0) deadline=BufferUtil.IQ()+GetTimeout()*1000;
            state=1;
            // d(true) and a new sender thread are started only when StartTimeout returns false.
            if(!StartTimeout()) {
               d(true);
               StartSenderThread();
            }
            // In state 1 this queues the first Initial packet in pendingPackets for the sender
            // thread; the wait loop then ends when HANDSHAKE_DONE moves state to 4.
            SendCryptoData(null);
            while(!IsConnected()&&BufferUtil.IQ()<deadline) WaitRemaining();
            if(!IsConnected()) throw new BleException(201,"Connection timeout")
            ;
            LogInfo("Connected to the remote server successfully");
            break
            ;
         case 2:
            if(!IsConnected()) throw new BleException(1006,"Action impossible while not connected.")
            ;
            zh stream=streams.k(sendStreamId);
            if(stream==null) throw new BleException(202,"invalid stream id")
            ;
            // Non-blocking when sendDirect is set or no timeout is configured; otherwise
            // SendBlocking keeps offering data until the stream has taken it all.
            if(sendDirect||!(GetTimeout()>0)) {
               SendNonBlocking(stream,sendData,sendOffset,sendLength,sendFin);
            }
            else {
               SendBlocking(stream,sendData,sendOffset,sendLength,sendFin);
            }
            ;
            break
            ;
         case 4:
            LogInfo("Close stream: "+(sendStreamId).ToString()+", Error: "+(closeErrorCode).ToString());
            zh closingStream=streams.k(sendStreamId);
            if(closingStream==null) throw new BleException(202,"invalid stream id")
            ;
            // When Fk() holds, the error code is set, the stream is scheduled, and the call waits
            // until CollectAppPacket has sent its close frames and removed it from streams.
            if(closingStream.Fk()) {
               closingStream.N(closeErrorCode);
               ScheduleStream(closingStream);
               while(streams.k(closingStream.FF())!=null) WaitRemaining();
            }
            streams.w(closingStream.FF());
            break
            ;
         case 1:
            LogInfo("Start to disconnect from the remote server");
            // 29 matches one of the two frame-type numbers HandlePacket treats as a close frame;
            // error 0 and an empty reason are sent.
            zw closeFrame=new zw(29,0,"",0);
            CloseConnection(true,closeFrame);
            LogInfo("Disconnect from the remote server successfully");
            break
            ;
         }
      }
      ;
   }
   /// <summary>
   /// Each pass schedules the stream, offers the bytes not yet taken and adds stream.FN() to sent;
   /// with length 3000 and 1200 taken per pass, the offsets offered are 0, 1200 and 2400.
   /// </summary>
   void SendBlocking(zh stream,byte[] data,int offset,int length,bool fin) {
      int sent=0;
      while(true) {
         // Once everything is taken or FO() holds, it keeps waiting while FI() is true and returns
         // when it is false.
         if(sent<length&&!stream.FO()) {
            try {
               ScheduleStream(stream);
               stream.t(data,offset+sent,length-sent,fin);
            }
            catch (BleException ex){
               // Error 135 means the stream cannot take data now; the loop waits until FU() before
               // retrying, and any other error is thrown again.
               if(!(ex.ErrorCode()==135)) {
                  throw ex;
               }
               while(!stream.FU()) WaitRemaining();

            }
            sent+=stream.FN();
         }
         else if(stream.FI()) {
            WaitRemaining();
         }
         else {
            return ;
         }
      }
      ;
   }
   void SendNonBlocking(zh stream,byte[] data,int offset,int length,bool fin) {
      // Scheduling first lets the sender thread find the stream on its next pass; anything
      // stream.t does not take is not retried here.
      ScheduleStream(stream);
      stream.t(data,offset,length,fin);
   }
   void AbortConnection(String message) {
   }
   /// <summary>
   /// A local close stops the sender thread, sends the close frame and then lingers; a remote close
   /// throws the peer's code and reason when connected. Either way the finally block tears down
   /// streams, sets state 7 and raises OnClosed.
   /// </summary>
   void CloseConnection(bool local,zw closeFrame) {
      try {
         StopSenderThread();
         if(local) {
            SendPacket((zv)BuildAppPacketFor(closeFrame));
            state=5;
         }
         else {
            if(!IsConnected()) {
               return ;
            }
            // Only reached while connected; when not connected the return above still runs the
            // finally block, so OnClosed fires.
            throw new BleException((int)(closeFrame.F),closeFrame.S());
         }
         ;
         // Linger is three times the rttEstimator.G value: if G gives 200, the delay is 600 ms; if
         // it gives 2000, the 6000 ms are cut to 3000 by the default maxCloseDelay of 3.
         long delay=3*(rttEstimator.G(GetPeerParameters()==null?0:GetPeerParameters().T));
         if(maxCloseDelay>=0&&delay>maxCloseDelay*1000) delay=maxCloseDelay*1000;
         long deadline=delay+BufferUtil.IQ();
         while(BufferUtil.IQ()<deadline) WaitRemaining();
      }
       finally {
         try {
            // Clean-up errors are swallowed so that state 7 and OnClosed are still reached.
            streams.l();
         }
         catch (Exception){
         }

         try {
            d(false);
         }
         catch (Exception){
         }

         state=7;
         OnClosed((int)(closeFrame.F),DataUtil.hU(closeFrame.t));
      }
      ;
   }
   void HandlePacket(zv packet) {
      if(!(GetLogLevel()<2)) {
         LogVerbose("<=="+packet.ToString());
      }
      ;
      ObjectList frames;
      if(packet  is zB) {
         // Initial packets with no frames, and those that arrive after the Initial key was
         // discarded, return before the ack manager sees them.
         if(packet.WF()==0) {
            LogVerbose("Receive Initial packet without any frames, drop it");
            return ;
         }
         if(initialKeyDiscarded) {
            LogVerbose("Receive Initial packet after the InitialKey has been discarded, drop it");
            return ;
         }
         ;
         zB initial=(zB)packet;
         connectionIds.S(initial.t());
      }
      else {
         if(packet  is zi) {
            // sentPackets and the connection ID are replaced before the state check, so this
            // happens for a duplicated Retry as well.
            sentPackets=new mv(this);
            zi retry=(zi)packet;
            connectionIds.S(((zf)retry).t());
            if(!(state==1)) {
               LogError(1002,"Ignore duplicated RETRY packet.");
               return ;
            }
            ;
            byte[] retryData=retry.t();
            byte[] tag=retry.r();
            byte[] originalId=connectionIds.S();
            // The tag is computed over the connection ID from connectionIds.S() and the retry
            // data; it must equal the packet's own tag before the token is accepted.
            byte[] expectedTag=tls.H(originalId,retryData);
            if(!ByteBuffer.Y(tag,expectedTag)) {
               AbortConnection("Failed to verify RETRY INTEGRITY TAG. Abort the connection.");
               return ;
            }
            ;
            // On success the token is kept, state becomes 2, and a new Initial is built that
            // carries the token.
            retryToken=retry.f();
            state=2;
            SendCryptoData(null);
            return ;
         }
         else {
            if(packet  is zp) {
               // The first Handshake packet moves state to 3, which makes SendCryptoData build
               // Handshake packets.
               if(handshakeKeyDiscarded) {
                  LogVerbose("Receive Handshake packet after the HandshakeKey has been discarded, drop it");
                  return ;
               }
               state=3;
            }
            else {
               if(packet  is za) {
               }
               else {
                  if(packet  is zL) {
                     LogError(0,"Version negotiate is not supported, drop the connect");
                     // The exception ends HandlePacket and the datagram loop; nn's outer catch
                     // receives it.
                     throw new BleException(1999,"Unsupported QUIC version");
                  }
               }
            }
         }
      }
      ;
      frames=packet.WP();
      for(int frameIndex=0; frameIndex<frames.Count; frameIndex++) {
         mp frame=(mp)frames[frameIndex];
         int frameType=frame.u();
         switch(frameType) {
         case 0:
            break;
         case 1:
            break;
         case 2:
            // Wm() is the same number DiscardKeys compares to a space index, so 1 marks an ACK
            // that arrived in the Handshake space.
            if(packet.Wm()==1) {
               handshakeAcked=true;
            }
            ;
            sentPackets.H(packet.Wm(),(mE)frame,BufferUtil.IQ());
            break;
         case 3:
            LogError(1999,"Receive unsupported frame: ACK_ECN");
            break;
         case 4:
            mD resetFrame=(mD)frame;
            zh resetStream=streams.k(resetFrame.q);
            if(resetStream==null) {
               LogError(1001,"Received a RESET_STREAM for an unknow stream: "+(resetFrame.q).ToString());
            }
            else {
               resetStream.S(resetFrame);
            }
            ;
            break;
         case 5:
            mg stopFrame=(mg)frame;
            // Packets the tracker returns for this stream are passed to OnPacketsAcked, and the
            // stream is removed from both schedule collections so no more of its data is sent.
            ObjectList stoppedPackets=sentPackets.q(stopFrame.t);
            zh stopStream=streams.k(stopFrame.t);
            if(stopStream==null) {
               LogError(1001,"Received a STOP_SENDING for an unknow stream: "+(stopFrame.t).ToString());
            }
            else {
               OnPacketsAcked(stoppedPackets);
               stopStream.k(stopFrame);
               scheduledStreamIds.Remove(stopStream.FF());
               for(int index=0; index<scheduledStreams.Count; index++) {
                  zh scheduled=(zh)scheduledStreams[index];
                  if(scheduled.FF()==stopStream.FF()) {
                     scheduledStreams.RemoveAt(index);
                     break;
                  }
               }
            }
            break;
         case 6:
            mY cryptoFrame=(mY)frame;
            if(packet  is zB||packet  is zp) {
               SUO cryptoBuffer=((packet is zB)?(initialCryptoBuffer):(handshakeCryptoBuffer));
               // u returns -1 for a duplicate and 1 for a frame past a gap; any other result means
               // data from the current offset is ready to read with k().
               int result=cryptoBuffer.u(cryptoFrame.Q,cryptoFrame.h);
               if(result==-1) {
                  LogVerbose("Duplicated Crypto frame: "+cryptoFrame.ToString());
               }
               else if(result==1) {
                  LogVerbose("Out of order Crypto frame: "+cryptoFrame.ToString());
               }
               else {
                  byte[] cryptoData=cryptoBuffer.k();
                  tls.b(cryptoData);
                  // Keys for space 1 are announced once the consumed length,
                  // initialCryptoBuffer.t(), equals the data just delivered; any Handshake CRYPTO
                  // data triggers ApplyPeerTransportParameters.
                  if(packet  is zB&&initialCryptoBuffer.t()==cryptoData.Length) OnKeysAvailable(1);
                  if(packet  is zp) ApplyPeerTransportParameters();
               }
            }
            else if(packet  is za) {
            }
            ;
            if(packet  is zj) OnNotify(1001,"Ignore CRYPTO frame in the 0RTT packet.");
            break;
         case 7:
            if(IsClient()) {
               LogVerbose("Receive NEW_TOKEN frame, ignore it");
            }
            else {
               OnNotify(1001,"Ignore NEW_TOKEN frame sent by the client.");
            }
            break;
         case 8:
         case 9:
         case 10:
         case 11:
         case 12:
         case 13:
         case 14:
         case 15:
            // Types 8 to 15 are STREAM frames, with the OFF, LEN and FIN bits in the type. An
            // unknown ID either opens a new peer stream or, if the ID is already retired, is
            // ignored; the rest of this packet is still processed and acknowledged.
            mC streamFrame=(mC)frame;
            zh dataStream=streams.k(streamFrame.Q);
            if(dataStream==null) {
               if(streams.N(streamFrame.Q)) {
                  LogVerbose("Recv STREAM frame for an old stream: "+(streamFrame.Q).ToString()+", ignore it");
                  break ;
               }
               LogVerbose("Open stream: "+(streamFrame.Q).ToString());
               dataStream=streams.S(streamFrame.Q);
               if(dataStream==null) {
                  LogVerbose("Cannot create the stream for '"+(streamFrame.Q).ToString()+"'");
                  break
                  ;
               }
            }
            ;
            // Fires when streamFrame.H() is false or its h field is 0, so it can fire more than
            // once for the same stream.
            if(!streamFrame.H()||streamFrame.h==0) {
               OnStreamOpened(streamFrame.Q);
            }
            ;
            if(streamFrame.C.Length!=0) {
               // Data is passed to OnDataReceived only when t returns bytes; the stream window is
               // charged with the frame's full length either way.
               byte[] received=dataStream.t(streamFrame);
               if(received!=null) {
                  OnDataReceived(streamFrame.Q,received,0,received.Length);
               }
               dataStream.H().Wn(streamFrame.C.Length);
            }
            ;
            // A frame for which e() holds, on a stream whose FJ() is 3, raises OnStreamReset and
            // removes the stream.
            if(streamFrame.e()) {
               if(dataStream.FJ()==3) {
                  OnStreamReset(streamFrame.Q);
                  streams.w(streamFrame.Q);
               }
            }
            ;
            break
            ;
         case 16:
            mx maxDataFrame=(mx)frame;
            // Raises the connection-level send limit to the peer's MAX_DATA value.
            flowWindow.WX(maxDataFrame.y);
            break
            ;
         case 17:
            mh maxStreamDataFrame=(mh)frame;
            zh limitedStream=streams.k(maxStreamDataFrame.c);
            if(limitedStream==null) {
               LogError(1001,"Received a MAX_STREAM_DATA for an unknow stream: "+(maxStreamDataFrame.c).ToString());
            }
            else {
               limitedStream.H().WX(maxStreamDataFrame.u);
            }
            ;
            break
            ;
         case 18:
            mQ maxStreamsFrame=(mQ)frame;
            // A limit that does not grow is ignored; 19 does the same for the limit read by
            // streams.r().
            if(maxStreamsFrame.J>streams.G()) {
               streams.p(maxStreamsFrame.J);
            }
            else {
               LogVerbose("Received a MAX_STREAMS frame that does not increase the stream limit, ignore it");
            }
            ;
            break
            ;
         case 19:
            mQ maxUniStreamsFrame=(mQ)frame;
            if(maxUniStreamsFrame.J>streams.r()) {
               streams.j(maxUniStreamsFrame.J);
            }
            else {
               LogVerbose("Received a MAX_STREAMS frame that does not increase the stream limit, ignore it");
            }
            ;
            break
            ;
         case 20:
            // A MAX_DATA update is queued only when flowWindow.e() asks for one.
            if(flowWindow.e()) {
               SendWindowUpdate(false,-1);
            }
            else {
               LogVerbose("Received a DATA_BLOCKED frame, but the receive window is large enough, ignore it");
            }
            ;
            break
            ;
         case 21:
            mz blockedFrame=(mz)frame;
            zh blockedStream=streams.k(blockedFrame.M);
            if(blockedStream==null) {
               LogError(1001,"Received a STREAM_DATA_BLOCKED for an unknow stream: "+(blockedFrame.M).ToString());
            }
            else if(blockedStream.H().H()) {
               // Answers with a MAX_STREAM_DATA frame for that stream, queued through
               // SendWindowUpdate.
               SendWindowUpdate(true,blockedFrame.M);
            }
            else {
               LogVerbose("Received a STREAM_DATA_BLOCKED frame for stream: "+(blockedFrame.M).ToString()+", but the receive window is large enough, ignore it");
            }
            ;
            break
            ;
         case 22:
            OnNotify(1999,"Received STREAMS_BLOCKED frame");
            break
            ;
         case 23:
            OnNotify(1999,"Received STREAMS_BLOCKED frame");
            break
            ;
         case 24:
            zS newConnectionId=(zS)frame;
            // Stores the new ID with the T value from the frame.
            connectionIds.S(newConnectionId.P,newConnectionId.T);
            break
            ;
         case 25:
            LogError(1999,"Receive unsupported frame: RETIRE_CONN_ID");
            break
            ;
         case 26:
            LogError(1999,"Receive unsupported frame: PATH_CHALLENGE");
            break
            ;
         case 27:
            LogError(1999,"Receive unsupported frame: PATH_RESPONSE");
            break
            ;
         case 29:
         case 28:
            zw closeFrame=(zw)frame;
            // CloseConnection(false) throws when connected, which ends packet handling and reaches
            // nn's outer catch.
            CloseConnection(false,closeFrame);
            break
            ;
         case 30:
            if(IsClient()) {
               // On a client this is what sets state 4 and releases the wait loop in action 0.
               ConfirmHandshake();
               state=4;
               OnWarning(0,"OK");
            }
            else {
               OnNotify(1001,"Ignore HANDSHAKE_DONE frame sent by the client.");
            }
            ;
            break
            ;
         default:
            break
            ;
         }
      }
      ;
      // Only packets that get this far are passed to the ack manager; packets dropped or rejected
      // above return before this point.
      ackManager.QJ(packet);
      // A received packet restarts the idle period and records the time so that SendPacket can
      // restart it again on its next qualifying send.
      if(idleTimeout>0) {
         idleTimerStart=BufferUtil.IQ();
         lastReceiveTime=idleTimerStart;
      }
   }
   /// <summary>
   /// Notifies with the code and also logs at INFO level, so it shows up whenever the log level is
   /// at least 1.
   /// </summary>
   public void LogError(int code,String message) {
      OnNotify(code,message);
      LogInfo("ERROR: "+message);
   }
   public void LogDebug(String message) {
      // Levels are cumulative: LogInfo needs 1, LogVerbose 2 and LogDebug 3.
      if(!(GetLogLevel()<3)) {
         OnInfo(3,message,"DEBUG");
      }
   }
   public void LogVerbose(String message) {
      if(!(GetLogLevel()<2)) {
         OnInfo(2,message,"VERB");
      }
   }
   public void LogInfo(String message) {
      if(!(GetLogLevel()<1)) {
         OnInfo(1,message,"INFO");
      }
   }
   public bool ShouldLogCongestionControl() {
      // Each category log needs cmm at 3 or more and its own flag, which is true by default.
      return cmm>=3&&logCongestionControl;
   }
   public bool ShouldLogFlowControl() {
      return cmm>=3&&logFlowControl;
   }
   public bool ShouldLogRtt() {
      return cmm>=3&&logRtt;
   }
   public bool ShouldLogLossDetection() {
      return cmm>=3&&logLossDetection;
   }
   public bool ShouldLogReceivedPackets() {
      return cmm>=3&&logReceivedPackets;
   }
   void StartSenderThread() {
      senderThread=new System.Threading.Thread(new System.Threading.ParameterizedThreadStart(delegate(Object token) {SenderLoop();}));
      // Whether the thread is a background thread follows the base-class UseDaemonThreads setting.
      senderThread.IsBackground=base.UseDaemonThreads;
      senderThread.Name="QUIC-Sender-Thread";
      senderThread.Start();
   }
   void StopSenderThread() {
      // Setting state 0 is the stop signal SenderLoop checks; the wait then lasts until SenderLoop
      // clears senderThread on exit.
      state=0;
      lock(crr) {
         while(senderThread!=null) WaitRemaining();
      }
      ;
   }
   void SenderLoop() {
      while(state!=0) {
         lock(crr) {
            // Each pass first queues flow-control updates and acks and checks the loss timer, so
            // the sends below can include them.
            QueueFlowControlFrames();
            QueueAcks();
            CheckLossTimer();
            bool sent=false;
            switch(probeRequest) {
            case 0:
               // || stops at the first space that sends, so a pass sends at most one packet, with
               // Initial before Handshake before app data.
               sent=SendFromSpace(0,false);
               sent=sent||SendFromSpace(1,false);
               if(handshakeConfirmed) {
                  sent=sent||SendFromSpace(2,false);
               }
               else {
                  // Before confirmation only a queued ack may leave in the app space; other app
                  // frames wait.
                  sent=sent||SendPendingAck();
               }
               ;
               break
               ;
            case 1:
               sent=SendFromSpace(0,true);
               break
               ;
            case 2:
               sent=SendFromSpace(1,true);
               break
               ;
            case 3:
               sent=SendFromSpace(2,true);
               break
               ;
            }
            ;
            probeRequest=0;
            // With KeepAlive set and less than a second left, a space 2 probe is sent: with
            // idleTimeout 30000 and a start of 10000, at 39500 the 500 ms left trigger it.
            if(!sent&&idleTimeout>0&&idleTimerStart>0&&keepAlive) {
               long remaining=idleTimeout+idleTimerStart-BufferUtil.IQ();
               if(remaining>0&&remaining<1000) {
                  sent=SendFromSpace(2,true);
               }
            }
            ;
            if(!sent) {
               // Only when nothing was sent does the thread wait on crr, which lets other threads
               // take the lock.
               int wait=GetSenderWaitTime();
               if(wait>0) SystemHelper.WaitMonitor(crr,wait);
            }
         }
      }
      ;
      LogDebug("Sender thread exited.");
      senderThread=null;
   }
   /// <summary>
   /// 0 before confirmation, so SenderLoop does not wait between passes; afterwards at most 20 ms,
   /// and 5 if ackManager.u() was 5 ms ago.
   /// </summary>
   int GetSenderWaitTime() {
      if(!handshakeConfirmed) {
         return 0;
      }
      else {
         long lastAck=ackManager.u();
         if(lastAck==0) {
            return 20;
         }
         else return System.Math.Min(20,(int)(BufferUtil.IQ()-lastAck));
      }
   }
   /// <summary>
   /// Spaces 0 and 1 send a handshake-phase packet and space 2 an app packet; a probe that finds
   /// nothing sends a ping instead, so a probe call returns true.
   /// </summary>
   bool SendFromSpace(int space,bool probe) {
      bool sent=false;
      if(space==0||space==1) {
         sent=SendHandshakePacket(space,probe);
      }
      else if(space==2) {
         sent=SendAppPacket();
      }
      ;
      if(sent) return true;
      if(!probe) return false;
      SendPing(space);
      return true;
   }
   bool SendPendingAck() {
      mE ack=null;
      zv packet;
      // Scans from the end, so the newest queued ack is taken and any older ones stay queued.
      for(int i=pendingFrames.Count-1; !(i<0); i--) {
         mp frame=(mp)pendingFrames[i];
         if(frame  is mE) {
            ack=(mE)frame;
            pendingFrames.RemoveAt(i);
            break
            ;
         }
      }
      ;
      if(ack==null) return false;
      packet=BuildAppPacketFor(ack);
      SendPacket(packet);
      return true;
   }
   bool SendHandshakePacket(int space,bool probe) {
      int index=FindPacket(pendingPackets,space);
      zv packet;
      // With nothing queued, a probe rebuilds the oldest tracked packet of this space from its
      // frames, leaving out one ack frame, under a new packet number.
      if(index<0) {
         if(!probe) return false;
         mw oldest=sentPackets.G(space);
         if(oldest==null) return false;
         index=pendingPackets.Count;
         ObjectList frames=oldest.w().WP();
         for(int i=frames.Count-1; !(i<0); i--) {
            if(frames[i]  is mE) {
               frames.RemoveAt(i);
               break
               ;
            }
         }
         ;
         zv resent=((space!=0)?((zv)BuildHandshakePacket(frames)):((zv)BuildInitialPacket(frames)));
         if(ShouldLogLossDetection()) {
            LogDebug("PTO timeout during handshake, resent an unacked packet: "+oldest.w().ToString());
         }
         ;
         pendingPackets.Add(resent);
      }
      ;
      packet=(zv)pendingPackets[index];
      pendingPackets.RemoveAt(index);
      SendPacket(packet);
      return true;
   }
   bool SendAppPacket() {
      za packet=CollectAppPacket();
      if(packet==null) return false;
      SendPacket(packet);
      return true;
   }
   za CollectAppPacket() {
      // The packet is capped at 1200 bytes or at the congestion window if that is smaller: a
      // window of 800 gives 800, and a window of 0 or less allows one ack frame only.
      int maxSize=1200;
      int size=0;
      ObjectList frames=new ObjectList();
      bool ackOnly=false;
      long window=congestionControl.f();
      if(!(window>0)) {
         ackOnly=true;
      }
      else if(window<maxSize) {
         maxSize=(int)window;
      }
      ;
      for(int i=pendingFrames.Count-1; !(i<0); i--) {
         mp frame=(mp)pendingFrames[i];
         if(ackOnly&&!(frame  is mE)) {
         }
         else {
            int frameSize=frame.l();
            // Stops at the first frame that does not fit instead of trying smaller ones further
            // down the list.
            if(size+frameSize>maxSize) {
               break
               ;
            }
            frames.Add(frame);
            size+=frameSize;
            pendingFrames.RemoveAt(i);
            if(ackOnly) {
               break
               ;
            }
         }
         ;
      }
      ;
      // Stream data is added only with connection credit left and while at least 128 bytes are
      // free.
      if(flowWindow.Wg()>0&&!ackOnly&&scheduledStreams.Count>0) {
         while(scheduledStreams.Count>0) {
            if(128+size>maxSize) {
               break
               ;
            }
            ;
            int index=0;
            zh stream=(zh)scheduledStreams[index];
            // Streams without stream-level credit are skipped; if none has credit, the loop ends.
            if(stream.H().Wg()==0) {
               while(stream.H().Wg()==0) {
                  index++;
                  if(!(index<scheduledStreams.Count)) {
                     break
                     ;
                  }
                  stream=(zh)scheduledStreams[index];
               }
               ;
               if(!(index<scheduledStreams.Count)) {
                  break
                  ;
               }
            }
            ;
            // The chosen stream is taken out and may be put back at the end below, which rotates
            // streams across packets.
            scheduledStreams.RemoveAt(index);
            int available=maxSize-size;
            mC streamFrame=stream.A(available);
            if(streamFrame!=null) {
               frames.Add(streamFrame);
               size+=streamFrame.l();
            }
            else if(stream.FO()) {
               // A stream with no data to send for which FO() holds sends its close frames and is
               // removed from streams, which ends CloseStream's wait.
               ObjectList closeFrames=stream.l();
               for(int j=0; j<closeFrames.Count; j++) {
                  mp closeFrame=(mp)closeFrames[j];
                  frames.Add(closeFrame);
                  size+=closeFrame.l();
               }
               ;
               OnStreamReset(stream.FF());
               streams.w(stream.FF());
            }
            else {
            }
            ;
            // The stream goes back on the schedule when FO() is false and N() holds, or when FO()
            // holds and a data frame was produced; otherwise its ID is dropped from the schedule
            // map.
            if(!(stream.FO()||!stream.N())||stream.FO()&&streamFrame!=null) {
               scheduledStreams.Add(stream);
            }
            else {
               scheduledStreamIds.Remove(stream.FF());
            }
         }
         ;
      }
      ;
      // Returning null lets SendAppPacket report that nothing was sent.
      if(frames.Count==0) return null;
      return BuildAppPacket(frames);
   }
   void SendPing(int space) {
      ObjectList frames=new ObjectList();
      frames.Add(new ma());
      zv packet=null;
      // An unknown space leaves packet null, and SendPacket's catch turns the failure into notify
      // 508.
      switch(space) {
      case 0:
         frames.Add(new mj(1199));
         packet=BuildInitialPacket(frames);
         break
         ;
      case 1:
         frames.Add(new mj(3));
         packet=BuildHandshakePacket(frames);
         break
         ;
      case 2:
         frames.Add(new mj(3));
         packet=BuildAppPacket(frames);
         break
         ;
      }
      ;
      SendPacket(packet);
   }
   void QueueFlowControlFrames() {
      // Streams that are not scheduled are not checked here; for those that are, the frame type
      // queued is the one HandlePacket reads as type 21.
      if(flowWindow.G()) {
         QueueFrame(new mm(flowWindow.H()));
      }
      ;
      for(int i=0; i<scheduledStreams.Count; i++) {
         zh stream=(zh)scheduledStreams[i];
         if(stream.H().G()) {
            QueueFrame(new mz(stream.FF(),((FlowControlledConnection)stream.H()).H()));
         }
      }
      ;
   }
   void QueueAcks() {
      // Before confirmation, Initial and Handshake acks go out as separate packets; an app ack is
      // queued as a frame for the next app packet.
      if(!handshakeConfirmed) {
         mE initialAck=ackManager.nm(0,true);
         if(initialAck!=null) {
            pendingPackets.Add(BuildPaddedInitial(initialAck));
         }
         ;
         mE handshakeAck=ackManager.nm(1,true);
         if(handshakeAck!=null) {
            pendingPackets.Add(BuildHandshakePacketFor(handshakeAck));
         }
      }
      ;
      mE appAck=ackManager.nm(2,true);
      if(appAck!=null) QueueFrame(appAck);
   }
   void CheckLossTimer() {
      long lossTime=sentPackets.f;
      // A loss time of 0 or less means no timer is armed.
      if(lossTime>0&&BufferUtil.IQ()>lossTime) {
         sentPackets.G();
      }
   }
   /// <summary>
   /// What is built depends on state: 1 and 2 queue the first Initial carrying the local transport
   /// parameters, 3 queues a Handshake packet with data, 4 sends an app packet at once, and other
   /// states do nothing.
   /// </summary>
   public void SendCryptoData(byte[] data) {
      zv packet=null;
      ObjectList initialFrames;
      byte[] parameters;
      mY parametersFrame;
      mE initialAck;
      zB initial;
      switch(state) {
      case 1:
      case 2:
         break
         ;
      case 3:
         ObjectList frames=new ObjectList();
         mY cryptoFrame=new mY(0,data);
         frames.Add(cryptoFrame);
         mE handshakeAck=ackManager.nm(1,true);
         if(handshakeAck!=null) {
            frames.Add(handshakeAck);
         }
         ;
         // The last frame is sized from 1200 minus the data and ack lengths; 300 bytes of data and
         // a 20-byte ack give 880.
         frames.Add(new mj(1200-data.Length-(handshakeAck==null?0:handshakeAck.l())));
         zp handshake=BuildHandshakePacket(frames);
         pendingPackets.Add(handshake);
         // Once its first Handshake packet is queued, a client no longer needs Initial keys, so
         // that space is discarded.
         if(IsClient()) DiscardKeys(0);
         return ;
      case 4:
         za appPacket=new za();
         appPacket.t(connectionIds.k());
         appPacket.G(sentPackets.p++);
         appPacket.t(connectionIds.k());
         packet=appPacket;
         SendPacket(packet);
         return ;
      default:
         return ;
      }
      ;
      initialFrames=new ObjectList();
      localParameters.bxu=connectionIds.t();
      LogVerbose("Transport Parameter: "+localParameters.ToString());
      parameters=tls.l(localParameters);
      parametersFrame=new mY(0,parameters);
      initialFrames.Add(parametersFrame);
      initialAck=ackManager.nm(0,true);
      if(initialAck!=null) {
         initialFrames.Add(initialAck);
      }
      ;
      // Same sizing as above: 250 bytes of parameters and no ack give 950.
      initialFrames.Add(new mj(1200-parameters.Length-(initialAck==null?0:initialAck.l())));
      initial=BuildInitialPacket(initialFrames);
      tls.j(initial.S());
      pendingPackets.Add(initial);
   }
   void SendPacket(zv packet) {
      try {
         // Clearing the shared buffer first means an earlier packet's bytes cannot leak into this
         // one.
         sendBuffer.Qa();
         packet.ng(sendBuffer,tls);
         // Recorded before transmission, so a packet whose write fails is still tracked.
         sentPackets.H(packet);
         if(!(GetLogLevel()<2)) {
            LogVerbose("==>"+packet.ToString());
         }
         ;
         if(router!=null) {
            byte[] encoded=sendBuffer.k();
            router.ProcessPacket(encoded,kI(),kc());
         }
         else {
            while(true) {
               try {
                  while(!canSend) {
                     WaitRemaining();
                  }
                  ;
                  G(sendBuffer.j(),0,((RawDataBuilder)sendBuffer).H());
                  break
                  ;
               }
               catch (BleException ex){
                  // Error 135 clears canSend and the loop retries after WB sets it again; any
                  // other error ends in the catch below.
                  if(ex.ErrorCode()==135) {
                     canSend=false;
                  }
                  else {
                     throw ;
                  }
               }

            }
         }
         ;
         // Restarts the idle period on the first send after a receive for which packet.Wa() is
         // true; setting lastReceiveTime to 0 blocks further restarts until the next receive.
         if(lastReceiveTime>0&&packet.Wa()) {
            idleTimerStart=BufferUtil.IQ();
            lastReceiveTime=0;
         }
      }
      catch (Exception){
         // Any failure, from encoding or from writing, is reduced to notify 508 and the packet is
         // not retried here.
         OnNotify(508,"Failed to send packet.");
      }

   }
   /// <summary>
   /// Returns the first index holding a packet of the given space, or -1; a space outside 0 to 2
   /// matches index 0 of any non-empty list.
   /// </summary>
   int FindPacket(ObjectList packets,int space) {
      if(packets==null||packets.Count==0) return -1;
      int index=0;
      while(index<packets.Count) {
         zv packet=(zv)packets[index];
         if(space==0) {
            if(packet is zB) {
               break
               ;
            }
         }
         else if(space==1) {
            if(packet is zp) {
               break
               ;
            }
         }
         else if(space==2) {
            if(packet is za) {
               break
               ;
            }
         }
         else {
            break
            ;
         }
         index++;
      }
      ;
      return (index>=packets.Count)?-1:index;
   }
   zB BuildPaddedInitial(mp frame) {
      ObjectList frames=new ObjectList();
      frames.Add(frame);
      // A 40-byte ack frame gets a second frame sized 1160.
      frames.Add(new mj(1200-frame.l()));
      return BuildInitialPacket(frames);
   }
   zB BuildInitialPacket(ObjectList frames) {
      zB packet=new zB();
      packet.q(version);
      packet.r(connectionIds.t());
      packet.i(connectionIds.k());
      // Each build uses up the next Initial packet number, even if the packet is never sent.
      packet.G(sentPackets.bya++);
      packet.M(retryToken);
      for(int i=0; i<frames.Count; i++) {
         mp frame=(mp)frames[i];
         packet.k(frame);
      }
      ;
      return packet;
   }
   zp BuildHandshakePacketFor(mp frame) {
      ObjectList frames=new ObjectList();
      frames.Add(frame);
      return BuildHandshakePacket(frames);
   }
   zp BuildHandshakePacket(ObjectList frames) {
      zp packet=new zp();
      packet.q(version);
      packet.r(connectionIds.t());
      packet.i(connectionIds.k());
      // Handshake packets number from their own counter, byb, independent of Initial and app
      // packets.
      packet.G(sentPackets.byb++);
      packet.r(connectionIds.t());
      packet.i(connectionIds.k());
      for(int i=0; i<frames.Count; i++) {
         mp frame=(mp)frames[i];
         packet.k(frame);
      }
      ;
      return packet;
   }
   za BuildAppPacketFor(mp frame) {
      ObjectList frames=new ObjectList();
      frames.Add(frame);
      return BuildAppPacket(frames);
   }
   za BuildAppPacket(ObjectList frames) {
      // Any pending app ack is appended to the caller's list, so the list passed in is changed.
      mE ack=ackManager.nm(2,true);
      if(ack!=null) {
         frames.Add(ack);
      }
      ;
      za packet=new za();
      packet.t(connectionIds.k());
      packet.G(sentPackets.p++);
      packet.t(connectionIds.k());
      for(int i=0; i<frames.Count; i++) {
         packet.k((mp)frames[i]);
      }
      ;
      return packet;
   }
   public bool IsHandshakeAcknowledged() {
      if(IsClient()) {
         // A client counts the handshake as acknowledged once it is confirmed or an ACK arrived in
         // the Handshake space; a server returns true without checking.
         return handshakeConfirmed||handshakeAcked;
      }
      else {
         return true;
      }
   }
   public bool IsHandshakeConfirmed() {
      return handshakeConfirmed;
   }
   public bool CanSend() {
      return canSend;
   }
   public zm GetTls() {
      return tls;
   }
   public zr GetRttEstimator() {
      return rttEstimator;
   }
   public ConnectionFlowWindow GetFlowWindow() {
      return flowWindow;
   }
   public mU GetPeerParameters() {
      return peerParameters;
   }
   public long GetSendAllowance() {
      // The smaller of the congestion value and the flow credit: 5000 and 3000 give 3000.
      if(!CanSend()) return 0;
      else return System.Math.Min(congestionControl.f(),flowWindow.Wg());
   }
   public void OnPacketSent(mw sent) {
      congestionControl.t(sent.U);
   }
   public void OnPacketsAcked(ObjectList ackedPackets) {
      // Congestion control is updated first; then stream data in acknowledged app packets is
      // passed back to its stream, and acknowledged ack frames go to the ack manager with their
      // space.
      congestionControl.f(ackedPackets);
      for(int i=0; i<ackedPackets.Count; i++) {
         mw sent=(mw)ackedPackets[i];
         zv packet=sent.w();
         if(packet is za) {
            ObjectList frames=packet.WP();
            for(int j=0; j<frames.Count; j++) {
               mp frame=(mp)frames[j];
               if(frame  is mC) {
                  mC streamFrame=(mC)frame;
                  zh stream=streams.k(streamFrame.Q);
                  if(stream!=null) {
                     stream.q(streamFrame);
                  }
                  else {
                     LogVerbose("Discard Ack Frames: "+streamFrame.ToString());
                  }
               }
               else if(frame  is mE) {
                  ackManager.ng(packet.Wm(),(mE)frame);
               }
            }
         }
      }
      ;
   }
   public void OnPacketsLost(ObjectList lostPackets) {
      // Initial and Handshake packets are renumbered with the next number and queued again whole:
      // a lost Initial 3 with bya at 7 goes out as 7 and bya becomes 8.
      congestionControl.w(lostPackets);
      for(int i=0; i<lostPackets.Count; i++) {
         mw sent=(mw)lostPackets[i];
         zv packet=sent.w();
         long oldNumber=packet.WK();
         if(packet is zB) {
            zv initial=packet;
            mv tracker=sentPackets;
            long number=tracker.bya;
            tracker.bya=number+1;
            initial.G(number);
            pendingPackets.Add(packet);
            LogVerbose("Retransmit packet: OldPkNum("+oldNumber.ToString()+"), NewPkNum("+packet.WK().ToString()+")");
         }
         else if(packet is zp) {
            zv handshake=packet;
            mv tracker=sentPackets;
            long number=tracker.byb;
            tracker.byb=number+1;
            handshake.G(number);
            pendingPackets.Add(packet);
            LogVerbose("Retransmit packet: OldPkNum("+oldNumber.ToString()+"), NewPkNum("+packet.WK().ToString()+")");
         }
         else if(packet is za) {
            // Lost app packets are split up: stream data returns to its stream, which is
            // rescheduled, and every other frame is queued again for the next app packet.
            ObjectList frames=packet.WP();
            for(int j=0; j<frames.Count; j++) {
               mp frame=(mp)frames[j];
               if(frame  is mC) {
                  mC streamFrame=(mC)frame;
                  zh stream=streams.k(streamFrame.Q);
                  stream.Y(streamFrame);
                  ScheduleStream(stream);
               }
               else {
                  pendingFrames.Add(frame);
               }
            }
         }
         else {
            LogError(-1,"Unhandled loss packet for: "+packet.Wg());
         }
      }
      ;
   }
   public void OnProbeTimeout(int space,bool probe) {
      // Takes crr so the request does not change while a SenderLoop pass is running; a space 2
      // request without the probe flag is refused.
      lock(crr) {
         if(!probe&&space==2) {
            LogError(-1,"Error: Required to sending APP ack eliciting packet when it\'s not PTO timeout");
            return ;
         }
         ;
         switch(space) {
         case 0:
            probeRequest=1;
            break
            ;
         case 1:
            probeRequest=2;
            break
            ;
         case 2:
            probeRequest=3;
            break
            ;
         }
      }
      ;
   }
   public void Update() {
   }
   public void DiscardKeys(int space) {
      // Packets of the discarded space leave congestion accounting, and unsent queued packets of
      // that space are dropped; the flags make HandlePacket ignore later packets of that space.
      ObjectList discarded=sentPackets.e(space);
      congestionControl.d(discarded);
      for(int i=pendingPackets.Count-1; !(i<0); i--) {
         zv packet=(zv)pendingPackets[i];
         if(packet.Wm()==space) pendingPackets.RemoveAt(i);
      }
      ;
      if(space==0) {
         initialKeyDiscarded=true;
         LogVerbose("Discard Initial Key")
         ;
      }
      else if(space==1) {
         handshakeKeyDiscarded=true;
         LogVerbose("Discard Handshake Key")
         ;
      }
      ;
   }
   public bool IsFeatureEnabled() {
      return false;
   }
   public void SendWindowUpdate(bool forStream,long streamId) {
      if(!forStream) {
         QueueFrame(new mx(flowWindow.GetWindow()));
      }
      else {
         zh stream=streams.k(streamId);
         // The stream ID must still exist in streams, because its window is read directly.
         QueueFrame(new mh(streamId,stream.H().WK()));
      }
      ;
   }
   public void ApplyPeerTransportParameters() {
      peerParameters=tls.hk();
      LogVerbose("Transport Parameter (Peer): "+peerParameters.ToString());
      flowWindow.WX(peerParameters.S);
      // The smaller of the two values is used when either is nonzero: peer 30000 and local 60000
      // give 30000, while peer 30000 and local 0 give 0.
      if(peerParameters.n!=0||localParameters.n!=0) {
         idleTimeout=(peerParameters.n<localParameters.n)?(peerParameters.n):(localParameters.n);
      }
      else {
         idleTimeout=0;
      }
      // Local parameters set the limits read by f and i, and peer parameters go through p and j,
      // the same setters that MAX_STREAMS frames 18 and 19 use.
      streams.f(localParameters.l);
      streams.i(localParameters.B);
      streams.p(peerParameters.l);
      streams.j(peerParameters.B);
   }
   public void OnHandshakeComplete() {
      OnKeysAvailable(2);
      // A server confirms as soon as its handshake completes; a client waits for the
      // HANDSHAKE_DONE frame.
      if(!IsClient()) {
         ConfirmHandshake();
      }
   }
   public void ConfirmHandshake() {
      handshakeConfirmed=true;
      // Once confirmed, the crypto buffers and Handshake keys are dropped, so later Handshake
      // packets are ignored.
      initialCryptoBuffer.S();
      handshakeCryptoBuffer.S();
      DiscardKeys(1);
   }
   public void QueueFrame(mp frame) {
      pendingFrames.Add(frame);
   }
   public void OnKeysAvailable(int space) {
      if(space==0) {
      }
      else if(space==1) {
         LogDebug("Handshake key is available");
         if(queuedHandshakePackets.Count>0) {
            LogDebug("Pending Handshake packets count: "+queuedHandshakePackets.Count+", try to decrypt them");
            // Each queued datagram is parsed again through nn and followed by FN(); a failure is
            // logged for that datagram only, and the queue is cleared afterwards.
            for(int i=0; i<queuedHandshakePackets.Count; i++) {
               try {
                  nn((byte[])queuedHandshakePackets[i],kt(),kj());
                  FN();
               }
               catch (Exception ex){
                  LogError(BleException.ErrorCodeOf(ex),"Failed to parse the queued handshake packet: "+BleException.MessageOf(ex));
               }

            }
            ;
            queuedHandshakePackets.Clear();
         }
      }
      else if(space==2) {
         LogDebug("App key is available");
         if(queuedAppPackets.Count>0) {
            LogDebug("Pending App packets count: "+queuedAppPackets.Count+", try to decrypt them");
            for(int i=0; i<queuedAppPackets.Count; i++) {
               try {
                  nn((byte[])queuedAppPackets[i],kt(),kj());
                  FN();
               }
               catch (Exception ex){
                  LogError(BleException.ErrorCodeOf(ex),"Failed to parse the queued App packet: "+BleException.MessageOf(ex));
               }

            }
            ;
            queuedAppPackets.Clear();
         }
      }
      ;
   }
   void ScheduleStream(zh stream) {
      // The ID map makes repeated calls for a stream add it only once.
      if(SystemHelper.SyncGet(scheduledStreamIds,stream.FF())==null) {
         SystemHelper.SyncSet(scheduledStreamIds,stream.FF(),stream.FF());
         scheduledStreams.Add(stream);
      }
   }
   void ResetConnection() {
      // tls is kept across resets, and the crypto buffers and queued datagrams are cleared rather
      // than replaced; all other per-connection helpers are built new.
      if(tls==null) {
         tls=new zm(this);
      }
      else {
         tls.ht();
      }
      ;
      peerParameters=null;
      connectionIds=new mS();
      streams=new zQ(this);
      sentPackets=new mv(this);
      ackManager=new mL(this);
      rttEstimator=new zr();
      congestionControl=new zY(this);
      flowWindow=new ConnectionFlowWindow(this,connectionWindow,maxConnectionWindow);
      probeRequest=0;
      handshakeConfirmed=false;
      handshakeAcked=false;
      scheduledStreamIds=new Hashtable();
      scheduledStreams=new ObjectList();
      pendingFrames=new ObjectList();
      pendingPackets=new ObjectList();
      initialKeyDiscarded=false;
      handshakeKeyDiscarded=false;
      idleTimeout=-1;
      lastReceiveTime=-1;
      idleTimerStart=-1;
      retryToken=EmptyBytes.h;
      initialCryptoBuffer.S();
      handshakeCryptoBuffer.S();
      queuedHandshakePackets.Clear();
      queuedAppPackets.Clear();
   }
   /// <summary>
   /// Event hooks with empty bodies; subclasses override the ones they need.
   /// </summary>
   public virtual void OnWarning(int code,String message) {
   }
   public virtual void OnStreamData(String streamName,int code,String data) {
   }
   public virtual void OnClosed(int code,String message) {
   }
   public override void OnNotify(int code,String message) {
   }
   /// <summary>
   /// Setting canSend releases the wait in SendPacket that began when a write failed with error
   /// 135.
   /// </summary>
   public override void WB() {
      canSend=true;
   }
   public virtual void OnInfo(int level,String message,String levelName) {
   }
   public virtual void OnStreamOpened(long streamId) {
   }
   public virtual void OnStreamClosed(long streamId) {
   }
   public virtual void OnDataReceived(long streamId,byte[] data,int offset,int length) {
   }
   public virtual void OnStreamReset(long streamId) {
   }
   public virtual void OnRedirect(String location) {
   }
   public virtual void OnPacketReceived(byte[] data,String source,String destination,String description,bool[] accept) {
   }
   public virtual void OnServerAuthentication(String host,byte[] certificate,String subject,String issuer,String status,bool[] accept) {
   }
   public virtual void OnSecurityStatus(String name,String value) {
   }
   public virtual void OnClientCertificateRequest(String host,String subject,String issuer,int[] types,String[] names,String[] issuers,String[] values) {
   }
}

}
