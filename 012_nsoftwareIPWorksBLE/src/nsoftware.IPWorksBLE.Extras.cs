/*
 * Supplies the license for Bleclient. At run time it uses a saved license key if one exists;
 * otherwise it asks LicenseHelper for a key and saves it in the context.
 */
using System;
using System.ComponentModel;
using System.Text;

using nsoftware.IPWorksBLE.Cryptography;

namespace nsoftware.IPWorksBLE {
  internal sealed class BleclientExtraValues : LicenseProvider {
    public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
      global::nsoftware.IPWorksBLE.Cryptography.BleLicense lic = null;
      if (context == null) return null;
      if (context.UsageMode == LicenseUsageMode.Runtime) {
        string key = null;
        try {
          key = context.GetSavedLicenseKey(type, null);
        } catch (global::System.Security.SecurityException) {
          // no-op
        }
        if (key != null) {
          // The key becomes bytes in the platform default encoding after a NUL character is
          // appended. The instance must be a Bleclient, or the cast throws.
          lic = new global::nsoftware.IPWorksBLE.Cryptography.BleLicense(System.Text.Encoding.Default.GetBytes(key + "\0"));
          Bleclient p = (Bleclient)instance;
          p.RuntimeLicense = key;
        }
        if (lic != null) return lic;
      }
      if (lic == null) {
        string licenseKey = null;
        int res = 0;
        try {
          licenseKey = global::nsoftware.IPWorksBLE.Cryptography.LicenseHelper.S(40, type, ref res);
        } catch (global::System.Exception) {
          // no-op
        }
        if (licenseKey != null) context.SetSavedLicenseKey(type, licenseKey);
      }
      // Reached when no saved key was used; returns a license built with null.
      return new global::nsoftware.IPWorksBLE.Cryptography.BleLicense(null);
    }
  }
}
