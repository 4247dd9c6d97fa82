/*
 * Runs one RFCOMM-style socket connection on top of SocketBase. Settings are kept in fields while
 * no socket exists and are pushed onto the live socket ckb once it does. A connect is started by
 * BeginConnect, which usually hands binding and connecting to ConnectWorker on the thread pool,
 * and ends in CompleteConnect. Reset starts each receive and OnReceiveComplete hands the byte
 * count to base.S. SendBytes sends in a loop; when a send returns error 10035 it queues
 * WaitForWritable, which sets ckd and pulses the shared lock crr to wake the waiting sender.
 */
using System;
using System.Text;
using System.IO;
using System.Threading;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Globalization;
using nsoftware.IPWorksBLE;

namespace nsoftware.IPWorksBLE.Cryptography {
	sealed class TcpConnection : 
		SocketBase, 
		IPropertyAccessor {
		/// <summary>
		/// Option level and option names used with SetSocketOption and GetSocketOption on ckb by
		/// the Authenticate and MTU accessors.
		/// </summary>
		private const SocketOptionLevel RfcommLevel = (SocketOptionLevel)3;
		private const SocketOptionName BthAuthenticate = (SocketOptionName)(-2147483647);
		private const SocketOptionName BthMtu = (SocketOptionName)(-2147483641);
		private const SocketOptionName BthMtuMax = (SocketOptionName)(-2147483640);
		private const SocketOptionName BthMtuMin = (SocketOptionName)(-2147483638);

		private string remoteServiceClassId;
		/// <summary>
		/// Stays null until SetDescription parses the host; BeginConnect refuses to start while it
		/// is null.
		/// </summary>
		private BluetoothAddress remoteAddress = null;
		private BluetoothAddress localAddress = null;
		private int protocol = 0;
		private bool authenticate = false;
		private bool encrypt = false;
		private int mtu = 0;
		private int mtuMax = 0;
		private int mtuMin = 0;
		private string remoteHost = "";
		private int remotePort = 0;
		private bool ipVersionRestricted = false;
		private int ipVersion = 0;
		private string localHost = "";
		private int localPort = 0;
		/// <summary>
		/// The starting size depends on Constants.N(): with N() returning 5 the receive buffer
		/// starts at 65536 bytes, otherwise at 1048576.
		/// </summary>
		private int receiveBufferSize = (Constants.N() < 6)? 65536 : 1048576;
		private int sendBufferSize = (Constants.N() < 6)? 65536 : 262144;
		private bool linger = true;
		private int lingerTime = 0;
		private bool tcpDebug = false;
		private bool keepAlive = false;
		private int keepAliveTime = 0;
		private int keepAliveInterval = 0;
		/// <summary>
		/// Set by ConnectWorker and cleared by CompleteConnect, so Disconnect skips the shutdown
		/// steps on a socket that never connected.
		/// </summary>
		private bool connectPending = false;

		private AsyncCallback receiveCallback = null;
		private WaitCallback writePollCallback = null;
		private WaitCallback connectCallback = null;

		/// <summary>
		/// Passed to Socket.Poll, which takes microseconds, so 1000 waits one millisecond per poll
		/// in SendBytes.
		/// </summary>
		public int PollTimeout = 1000;
		/// <summary>
		/// A value of zero or less makes SendBytes use cka.WaitRemaining between polls instead of a
		/// fixed delay.
		/// </summary>
		public int WaitDelay = -1;

		internal TcpConnection(TcpConnection2 owner, Socket socket, object state) : base(owner, socket, state) {

			receiveCallback = new AsyncCallback(OnReceiveComplete);
			writePollCallback = new WaitCallback(WaitForWritable);
			connectCallback = new WaitCallback(ConnectWorker);
		}

		public int GetPort() {
			return protocol;
		}

		public void SetPort(int value) {
			if (ckb != null) {
				string message = "Cannot change the Protocol at this time. A connection is in progress.";
				throw new BleException(1402, message);
			}

			protocol = value;
		}

		public string GetProfile() {
			return remoteServiceClassId;
		}
	
		public void SetProfile(string value) {
			if (ckb != null) {
				string message = "Cannot change the RemoteServiceClassId at this time. A connection is in progress.";
				throw new BleException(1401, message);
			}

			remoteServiceClassId = value;
		}

		/// <summary>
		/// Prefers the parsed Bluetooth address and falls back to the raw host string when parsing
		/// failed.
		/// </summary>
		public string GetDescription() {
			lock(crr) {
				if (remoteAddress != null) {
					return remoteAddress.ToString();
				}
				return remoteHost;
			}
		}

		public void SetDescription(string value) {
			lock(crr) {
				if (ckb != null) {
					string message = "Cannot change the RemoteHost at this time. A connection is in progress.";
					throw new BleException(101, message);
				}

				// A null value is stored as an empty string. If parsing fails, remoteAddress keeps
				// its previous value.
				if (value == null) value = "";
				remoteHost = value;
				try {
					remoteAddress = BluetoothAddress.Parse(remoteHost);
				} catch (Exception) { }
			}
		}

		public int GetMaxRetries() {
			return remotePort;
		}

		/// <summary>
		/// Reads the bound address from the live socket first, then the parsed local address, then
		/// the raw string.
		/// </summary>
		public string GetUserName() {
			lock(crr) {
				if (ckb != null) {
					try {
						BluetoothAddress address = SocketInternals.GetLocalAddress(ckb);
						if (address != null) return address.ToString();
					} catch { }
				}
				if (localAddress != null) {
					return localAddress.ToString();
				}
				return localHost;
			}
		}
	
		public void SetUserName(string value) {
			lock(crr) {
				if (ckb != null) {
					string message = "Cannot change the LocalHost at this time. A connection is in progress.";
					throw new BleException(1119, message);
				}

				if (value == null) value = "";
				localHost = value;
				try {
					localAddress = BluetoothAddress.Parse(localHost);
				} catch (Exception) { }
			}
		}

		/// <summary>
		/// Reports the live socket's local port when one can be read, otherwise the stored
		/// localPort.
		/// </summary>
		public int GetTimeout() {
			lock(crr) {
				if (ckb != null) {
					try {
						BluetoothAddress address = SocketInternals.GetLocalAddress(ckb);
						if (address != null) return (int)address.port;
					} catch { }
				}
				return localPort;
			}
		}

		public bool GetEnabled() {
			lock(crr) {
				return authenticate;
			}
		}

		/// <summary>
		/// Only a true value is pushed to a live socket; false is just stored. ConnectWorker calls
		/// this again to apply the stored value once the socket exists.
		/// </summary>
		public void SetEnabled(bool value) {
			lock(crr) {
				if (value && ckb != null) {
					try {
						ckb.SetSocketOption(RfcommLevel, BthAuthenticate, value);
					} catch { }
				}

				authenticate = value;
			}
		}
				
		public bool GetAutoReconnect() {
			lock(crr) {
				return encrypt;
			}
		}

		public void SetAutoReconnect(bool value) {
			lock(crr) {
				if (value && ckb != null) {
					try {
						ckb.SetSocketOption(RfcommLevel, SocketOptionName.AcceptConnection, value);
					} catch { }
				}

				encrypt = value;
			}
		}

		/// <summary>
		/// With a socket present the value is read live, and any failure of GetSocketOption reaches
		/// the caller.
		/// </summary>
		public int GetMtu() {
			lock(crr) {
				if (ckb != null) {
					return (int)ckb.GetSocketOption(RfcommLevel, BthMtu);
				}
				return mtu;
			}
		}
		
		public void SetMtu(int value) {
			lock(crr) {
				// Zero or negative values are stored but never sent to the socket.
				if (value > 0 && ckb != null) {
					try {
						ckb.SetSocketOption(RfcommLevel, BthMtu, value);
					} catch { }
				}

				mtu = value;
			}
		}

		public int GetScanInterval() {
			lock(crr) {
				return mtuMax;
			}
		}

		public void SetScanInterval(int value) {
			lock(crr) {
				if (value > 0 && ckb != null) {
					try {
						ckb.SetSocketOption(RfcommLevel, BthMtuMax, value);
					} catch { }
				}

				mtuMax = value;
			}
		}

		public int GetScanWindow() {
			lock(crr) {
				return mtuMin;
			}
		}

		public void SetScanWindow(int value) {
			lock(crr) {
				if (value > 0 && ckb != null) {
					try {
						ckb.SetSocketOption(RfcommLevel, BthMtuMin, value);
					} catch { }
				}

				mtuMin = value;
			}
		}

		public void SetMaxRetries(int value) {
			lock(crr) {
				if (ckb == null) {
					remotePort = value;
				} else {
					string message = "Cannot change the RemotePort at this time. A connection is in progress.";
					throw new BleException(100, message);
				}
			}
		}

		public void SetTimeout(int value) {
			lock(crr) {
				if (ckb != null) {
					string message = "Cannot change the LocalPort at this time. A connection is in progress.";
					throw new BleException(106, message);
				}

				localPort = value;
			}
		}

		/// <summary>
		/// true sets ipVersion to 1 and false sets it to 0, keeping the two fields in step.
		/// </summary>
		public void SetAcceptAll(bool value) {
			ipVersionRestricted = value;
			ipVersion = ((value)? (int) 1: (int) 0);
		}

		public bool GetNotifyOnChange() {
			return ipVersionRestricted;
		}

		public void SetPriority(int value) {
			// Accepts 0 to 3. Only 1 and 2 mark the version as restricted.
			if (value < 0 || value > 3) throw new Exception("Invalid IPVersion value.");
			ipVersion = value;
			ipVersionRestricted = (value == 1 || value == 2);
		}

		public int GetRssi() {
			return ipVersion;
		}

		public int GetReceiveBufferLength() {
			lock(crr) {
				return ckh.Length;
			}
		}

		/// <summary>
		/// Throws only while connected. An unconnected socket gets the new size, and both ckh and
		/// clh are replaced with new arrays of value bytes, so GetReceiveBufferLength reports the
		/// new length.
		/// </summary>
		public void ApplyReceiveBufferSize(int value) {
			lock(crr) {
				if (ckb != null && ckb.Connected) {
					throw new BleException(0, "Cannot change the RecvBufferSize at this time. A connection is in progress.");
				}

				if (ckb != null) ckb.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, value);
				receiveBufferSize = value;

				ckh = new byte[value];
				clh = new byte[value];
			}
		}

		public void SetQueueDepth(int value) {
			lock(crr) {
				if (ckb != null && ckb.Connected) {
					try {
						// Sizes of 2048 or less are stored without touching the live socket.
						if (value > 2048) ckb.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, value);
					} catch { }
				}

				receiveBufferSize = value;
			}
		}

		public int GetBufferSize() {
			lock(crr) {
				return receiveBufferSize;
			}
		}

		public void SetPayloadLength(int value) {
			lock(crr) {
				if (ckb != null && ckb.Connected) {
					try {
						if (value > 2048) ckb.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, value);
					} catch { }
				}

				sendBufferSize = value;
			}
		}

		public int GetQueueDepth() {
			lock(crr) {
				return sendBufferSize;
			}
		}

		public void SetVerbose(bool value) {
			lock(crr) {
				// The option is applied only when l() returns true; a failure becomes error 202.
				if (l()) {
					try {
						ckb.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.OutOfBandInline
						                    , ((value)? (int) 1: (int) 0));
					}
					catch (Exception ex) {
						string message = "Could not set OutOfBand: " + ex.Message;
						throw new BleException(202, message);
					}
				}
			}
		}

		public bool GetIsDebug() {
			lock(crr) {
				if (l()) {
					return ((int) ckb.GetSocketOption(SocketOptionLevel.Socket
					                                  , SocketOptionName.OutOfBandInline) != 0);
				}
				return false;
			}
		}

		/// <summary>
		/// true with lingerTime 0 gives LingerOption(false, 0), true with lingerTime 5 gives
		/// LingerOption(true, 5), and false gives LingerOption(true, 0).
		/// </summary>
		public void SetDebugMode(bool value) {
			lock(crr) {
				if (ckb != null && ckb.Connected) {
					try {
						LingerOption option = null;
						if (value) {
							if (lingerTime == 0) {
								option = new LingerOption(false, 0);
							}
							else {
								option = new LingerOption(true, lingerTime);
							}
						}
						else {
							option = new LingerOption(true, 0);
						}
						ckb.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, option);
					}
					catch { }
				}

				linger = value;
			}
		}

		public bool GetIsTxPowerSet() {
			lock(crr) {
				return linger;
			}
		}

		/// <summary>
		/// Stores the time and reapplies the current linger flag so a live socket picks it up.
		/// </summary>
		public void SetLatency(int value) {
			lingerTime = value;
			SetDebugMode(linger);
		}

		public int GetLatency() {
			lock(crr) {
				return lingerTime;
			}
		}

		public void SetLogEnabled(bool value) {
			lock(crr) {
				if (ckb != null && ckb.Connected) {
					try {
						// When EmptyBytes.k() holds and a time or interval is set, three uints are
						// packed at offsets 0, 4 and 8: the on flag, the time (7200000 when unset)
						// and the interval (1000 when unset). With time 0 and interval 500 they
						// are 1, 7200000 and 500. Otherwise only the plain KeepAlive flag is set.
						if (EmptyBytes.k() && value && (keepAliveTime > 0 || keepAliveInterval > 0)) {
							byte[] settings = new byte[12];
							BitConverter.GetBytes((uint) ((value)? (int) 1: (int) 0)).CopyTo(settings, 0);
							BitConverter.GetBytes((uint) (keepAliveTime > 0 ? keepAliveTime : 7200000)).CopyTo(settings, 4);
							BitConverter.GetBytes((uint) (keepAliveInterval > 0 ? keepAliveInterval : 1000)).CopyTo(settings, 8);
							ckb.IOControl(IOControlCode.KeepAliveValues, settings, null);
						}
						else {
							ckb.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive
							                    , ((value)? (int) 1: (int) 0));
						}
					}
					catch { }
				}

				keepAlive = value;
			}
		}

		public bool GetIsVerbose() {
			lock(crr) {
				return keepAlive;
			}
		}

		public void SetLogLevel(int value) {
			lock(crr) {
				keepAliveTime = value;
				// Keep-alive stays on if either value is positive or it was already on. For
				// example, SetLogLevel(0) with interval 0 and keepAlive false switches it off.
				SetLogEnabled(value > 0 || keepAliveInterval > 0 || keepAlive);
			}
		}

		public int GetCacheSize() {
			lock(crr) {
				return keepAliveTime;
			}
		}

		public void SetBufferSize(int value) {
			lock(crr) {
				keepAliveInterval = value;
				SetLogEnabled(keepAliveTime > 0 || value > 0 || keepAlive);
			}
		}

		public int GetLogLevel() {
			lock(crr) {
				return keepAliveInterval;
			}
		}

		public void SetCacheEnabled(bool value) {
			lock(crr) {
				if (ckb != null && ckb.Connected) {
					try {
						ckb.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, (int) ((value)? 1: 0));
					}
					catch { }
				}

				tcpDebug = value;
			}
		}

		public bool GetIsReadOnly() {
			lock(crr) {
				return tcpDebug;
			}
		}

		/// <summary>
		/// The socket mode changes only when l() returns true, but cke always records the value.
		/// GetIsScanning returns it while no socket exists.
		/// </summary>
		public void SetSecure(bool value) {
			lock(crr) {
				if (l()) {
					ckb.Blocking = value;
				}

				cke = value;
			}
		}

		public bool GetIsScanning() {
			lock(crr) {
				if (ckb != null) {
					return ckb.Blocking;
				}
				return cke;
			}
		}

		public bool GetUseEncryption() {
			return e();
		}

		/// <summary>
		/// Does nothing unless ckm allows a receive. It clears ckm until the read completes.
		/// </summary>
		public override void Reset() {
			if (!ckm) return;

			int count = A();
			if (count > 0) {
				ckm = false;
				byte[] buffer = ckh;
				int offset = ckl;

				if (clg != null) {
					// When clg reports data through WJ, the bytes are read from clg synchronously
					// into ckh at ckl and recorded. ckl is advanced through Y and receiving is
					// re-armed, with no socket read.
					if (clg.WJ()) {
						int read = clg.nI(buffer, offset, count);
						cka.RecordCommand(1, buffer, offset, read);
						ckl = Y(ckl, read);
						ckm = true;
						ClearSubscription();
						return;
					}
					else {
						// Otherwise the socket read goes into clh from offset 0 over its full
						// length.
						buffer = clh;
						offset = 0;
						count = clh.Length;
					}
				}

				try {
					// ckb is passed as the async state so OnReceiveComplete can drop completions
					// from a socket that has since been replaced.
					ckb.BeginReceive(buffer, offset, count, SocketFlags.None, receiveCallback, ckb);
				}
				catch (Exception ex) {
					RaiseError(new BleException(ex));
					try {
						// After a failed receive start, ckr is set when ckq holds and
						// GetUseEncryption() is true; otherwise SetFlags(false, false) runs.
						if (ckq && GetUseEncryption()) {
							ckr = true;
						}
						else {
							SetFlags(false, false);
						}
					}
					catch { }
				}
			}
		}

		/// <summary>
		/// Null or empty data is ignored. Otherwise the bytes go out with SocketFlags.OutOfBand,
		/// only when l() returns true.
		/// </summary>
		public void SetData(byte[] data) {
			if (data == null || data.Length == 0) return;

			if (l()) {
				try {
					ckb.Send(data, 0, data.Length, SocketFlags.OutOfBand);
				}
				catch (Exception ex) {
					string message = "Error sending TCP urgent data: " + ex.Message;
					throw new BleException(0, message);
				}
			}
		}
		
		public override void SendBytes(byte[] buffer, int offset, int length, int mode, bool blocking) {
			// ckf counts the bytes sent by this call. ckn and cko mark a send in progress and its
			// thread, which Disconnect reads so it does not wait on itself.
			ckf = 0;

			try {
				ckn = true;
				cko = SystemHelper.CurrentThread();
				// A snapshot of the socket; if ckb is replaced or cleared while waiting, the send
				// fails with 1117 instead of writing to a new connection.
				Socket socket = ckb;
				while (length > 0) {
					lock(crr) {
						while (ckp == null && blocking && ckb != null && socket == ckb) {
							if (ckb.Poll(PollTimeout, SelectMode.SelectWrite)) {
								break;
							}
							if (WaitDelay > 0) cka.WaitForTimeout(WaitDelay);
							else cka.WaitRemaining();
						}
						if (ckp != null) {
							throw ckp;
						}
						// A pending error stored in ckp by the receive or connect path is thrown
						// here before any bytes are sent.
						k();
						if (socket != ckb || ckb == null) {
							throw new BleException(1117, "Action impossible while not connected.");
						}
					}

					try {
						int sent = ckb.Send(buffer, offset, length, SocketFlags.None);
						((ComponentBase)cka).RefreshTimeout(sent);
						if (mode != (int) 1) {
							byte[] data;
							// Only the sent part is copied for WriteAt. For a 100-byte buffer at
							// offset 0 with 40 bytes sent, DataUtil.u(buffer, 0, 40) is used.
							if (sent < buffer.Length) data = DataUtil.u(buffer, offset, sent);
							else data = buffer;
							WriteAt(sent, data);
						}

						ckf += sent;
						offset += sent;
						length -= sent;
						lock(crr) {
							clc = BufferUtil.IQ();
							cky += sent;
						}

						// A non-blocking call makes one send attempt and returns with ckf holding
						// the partial count.
						if (!(blocking)) {
							break;
						}
					}
					catch (Exception ex) {
						// Any error other than socket error 10035 disconnects a connected socket,
						// records the failure through SetFailure and is rethrown.
						if (!(ex is SocketException && (BleException.ErrorCodeOf(ex) == 10035))) {
							BleException error = new BleException(ex);
							lock(crr) {
								ckn = false;
								if (ckb != null && ckb.Connected) {
									Disconnect();
									SetFailure(error);
								}
							}
							throw error;
						}
						lock(crr) {
							// For error 10035 a pool worker polls for writability. A non-blocking
							// caller gets error 135 at once, while a blocking caller waits until
							// the worker sets ckd and then clears it before retrying.
							WritePollState state = new WritePollState(ckb, blocking);
							ThreadPool.QueueUserWorkItem(writePollCallback, state);
							if (!(blocking)) {
								vu();
								throw new BleException(135, "Operation would block.");
							}
							while (!(ckd)) {
								try {
									cka.WaitRemaining();
								}
								catch (Exception waitError) {
									// Clearing the flag tells the still-running worker that no
									// caller waits, so it calls CloseSession instead.
									state.blocking = false;
									throw waitError;
								}
							}
							ckd = false;
						}
					}
				}
				ckd = true;
			}
			finally {
				ckn = false;
				cko = null;
			}
		}

		/// <summary>
		/// Clears the previous counters and state g before choosing a socket. A socket preset in
		/// ckc is used once and then cleared.
		/// </summary>
		protected override void BeginConnect() {
			cka.cro = null;
			ckl = ckk = ckj = 0;
			g = 0;
			if (remoteAddress == null) {
				throw new BleException(102, "The RemoteHost address is invalid.");
			}
			if (localAddress == null) localAddress = BluetoothAddress.Default;
			if (ckc != null) {
				ckb = ckc;
				ckc = null;
			} else {
				ckb = SocketInternals.CreateSocket(protocol);
			}
			if (!ckb.Connected) {
				// Unconnected sockets are connected on a pool thread with the socket as state. A
				// socket that is already connected goes straight to CompleteConnect.
				ThreadPool.QueueUserWorkItem(connectCallback, ckb);
			} else {
				CompleteConnect(ckb);
			}
		}

		private void ConnectWorker(object state) {
			lock (crr) {
				// A worker queued for a socket that has since been replaced exits without touching
				// it.
				if (state != ckb) return;
				connectPending = true;
			}

			try {
				if (!ckb.Connected) {
					try {
						// A localPort of zero or less is passed as (uint)-1, that is
						// uint.MaxValue.
						localAddress.port = (uint) (localPort <= 0? (int) -1: localPort);
						SocketInternals.BindSocket(ckb, localAddress, GetPort());
					}
					catch (Exception ex) {
						// Bind and connect failures are stored in ckp rather than thrown.
						// CompleteConnect sees the unconnected socket and reports ckp through t.
						ckp = new BleException(ex, 5001, "Could not bind to LocalPort.");
					}
				}

				if (ckp == null) {
					try {
						// The stored settings are applied again now that ckb exists; each setter
						// skips values it would not apply.
						SetEnabled(authenticate);
						SetAutoReconnect(encrypt);
						SetScanInterval(mtuMax);
						SetScanWindow(mtuMin);
						SetMtu(mtu);
					}
					catch { }

					try {
						// A positive remotePort connects by port with an empty service Guid.
						// Otherwise the port is uint.MaxValue and the service comes from
						// remoteServiceClassId, where a null or malformed Guid string fails as
						// error 700.
						if (remotePort > 0) {
							remoteAddress.port = (uint) remotePort;
							remoteAddress.serviceUuid = Guid.Empty;
						}
						else {
							remoteAddress.port = uint.MaxValue;
							remoteAddress.serviceUuid = new Guid(remoteServiceClassId);
						}
						SocketInternals.ConnectSocket(ckb, remoteAddress);
					}
					catch (Exception ex) {
						ckp = new BleException(ex, 700, "Connection failed: " + ex.Message);
					}
				}
			}
			catch {
				// An exception escaping here returns without CompleteConnect being called.
				return;
			}

			CompleteConnect(ckb);
		}

		protected override void Disconnect() {
			ckm = ckg = false;
			if (ckb != null) {
				// Shutdown runs only for sockets that completed a connect. Between the receive and
				// send shutdowns, it waits for a send in progress while g is neither 0 nor 2,
				// unless called from that sending thread.
				if (!connectPending || ckb.Connected) {
					try {
						ckb.Shutdown(SocketShutdown.Receive);
					}
					catch (Exception ex) {
						RaiseError(new BleException(ex));
					}
					while (ckn && g != (int) 0 && g != (int) 2) {
						if (cko == SystemHelper.CurrentThread()) break;
						cka.WaitRemaining();
					}
					try {
						ckb.Shutdown(SocketShutdown.Send);
					}
					catch (Exception ex) {
						RaiseError(new BleException(ex));
					}
				}

				try {
					// The socket is always closed and cleared, and errors are raised as events
					// rather than thrown.
					ckb.Close();
				}
				catch (Exception ex) {
					RaiseError(new BleException(ex));
				}
				ckb = null;
			}

			ckl = ckk = ckj = 0;
			g = 0;
		}
		
		private void OnReceiveComplete(IAsyncResult result) {
			lock(crr) {
				try {
					// Applies the component's culture names to the callback thread, when
					// DataUtil.hZ returns false for them.
					if (!DataUtil.hZ(cka.GetThreadUICulture())) Thread.CurrentThread.CurrentUICulture = new CultureInfo(cka.GetThreadUICulture());
					if (!DataUtil.hZ(cka.GetThreadCulture())) Thread.CurrentThread.CurrentCulture = new CultureInfo(cka.GetThreadCulture());
				}
				catch { }

				if (result.AsyncState != ckb) {
					return;
				}

				int received = 0;
				try {
					received = ckb.EndReceive(result);
				}
				catch (Exception ex) {
					// With GetIsSecure() true and no send in progress, socket errors 995, 10052,
					// 10053 and 10054 are dropped. For example, 10054 with ckn false leaves ckp
					// unchanged and passes 0 to S.
					if (GetIsSecure() && ex is SocketException) {
						int code;
						int errorCode = BleException.ErrorCodeOf(ex);
						switch (errorCode) {
							case 995:
							case 10052:
							case 10053:
							case 10054: code = errorCode; break;
							default: code = 0; break;
						}
						if (code != 0 && !(ckn)) {
							ex = null;
						}
					}
					if (ex != null) ckp = new BleException(ex);
				}

				// base.S gets the byte count even after a failed EndReceive, in which case it is
				// 0.
				base.S(received);
			}
		}

		private void WaitForWritable(object state) {
			WritePollState pollState = (WritePollState) state;
			object socket = pollState.socket;

			lock(crr) {
				// Polls for one millisecond at a time until writable, leaving as soon as the
				// socket is cleared or replaced. Poll errors are swallowed and the loop retries.
				while (!(ckd)) {
					if (ckb == null || socket != ckb) {
						return;
					}
					try {
						ckd = ckb.Poll(1000, SelectMode.SelectWrite);
						SystemHelper.WaitMonitor(crr, 10);
						if (!pollState.blocking) {
							cka.WaitForTimeout(1);
						}
					}
					catch (Exception) { }
				}

				if (socket != ckb) {
					return;
				}

				// ckd tells the waiting SendBytes that the socket is writable, and PulseAll wakes
				// it.
				ckd = true;

				if (!pollState.blocking) {
					CloseSession();
				}

				SystemHelper.PulseAll(crr);
			}
		}

		private void CompleteConnect(object socket) {
			try {
				lock(crr) {
					connectPending = false;
					if (ckb != null && ckb.Connected) {
						// On success g becomes 1, and sending and receiving are enabled through
						// ckd and ckm before j runs.
						g = 1;
						ckd = ckm = true;
						try {
							j();
						}
						catch (BleException ex) {
							// A failed handshake step, error 303 with a record file that does not
							// exist yet or any other, fails the connection through t and p.
							if (ex.ErrorCode() == 303 && cka.GetRecordToFile().Length > 0 && !(File.Exists(cka.GetRecordToFile()))) {
								try {
									p();
								}
								catch { }
								t(ex);
								return;
							}
							else {
								try {
									p();
								}
								catch { }
								t(ex);
								return;
							}
						}

						// If the socket was replaced during j, the method returns without
						// re-arming or pulsing.
						if (socket != ckb) {
							return;
						}

						ClearSubscription();
					}
					else {
						// The connect failed, so p runs and t reports the error stored by
						// ConnectWorker, which is then cleared.
						p();
						t(ckp);
						ckp = null;
					}

					// Wakes threads waiting on crr for the connect outcome.
					SystemHelper.PulseAll(crr);
				}
			}
			catch { }
		}

		/// <summary>
		/// Carries the socket identity and the caller's blocking mode from SendBytes to
		/// WaitForWritable; SendBytes may clear blocking later.
		/// </summary>
		private sealed class WritePollState {
			public object socket = null;
			public bool blocking = false;

			public WritePollState(object socket, bool blocking) {
				this.socket = socket;
				this.blocking = blocking;
			}
		}
	}
}
