using System;
using System.Security;
using System.Collections.Generic;
using Windows.Devices.Bluetooth;
using Windows.Devices.Bluetooth.GenericAttributeProfile;
namespace nsoftware.IPWorksBLE.Cryptography{
	/// <summary>
	/// Wraps one GATT service. It holds the identifier lists of its characteristics, included
	/// services and parent services, which are filled elsewhere.
	/// </summary>
	internal sealed class Service2 : ICloneableBase {
		internal GattDeviceService Service;
		internal string Identifier;
		private string uuid;
		internal List<string> Characteristics;
		internal List<string> IncludedServices;
		internal List<string> ParentServices;

		public Service2() : this(null, null) {}

		public Service2(GattDeviceService service, string h) {
			this.Identifier = h;
			this.Service = service;
			// A null service gives an empty uuid, so a default instance can still be queried.
			this.uuid = (service != null) ? UuidHelper.S(service.Uuid) : "";
			Characteristics = new List<string>();
			IncludedServices = new List<string>();
			ParentServices = new List<string>();
		}
		
		public string GetUuid() {
			return this.uuid;
		}
		public string GetIdentifier() {
			return this.Identifier;
		}
		/// <summary>
		/// Each list is joined with commas in insertion order. An empty list gives "".
		/// </summary>
		public string GetIncludedServiceUuids() {
			return string.Join(",", IncludedServices);
		}
		public string GetParentServiceUuids() {
			return string.Join(",", ParentServices);
		}
		public string GetCharacteristicUuids() {
			return string.Join(",", Characteristics);
		}
		public string GetUuidUpper() {
			return (this.Service != null) ? this.Service.Uuid.ToString().ToUpper() : "";
		}

		/// <summary>
		/// Services are equal when their identifiers match, ignoring case. A null Identifier on
		/// this instance throws.
		/// </summary>
		public override bool Equals(object obj) {
			if (obj is Service2) {
				return this.Identifier.Equals(((Service2)obj).Identifier, StringComparison.OrdinalIgnoreCase);
			} else {
				return base.Equals(obj);
			}
		}

		/// <summary>
		/// Cloning always throws.
		/// </summary>
		public object Clone() {
			throw new NativeException(702,"Clone is not supported by Service.");
		}        
	}
}
