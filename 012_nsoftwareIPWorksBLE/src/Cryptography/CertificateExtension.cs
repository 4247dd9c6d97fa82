/*
 * Holds one certificate extension as an OID string, its value bytes and a critical flag.
 * Certificate keeps a list of these, finds entries by comparing GetOid, and edits values in place
 * through SetValue.
 */
using System;

namespace nsoftware.IPWorksBLE.Cryptography{
	sealed class CertificateExtension : CloneableBase {
		String oid = "";
		byte[] value = new byte[0];
		bool critical = false;

		public CertificateExtension() {
		}

		public CertificateExtension(String oid, byte[] value, bool critical) {
			this.oid = oid;
			this.value = value;
			this.critical = critical;
		}

		public String GetOid() {
			return oid;
		}

		public byte[] GetValue() {
			return value;
		}

		public bool IsCritical() {
			return critical;
		}

		public void SetValue(byte[] data) {
			value = DataUtil.N(data);
		}

		public void SetCritical(bool isCritical) {
			critical = isCritical;
		}

		public void SetOid(String newOid) {
			oid = newOid;
		}

		public override Object Clone() {
			return MemberwiseClone();
		}
	}
}
