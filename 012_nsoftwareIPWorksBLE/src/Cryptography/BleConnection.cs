/*
 * Routes the events of one socket connection to an owner object, tagging each call with a stored
 * connection id, and forwards Kerberos log messages to an HTTP request component. BleConnection
 * overrides the base connection's callbacks and passes most of them on to the owner. It also keeps
 * a secure-layer flag. After OnLocalChanged sees a proxy enabled, it may drop the next incoming
 * chunk if that chunk begins with four particular bytes. KerberosLogForwarder prefixes messages
 * before logging them and goes silent once Detach is called.
 */
using System;
using nsoftware.IPWorksBLE.Cryptography;
using nsoftware.async.IPWorksBLE;
using System.Net.Sockets;
namespace nsoftware.IPWorksBLE.Cryptography
{
   internal sealed partial class KerberosLogForwarder : ConnectionContext
   {
      public KerberosLogForwarder(object owner, object context, HttpRequestComponent component)
        : base(owner, context)
      {
         this.h = null;
         this.h = component;
      }

      /// <summary>
      /// Logs at the caller's level with "Kerberos" as the log type and ignores the source
      /// argument; does nothing once Detach has cleared h.
      /// </summary>
      public override void LogKerberosMessage(int level, string message, string source)
      {
         if (this.h != null)
         {
            this.h.LogAtLevel(level, "[Kerberos] " + message, "Kerberos");
         }
      }

      public override void LogKerberosDirection(int direction, string description)
      {
         if (this.h != null)
         {
            this.h.LogAtLevel(3, "[Kerberos] Direction: " + direction.ToString() + ", Description: " + description, "Kerberos");
         }
      }

      public void Detach()
      {
         this.h = null;
      }
   }

   internal sealed partial class BleConnection : TcpConnection2, ICloneable, IConnection
   {
      /// <summary>
      /// The base receives null as its owner; the owner is kept in t, and every owner call below
      /// passes the connection id bgg as its first argument.
      /// </summary>
      internal BleConnection(ConnectionOwner owner, Socket socket, object context, string connectionId)
        : base(null, socket, context)
      {
         t = null;
         this.h = 0;
         bgf = false;
         bgg = null;
         n = EmptyBytes.h;
         t = owner;
         bgg = connectionId;
      }

      public void SetPeerAddress(string address)
      {
         if (socketCore.GetSession() != null) socketCore.GetSession().WD(address);
      }

      public string ResetState2()
      {
         // Returns "*" when no session is set.
         if (socketCore.GetSession() != null) return ((InternalSslContext)socketCore.GetSession()).l(); else return "*";
      }

      public override void OnSecureChanged(bool secure)
      {
         bgf = secure;
      }

      public override bool CanUseSecureLayer()
      {
         // Reports false until OnSecureChanged(true) is called, because the constructor sets bgf
         // to false.
         return bgf;
      }

      public void HandleFrame(IDataStream stream)
      {
         this.SendStream(stream);
      }

      public override void OnLocalChanged()
      {
         this.h = IsProxyEnabled() ? 16 : 0;
      }

      public override void FireConnectResult(int code, string description)
      {
         t.t(bgg, code, description);
      }

      public override void FireReady()
      {
         t.hk(bgg);
      }

      public override void FireDataIn(byte[] data, bool eol)
      {
         // While h is nonzero, a chunk of four or more bytes starting 20, 0, 0, 12 is dropped, and
         // shorter or different chunks reach the owner. Both branches set h to 0. For example,
         // with h=16 the chunk {20,0,0,12,7} is dropped, but the chunk after it is delivered
         // unless h is set again.
         if (this.h > 0 && data.Length >= 4 && data[0] == 20 && data[1] == 0 && data[2] == 0 && data[3] == 12)
         {
            this.h = 0;
         }
         else
         {
            this.h = 0;
            t.S(bgg, data, eol);
         }
      }

      public override void FireDisconnect(int code, string description)
      {
         t.N(bgg, code, description);
      }

      public override void FireError(int code, string description)
      {
         t.q(bgg, code, description);
      }

      public override void ValidateCertificateCore(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept)
      {
         t.U(bgg, certEncoded, certSubject, certIssuer, status, accept);
      }

      public override void Log(string message)
      {
         t.i(bgg, message);
      }

      /// <summary>
      /// The id argument is unused here and in SendResult and SendCharacteristics; bgg is sent
      /// instead.
      /// </summary>
      public void SendUpdate(string id, byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept)
      {
         t.U(bgg, certEncoded, certSubject, certIssuer, status, accept);
      }

      public void SendResult(string id, string message)
      {
         t.i(bgg, message);
      }

      public void SendCharacteristics(string id, string service, string characteristic, int[] flags, string[] names, string[] values, string[] descriptions)
      {
         t.U(bgg, service, characteristic, flags, names, values, descriptions);
      }

      public Object Clone()
      {
         throw new BleException(702, "Clone is not supported by Connection.");
      }
   }
}
