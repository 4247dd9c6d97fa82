/*
 * Wraps one Windows GATT descriptor together with a request handler, its UUID from UuidHelper.Y
 * and an identifier. Reading delegates to the handler's ExecuteAsync, or returns EmptyData.U when
 * there is no handler. Equality compares identifiers ignoring case, and cloning always throws
 * error 702.
 */
using System;
using System.Security;
using System.Threading.Tasks;
using System.Runtime.InteropServices.WindowsRuntime;
using Windows.Devices.Bluetooth;
using Windows.Devices.Bluetooth.GenericAttributeProfile;
namespace nsoftware.IPWorksBLE.Cryptography{
	internal sealed class Descriptor2 : ICloneableBase {
		private IAsyncRequestHandler devClient;
		internal GattDescriptor Descriptor;
		private string uuid;
		internal string Identifier;

		public Descriptor2() : this(null, null, null) {}

		public Descriptor2(IAsyncRequestHandler client, GattDescriptor gd, string handle) {
			this.devClient = client;
			this.Descriptor = gd;
			// GetUuid returns this converted form, while GetUuidUpper gives the Guid text in upper
			// case, or "" when there is no descriptor.
			this.uuid = (gd != null) ? UuidHelper.Y(gd.Uuid) : "";
			this.Identifier = handle;
		}
		public async Task<byte[]> ReadValueAsync() {
			return devClient != null ? await devClient.ExecuteAsync(this) : EmptyData.U;
		}

		public string GetUuid() {
			return uuid;
		}
		public string GetIdentifier() {
			return this.Identifier;
		}
		public string GetUuidUpper() {
			return (Descriptor != null) ? Descriptor.Uuid.ToString().ToUpper() : "";
		}
		public override bool Equals(object obj) {
			if (obj is Descriptor2) {
				return this.Identifier.Equals(((Descriptor2)obj).Identifier, StringComparison.OrdinalIgnoreCase);
			} else {
				return base.Equals(obj);
			}
		}

		public object Clone() {
			throw new NativeException(702,"Clone is not supported by Descriptor.");
		}

	}

}
