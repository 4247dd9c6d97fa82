/*
 * Declares the licensing entry points, the exception type for the client component, and the
 * event-argument classes that carry each client event's data to handlers. CheckLicense runs the
 * license check and, if it throws, shows a dialog and can open the licensing site in a browser.
 * CheckCtrlLicense runs the same check for a given control id and hands the results back through
 * ref parameters. Each event-argument class keeps its data in internal underscore fields that code
 * in this assembly fills, and exposes them through read-only properties. Two of the classes also
 * decode a byte array into a string using their Charset field.
 */
using System;

namespace nsoftware.IPWorksBLE {
	#pragma warning disable CS1591
	using nsoftware.IPWorksBLE.Cryptography; // Imports Runtime Licensing class

	[System.ComponentModel.Browsable(false)]
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	[System.Runtime.InteropServices.ComVisible(false)]
	public class IPWorksBLE {
		public static void CheckLicense(string plat) {
			int errCode = 0;
			string sn = null;
			try {
				// A null plat throws here, inside the try, so a null platform ends up in the
				// dialog path rather than escaping to the caller.
				LicenseHelper.atv = plat.Equals("nugetcore");
				LicenseHelper.T(0, null, ref errCode, ref sn, false);
			}
			catch (Exception) {
				// errCode is passed by ref, so it holds whatever the call set before throwing, and
				// it is mapped to a letter: 0 gives 'A' and 2 gives 'C'.
				char errCodeCh = (char)('A' + errCode);
				string msg = "A valid license must be installed before using this product. Click OK below to visit our site and obtain trial keys. [Code {0}: NodeId: {1}]";
				// The browser is opened only when the user answers OK; Cancel just returns, and
				// the exception is not rethrown either way.
				if ((DialogResult)LicenseHelper.t(String.Format(msg, errCodeCh, NodeIdProvider.G()), "IPWorks BLE 2022 .NET Edition", MBStyle.MBInformationOKCancel) == DialogResult.OK) {
					string url = "http://lic.licensing.example/lic/?prod=ILNHA";
					// The platform parameter is added to the query only when plat is non-empty.
					if ((!String.IsNullOrEmpty(plat)))
						url += "&a=" + plat;

					// If the check threw before setting sn, it is still null, and string
					// concatenation turns it into an empty value.
					url += ("&code=" + errCodeCh + "&bld=9046&nodeid=" + NodeIdProvider.G() + "&sno=" + sn);
					System.Diagnostics.Process.Start(url);
				}
			}
		}
		/// <summary>
		/// The outputs are reset before the check, so a caller never sees stale values. Because
		/// they are ref parameters, nodeId is already set in the caller's variable even if the call
		/// below throws. Exceptions are not caught here and reach the caller.
		/// </summary>
		public static void CheckCtrlLicense(int ctlid, ref int verCode, ref string origEntry, ref string nodeId) {
			verCode = 0;
			origEntry = null;
			nodeId = NodeIdProvider.G();
			LicenseHelper.T(ctlid, null, ref verCode, ref origEntry, false);
		}
	}
	/// <summary>
	/// Provides the usual exception constructors plus an internal one that wraps a BleException.
	/// GetObjectData only delegates to the base class, so no extra state is serialized.
	/// </summary>
	[Serializable]
	public class IPWorksBLEBleclientException : IPWorksBLEException {
		public IPWorksBLEBleclientException() : base() {}
		public IPWorksBLEBleclientException(string msg) : base(msg) {}
		public IPWorksBLEBleclientException(string msg, Exception e) : base(msg, e) {}
		protected IPWorksBLEBleclientException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) {}

		[System.Security.SecurityCritical]
		public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) {
			base.GetObjectData(info, context);
		}

		/// <summary>
		/// Lets assembly code turn a BleException into this public type by passing it to the base
		/// constructor.
		/// </summary>
		internal IPWorksBLEBleclientException(BleException e): base(e) { }
	}
		
	/// <summary>
	/// Carries one received advertisement. The fields are internal so assembly code can fill them,
	/// while handlers get read-only access. Fields that are never set keep their defaults of null,
	/// 0 or false.
	/// </summary>
	public class BleclientAdvertisementEventArgs : EventArgs {
		internal String Charset = null;
		
		public String ServerId { get {
			return _ServerId;
		}}
		internal String _ServerId = null;
			
		public String Name { get {
			return _Name;
		}}
		internal String _Name = null;
			
		public int RSSI { get {
			return _RSSI;
		}}
		internal int _RSSI = 0;
			
		public int TxPower { get {
			return _TxPower;
		}}
		internal int _TxPower = 0;
			
		public String ServiceUuids { get {
			return _ServiceUuids;
		}}
		internal String _ServiceUuids = null;
			
		public String ServicesWithData { get {
			return _ServicesWithData;
		}}
		internal String _ServicesWithData = null;
			
		public String SolicitedServiceUuids { get {
			return _SolicitedServiceUuids;
		}}
		internal String _SolicitedServiceUuids = null;
			
		public int ManufacturerCompanyId { get {
			return _ManufacturerCompanyId;
		}}
		internal int _ManufacturerCompanyId = 0;
			
		public byte[] ManufacturerDataB { get {
			return _ManufacturerDataB;
		}}
		internal byte[] _ManufacturerDataB = null;
		/// <summary>
		/// Decodes ManufacturerDataB with Charset again on every read; the result is not cached.
		/// </summary>
		public String ManufacturerData { get {
				return Utils.ByteArrayToString(ManufacturerDataB, Charset);
			}}
			
		public bool IsConnectable { get {
			return _IsConnectable;
		}}
		internal bool _IsConnectable = false;
			
		public bool IsScanResponse { get {
			return _IsScanResponse;
		}}
		internal bool _IsScanResponse = false;
			
		public BleclientAdvertisementEventArgs() {}
	}
	
	/// <summary>
	/// Reports the outcome of a connection attempt as a status code and description.
	/// </summary>
	public class BleclientConnectedEventArgs : EventArgs {
		internal String Charset = null;
		
		public int StatusCode { get {
			return _StatusCode;
		}}
		internal int _StatusCode = 0;
			
		public String Description { get {
			return _Description;
		}}
		internal String _Description = null;
			
		public BleclientConnectedEventArgs() {}
	}
	
	/// <summary>
	/// Has the same shape as the connected args, but reports why or how a connection ended.
	/// </summary>
	public class BleclientDisconnectedEventArgs : EventArgs {
		internal String Charset = null;
		
		public int StatusCode { get {
			return _StatusCode;
		}}
		internal int _StatusCode = 0;
			
		public String Description { get {
			return _Description;
		}}
		internal String _Description = null;
			
		public BleclientDisconnectedEventArgs() {}
	}
	
	/// <summary>
	/// Describes one discovered GATT item. ServiceId, CharacteristicId and DescriptorId identify
	/// where the item sits, and GattType is passed as a plain int.
	/// </summary>
	public class BleclientDiscoveredEventArgs : EventArgs {
		internal String Charset = null;
		
		public int GattType { get {
			return _GattType;
		}}
		internal int _GattType = 0;
			
		public String ServiceId { get {
			return _ServiceId;
		}}
		internal String _ServiceId = null;
			
		public String CharacteristicId { get {
			return _CharacteristicId;
		}}
		internal String _CharacteristicId = null;
			
		public String DescriptorId { get {
			return _DescriptorId;
		}}
		internal String _DescriptorId = null;
			
		public String Uuid { get {
			return _Uuid;
		}}
		internal String _Uuid = null;
			
		public String Description { get {
			return _Description;
		}}
		internal String _Description = null;
			
		public BleclientDiscoveredEventArgs() {}
	}
	
	/// <summary>
	/// Passes an error code and description to handlers instead of throwing.
	/// </summary>
	public class BleclientErrorEventArgs : EventArgs {
		internal String Charset = null;
		
		public int ErrorCode { get {
			return _ErrorCode;
		}}
		internal int _ErrorCode = 0;
			
		public String Description { get {
			return _Description;
		}}
		internal String _Description = null;
			
		public BleclientErrorEventArgs() {}
	}
	
	/// <summary>
	/// Carries one log line with its numeric level and a LogType string.
	/// </summary>
	public class BleclientLogEventArgs : EventArgs {
		internal String Charset = null;
		
		public int LogLevel { get {
			return _LogLevel;
		}}
		internal int _LogLevel = 0;
			
		public String Message { get {
			return _Message;
		}}
		internal String _Message = null;
			
		public String LogType { get {
			return _LogType;
		}}
		internal String _LogType = null;
			
		public BleclientLogEventArgs() {}
	}
	
	/// <summary>
	/// Reports that the server's name or its set of services changed, with ChangedServices as a
	/// single string.
	/// </summary>
	public class BleclientServerUpdateEventArgs : EventArgs {
		internal String Charset = null;
		
		public String Name { get {
			return _Name;
		}}
		internal String _Name = null;
			
		public String ChangedServices { get {
			return _ChangedServices;
		}}
		internal String _ChangedServices = null;
			
		public BleclientServerUpdateEventArgs() {}
	}

	/// <summary>
	/// Its only field is the ServiceUuids string, which is null unless assembly code sets it.
	/// </summary>
	public class BleclientStartScanEventArgs : EventArgs {
		internal String Charset = null;
		
		public String ServiceUuids { get {
			return _ServiceUuids;
		}}
		internal String _ServiceUuids = null;
			
		public BleclientStartScanEventArgs() {}
	}
	
	/// <summary>
	/// Carries an error code and description alongside the stop notification.
	/// </summary>
	public class BleclientStopScanEventArgs : EventArgs {
		internal String Charset = null;
		
		public int ErrorCode { get {
			return _ErrorCode;
		}}
		internal int _ErrorCode = 0;
			
		public String ErrorDescription { get {
			return _ErrorDescription;
		}}
		internal String _ErrorDescription = null;
			
		public BleclientStopScanEventArgs() {}
	}
	
	/// <summary>
	/// Identifies a characteristic by service id, characteristic id and UUID.
	/// </summary>
	public class BleclientSubscribedEventArgs : EventArgs {
		internal String Charset = null;
		
		public String ServiceId { get {
			return _ServiceId;
		}}
		internal String _ServiceId = null;
			
		public String CharacteristicId { get {
			return _CharacteristicId;
		}}
		internal String _CharacteristicId = null;
			
		public String Uuid { get {
			return _Uuid;
		}}
		internal String _Uuid = null;
			
		public String Description { get {
			return _Description;
		}}
		internal String _Description = null;
			
		public BleclientSubscribedEventArgs() {}
	}
	
	/// <summary>
	/// Has the same fields as the subscribed args, for the reverse operation.
	/// </summary>
	public class BleclientUnsubscribedEventArgs : EventArgs {
		internal String Charset = null;
		
		public String ServiceId { get {
			return _ServiceId;
		}}
		internal String _ServiceId = null;
			
		public String CharacteristicId { get {
			return _CharacteristicId;
		}}
		internal String _CharacteristicId = null;
			
		public String Uuid { get {
			return _Uuid;
		}}
		internal String _Uuid = null;
			
		public String Description { get {
			return _Description;
		}}
		internal String _Description = null;
			
		public BleclientUnsubscribedEventArgs() {}
	}
	
	/// <summary>
	/// Carries a value read or received from a service, characteristic or descriptor, both as raw
	/// bytes and as decoded text.
	/// </summary>
	public class BleclientValueEventArgs : EventArgs {
		internal String Charset = null;
		
		public String ServiceId { get {
			return _ServiceId;
		}}
		internal String _ServiceId = null;
			
		public String CharacteristicId { get {
			return _CharacteristicId;
		}}
		internal String _CharacteristicId = null;
			
		public String DescriptorId { get {
			return _DescriptorId;
		}}
		internal String _DescriptorId = null;
			
		public String Uuid { get {
			return _Uuid;
		}}
		internal String _Uuid = null;
			
		public String Description { get {
			return _Description;
		}}
		internal String _Description = null;
			
		public byte[] ValueB { get {
			return _ValueB;
		}}
		internal byte[] _ValueB = null;
		/// <summary>
		/// Like ManufacturerData, this decodes ValueB with Charset on each access, so the string
		/// form depends on how Charset was set when the args were filled.
		/// </summary>
		public String Value { get {
				return Utils.ByteArrayToString(ValueB, Charset);
			}}
			
		public BleclientValueEventArgs() {}
	}
	
	/// <summary>
	/// Confirms a write, naming the same service, characteristic and descriptor ids used by the
	/// value args, without the value.
	/// </summary>
	public class BleclientWriteResponseEventArgs : EventArgs {
		internal String Charset = null;
		
		public String ServiceId { get {
			return _ServiceId;
		}}
		internal String _ServiceId = null;
			
		public String CharacteristicId { get {
			return _CharacteristicId;
		}}
		internal String _CharacteristicId = null;
			
		public String DescriptorId { get {
			return _DescriptorId;
		}}
		internal String _DescriptorId = null;
			
		public String Uuid { get {
			return _Uuid;
		}}
		internal String _Uuid = null;
			
		public String Description { get {
			return _Description;
		}}
		internal String _Description = null;
			
		public BleclientWriteResponseEventArgs() {}
	}

	#pragma warning restore CS1591
}
