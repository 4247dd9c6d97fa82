/*
 * Wraps one Windows GATT characteristic for a client object and exposes its UUID, identifier,
 * property flags, user description and presentation format. Property bits and the selected format
 * index are computed on first use and then cached. Descriptor requests go to the client once per
 * kind, guarded by the *Loaded flags, which MarkDescriptorsLoaded can set in advance to suppress
 * them. Value reads, notify state and description writes are delegated to the client, and
 * value-change events from the characteristic are forwarded to the client's WriteBuffer.
 */
using System;
using System.Security;
using System.Threading.Tasks;
using System.Runtime.InteropServices.WindowsRuntime;
using Windows.Devices.Bluetooth;
using Windows.Devices.Bluetooth.GenericAttributeProfile;
using Windows.Storage.Streams;
namespace nsoftware.IPWorksBLE.Cryptography{
	internal sealed class Characteristic2 : ICloneableBase {
		/// <summary>
		/// Local single-bit flags stored in props, each set from the matching
		/// GattCharacteristicProperties flag, so combinations add up: Read plus Notify gives 2 | 16
		/// = 18.
		/// </summary>
		private const int BROADCASTABLE = 1;
		private const int READABLE = 2;
		private const int WRITABLE_WITHOUT_RESPONSE = 4;
		private const int WRITABLE = 8;
		private const int NOTIFY = 16;
		private const int INDICATE = 32;
		private const int AUTHENTICATED_SIGNED_WRITES = 64;
		private const int RELIABLE_WRITES = 128;
		private const int WRITABLE_AUXs = 256;

		private IAsyncGattClient devClient;
		internal Windows.Devices.Bluetooth.GenericAttributeProfile.GattCharacteristic Characteristic;
		private string uuid;
		internal string Identifier;
		private int props;
		/// <summary>
		/// Index into Characteristic.PresentationFormats used by the format getters; -1 means no
		/// format is selected.
		/// </summary>
		private int pfIndex;
		internal bool DescriptorsLoaded;
		internal bool ExtendedPropertiesLoaded;
		internal bool UserDescriptionLoaded;
		internal bool PresentationLoaded;
		/// <summary>
		/// hasProps and hasPF record that props or pfIndex has been computed, so later calls keep
		/// the cached value instead of recomputing it.
		/// </summary>
		private bool hasProps;
		private bool hasPF;

		public Characteristic2() : this(null, null, null) {}
		
		public Characteristic2(IAsyncGattClient client, Windows.Devices.Bluetooth.GenericAttributeProfile.GattCharacteristic gc, string handle) {
			DescriptorsLoaded = false;
			ExtendedPropertiesLoaded = false;
			UserDescriptionLoaded = false;
			PresentationLoaded = false;
			hasProps = false;
			hasPF = false;

			this.devClient = client;
			this.Characteristic = gc;
			this.uuid = (gc != null) ? UuidHelper.H(gc.Uuid) : "";
			this.Identifier = handle;
			this.props = 0;
			this.pfIndex = -1;
			if (gc != null) {
				// Subscribed only when a characteristic is given; each notification or indication
				// value then reaches valueChanged.
				gc.ValueChanged += this.valueChanged;
			}
		}
		public async Task<byte[]> ReadValueAsync() {
			// Without a client the read returns EmptyData.U and does not contact the device.
			return devClient != null ? await devClient.ReadValueAsync(this) : EmptyData.U;
		}
		public bool CanNotify() {
			return (this.HasProperty(NOTIFY) || this.HasProperty(INDICATE));

		}
		public string GetUuid() {
			return uuid;
		}
		public string GetIdentifier() {
			return this.Identifier;
		}
		public int GetPropertyFlags() {
			populateProperties();
			return this.props;
		}
		public async Task<bool> IsNotifyEnabledAsync() {
			return devClient != null ? await devClient.IsNotifyingAsync(this) : false;
		}
		/// <summary>
		/// The returned task is not awaited, so this method returns once the request has been
		/// started.
		/// </summary>
		public void SetNotifyEnabled(bool value) {
			if (this.devClient != null) {
				this.devClient.SetNotifyAsync(this, value);
			}
		}
		public string GetUserDescription() {
			populateDescription();
			return Characteristic != null ? Characteristic.UserDescription : "";
		}
		public void SetUserDescription(string value) {
			// HasProperty loads the flags first, so the check sees the characteristic's real
			// properties; without the Writable Auxiliaries bit the call throws error 602 before
			// anything is sent.
			if (!this.HasProperty(WRITABLE_AUXs)) {
				throw new NativeException(602, "A characteristic's user description cannot be changed unless it has the 'Writable Auxiliaries' flag set.");
			}
			populateDescription();
			if (this.devClient != null) {
				this.devClient.SetDescriptorAsync(this, value);
			}
		}
		public string GetUuidUpper() {
			return (Characteristic != null) ? Characteristic.Uuid.ToString().ToUpper() : "";
		}
		public int GetExponent() {
			populatePresentationFormat();
			// pfIndex is -1 unless a format was selected, so the list is indexed only when a
			// format exists; otherwise the exponent is 0.
			return (pfIndex > -1) ? Characteristic.PresentationFormats[pfIndex].Exponent : 0;
		}
		public int GetFormatType() {
			populatePresentationFormat();
			// An unknown format byte and the no-format case both yield 0.
			return (pfIndex > -1) ? getUnityPresentationFormatType(Characteristic.PresentationFormats[pfIndex].FormatType) : 0;
		}
		public int GetFormatCount() {
			populatePresentationFormat();
			return (Characteristic != null) ? Characteristic.PresentationFormats.Count : 0;
		}
		public int GetFormatIndex() {
			populatePresentationFormat();
			return this.pfIndex;
		}
		public void SetFormatIndex(int value) {
			// GetFormatCount runs populatePresentationFormat first, so its one-time default index
			// is set before the caller's value and cannot overwrite it later.
			int count = GetFormatCount();
			// With no formats, -1 is accepted as a no-op; any other value outside 0 to count - 1,
			// such as 3 when there are 3 formats, throws error 202.
			if (count == 0 && value == -1) return;
			if (value < 0 || value >= count) {
				throw new NativeException(202, "Invalid value format index.");
			}
			this.pfIndex = value;
		}
		public string GetUnit() {
			populatePresentationFormat();
			// The selected format's Unit goes through UuidHelper.w and is uppercased; with no
			// format selected the result is "".
			return pfIndex > -1 ? (UuidHelper.w(Characteristic.PresentationFormats[pfIndex].Unit)).ToString().ToUpper() : "";
		}
		private void valueChanged(Windows.Devices.Bluetooth.GenericAttributeProfile.GattCharacteristic pSender, Windows.Devices.Bluetooth.GenericAttributeProfile.GattValueChangedEventArgs pEvent) {
			if (this.devClient != null) {
				this.devClient.WriteBuffer(this, pEvent.CharacteristicValue);
			}
		}
		internal void MarkDescriptorsLoaded() {
			// Marks every descriptor kind as loaded, so the populate methods skip their client
			// requests; property bits and the format index are still computed on demand.
			this.ExtendedPropertiesLoaded = this.UserDescriptionLoaded = this.PresentationLoaded = this.DescriptorsLoaded = true;
		}

		internal bool HasProperty(int index)
		{
			this.populateProperties();
			return this.isPropertySet(index);
		}
		private bool isPropertySet(int index) {
			// Tests that all bits of the mask are set; with the single-bit constants this is a
			// plain flag test, and a mask of 0 always gives true.
			return (this.props & index) == index;
		}

		internal int GetFlags() {
			return this.props;
		}

		internal string GetPropertyNames() {
			// Reads the cached bits without populating them first; each name is appended in bit
			// order with a leading comma, which TrimStart removes from the front. For example,
			// props 18 builds ",R,N" and returns "R,N", and props 0 gives "".
			string propertyNamesString = "";
			if (this.isPropertySet(BROADCASTABLE)) {
				propertyNamesString += "B";
			}
			if (this.isPropertySet(READABLE)) {
				propertyNamesString += ",R";
			}
			if (this.isPropertySet(WRITABLE_WITHOUT_RESPONSE)) {
				propertyNamesString += ",WWR";
			}
			if (this.isPropertySet(WRITABLE)) {
				propertyNamesString += ",W";
			}
			if (this.isPropertySet(NOTIFY)) {
				propertyNamesString += ",N";
			}
			if (this.isPropertySet(INDICATE)) {
				propertyNamesString += ",I";
			}
			if (this.isPropertySet(AUTHENTICATED_SIGNED_WRITES)) {
				propertyNamesString += ",ASR";
			}
			if (this.isPropertySet(RELIABLE_WRITES)) {
				propertyNamesString += ",RW";
			}
			if (this.isPropertySet(WRITABLE_AUXs)) {
				propertyNamesString += ",WA";
			}
			return propertyNamesString.TrimStart(new Char[] {','});
		}

		private void populateProperties() 
		{
			if (this.Characteristic == null || this.devClient == null) {
				return;
			}
			// This request runs before the cache check and is sent once per instance, because the
			// flag is set right after the call is started.
			if (!this.ExtendedPropertiesLoaded) {
				this.devClient.WriteStringAsync(this, "00002900-0000-1000-8000-00805F9B34FB");
				this.ExtendedPropertiesLoaded = true;
			}
			if (this.hasProps) { 
				return;
			}

			GattCharacteristicProperties gcp = this.Characteristic.CharacteristicProperties;
			this.props = 0;

			if ((gcp & GattCharacteristicProperties.Broadcast) == GattCharacteristicProperties.Broadcast) {
				this.props |= BROADCASTABLE;
			}
			if ((gcp & GattCharacteristicProperties.Read) == GattCharacteristicProperties.Read) {
				this.props |= READABLE;
			}
			if ((gcp & GattCharacteristicProperties.WriteWithoutResponse) == GattCharacteristicProperties.WriteWithoutResponse) {
				this.props |= WRITABLE_WITHOUT_RESPONSE;
			}
			if ((gcp & GattCharacteristicProperties.Write) == GattCharacteristicProperties.Write) {
				this.props |= WRITABLE;
			}
			if ((gcp & GattCharacteristicProperties.Notify) == GattCharacteristicProperties.Notify) {
				this.props |= NOTIFY;
			}
			if ((gcp & GattCharacteristicProperties.Indicate) == GattCharacteristicProperties.Indicate) {
				this.props |= INDICATE;
			}
			if ((gcp & GattCharacteristicProperties.AuthenticatedSignedWrites) == GattCharacteristicProperties.AuthenticatedSignedWrites) {
				this.props |= AUTHENTICATED_SIGNED_WRITES;
			}
			if ((gcp & GattCharacteristicProperties.ReliableWrites) == GattCharacteristicProperties.ReliableWrites) {
				this.props |= RELIABLE_WRITES;
			}
			if ((gcp & GattCharacteristicProperties.WritableAuxiliaries) == GattCharacteristicProperties.WritableAuxiliaries) {
				this.props |= WRITABLE_AUXs;
			}
			// Set only after the mapping runs, so an early return for a missing characteristic or
			// client leaves props at 0 and lets a later call try again.
			this.hasProps = true;
		}

		private void populateDescription() {
			if (this.UserDescriptionLoaded || Characteristic == null)
			{
				return;
			}
			// The loaded flag is set only when a client exists, so without one the description is
			// never marked as loaded.
			if (this.devClient != null)
			{
				this.devClient.WriteStringAsync(this, "00002901-0000-1000-8000-00805F9B34FB");
				this.UserDescriptionLoaded = true;
			}
		}

		private void populatePresentationFormat() 
		{
			if (this.Characteristic == null || this.devClient == null) {
				return;
			}
			// Both descriptor UUIDs are handed to the client in this order, once per instance.
			if (!this.PresentationLoaded) {
				this.devClient.WriteStringAsync(this, "00002905-0000-1000-8000-00805F9B34FB");
				this.devClient.WriteStringAsync(this, "00002904-0000-1000-8000-00805F9B34FB");
				this.PresentationLoaded = true;
			}
			if (this.hasPF) {
				return;
			}

			// Defaults to the first format when any exist, or to -1 otherwise; this runs once
			// because hasPF is set right after.
			this.pfIndex = Characteristic.PresentationFormats.Count > 0 ? 0 : -1;
			
			this.hasPF = true;
		}

		/// <summary>
		/// Maps the WinRT presentation format byte onto the numbers 1 to 27 in the order listed;
		/// any other byte gives 0.
		/// </summary>
		private static int getUnityPresentationFormatType(Byte formatType) {
			if (formatType == GattPresentationFormatTypes.Boolean) {
				return 1;
			} else if (formatType == GattPresentationFormatTypes.Bit2) {
				return 2;
			} else if (formatType == GattPresentationFormatTypes.Nibble) {
				return 3;
			} else if (formatType == GattPresentationFormatTypes.UInt8) {
				return 4;
			} else if (formatType == GattPresentationFormatTypes.UInt12) {
				return 5;
			} else if (formatType == GattPresentationFormatTypes.UInt16) {
				return 6;
			} else if (formatType == GattPresentationFormatTypes.UInt24) {
				return 7;
			} else if (formatType == GattPresentationFormatTypes.UInt32) {
				return 8;
			} else if (formatType == GattPresentationFormatTypes.UInt48) {
				return 9;
			} else if (formatType == GattPresentationFormatTypes.UInt64) {
				return 10;
			} else if (formatType == GattPresentationFormatTypes.UInt128) {
				return 11;
			} else if (formatType == GattPresentationFormatTypes.SInt8) {
				return 12;
			} else if (formatType == GattPresentationFormatTypes.SInt12) {
				return 13;
			} else if (formatType == GattPresentationFormatTypes.SInt16) {
				return 14;
			} else if (formatType == GattPresentationFormatTypes.SInt24) {
				return 15;
			} else if (formatType == GattPresentationFormatTypes.SInt32) {
				return 16;
			} else if (formatType == GattPresentationFormatTypes.SInt48) {
				return 17;
			} else if (formatType == GattPresentationFormatTypes.SInt64) {
				return 18;
			} else if (formatType == GattPresentationFormatTypes.SInt128) {
				return 19;
			} else if (formatType == GattPresentationFormatTypes.Float32) {
				return 20;
			} else if (formatType == GattPresentationFormatTypes.Float64) {
				return 21;
			} else if (formatType == GattPresentationFormatTypes.SFloat) {
				return 22;
			} else if (formatType == GattPresentationFormatTypes.Float) {
				return 23;
			} else if (formatType == GattPresentationFormatTypes.DUInt16) {
				return 24;
			} else if (formatType == GattPresentationFormatTypes.Utf8) {
				return 25;
			} else if (formatType == GattPresentationFormatTypes.Utf16) {
				return 26;
			} else if (formatType == GattPresentationFormatTypes.Struct) {
				return 27;
			}
			return 0;
		}

		public override bool Equals(object obj) {
			if (obj is Characteristic2) {
				// Equality is by Identifier ignoring case, so "ab" equals "AB"; objects of other
				// types fall back to base.Equals.
				return this.Identifier.Equals(((Characteristic2)obj).Identifier, StringComparison.OrdinalIgnoreCase);
			} else {
				return base.Equals(obj);
			}
		}

		public object Clone() {
			throw new NativeException(702,"Clone is not supported by Characteristic.");
		}

	}

}
