/*
 * Wraps one X.509 certificate held in one of several store back-ends. The parameterless
 * constructor makes a blank certificate that can be edited. The loading constructors apply config
 * lines, then record the store type, data, password and subject in fields. Next, CreateStore picks
 * and opens a CertificateStore subclass from those fields, and the certificate data is found in it
 * by thumbprint or by subject. Getters read from certData, or from the store, and fall back to
 * empty defaults when either is null. Extensions are loaded lazily into one shared list that the
 * extension getters and setters all read and edit, and edits are allowed only while isNew is true.
 */
using System;
using System.Collections;

namespace nsoftware.IPWorksBLE.Cryptography{
  sealed class Certificate : CloneableBase, IDescriptiveProperties, IDisposable {

#region DescriptivePropertiesAccessors
    /// <summary>
    /// The comma split yields exactly four names: StoreType, Store, StorePassword and Subject.
    /// </summary>
    string[] IDescriptiveProperties.GetDescriptiveProps() {
      return ("StoreType,Store,StorePassword,Subject").Split(new char[] {','});
    }

    bool IDescriptiveProperties.GetShouldSerialize() {
      return true;
    }
#endregion

    /// <summary>
    /// Resets and disposes the store, then clears the field, so store-based getters such as
    /// HasPrivateKey, GetKeyAlgorithm and GetHandle fall back to their null-store results
    /// afterwards. A second call does nothing because store is already null.
    /// </summary>
    public void Dispose()
    {
      if (store != null){
        store.Reset();
        store.Dispose();
        store = null;
      }
    }

    /// <summary>
    /// Cache for GetCertificateData, which fills it on demand when it holds no bytes.
    /// </summary>
    byte[] encodedData = Constants.h;
    byte[] storeData = DataUtil.hm("MY");
    String originalPassword = "";
    String loadedSubject = "";
    String storePassword = "";
    String subject = "";
    /// <summary>
    /// -1 marks the value as not yet computed; GetKeyAlgorithm stores its first result here.
    /// </summary>
    int keyAlgorithm = -1;
    int storeType = 0;
    CertificateData certData = null;
    ObjectList extensions = null;
    CertificateStore store = null;
    CertificateLoader loader = null;
    /// <summary>
    /// Every extension and key-usage setter throws 0xca unless this is true.
    /// </summary>
    bool isNew = false;
    bool loaded = false;
    int dnFormat = 0;
    bool useInternalApi = !EmptyBytes.f;
    bool persistPfxKey = true;
    bool loadAnyPfxKey = false;
    String thumbprint = "";
    String configText = "";
    /// <summary>
    /// When true, LoadCertificate also builds a separate CertificateLoader for store types other
    /// than 0 and 1.
    /// </summary>
    bool initMyCertStore = true;

    /// <summary>
    /// Blank certificate for building: isNew allows the setters, and the empty CertificateData
    /// gives LoadExtensions a list to start from.
    /// </summary>
    public Certificate() {
      isNew = true;
      certData = new CertificateData();
    }

    /// <summary>
    /// Wraps existing data with no store, so the store-based getters return their defaults.
    /// </summary>
    public Certificate(CertificateData data) {
      certData = data;
      isNew = false;
    }

    public Certificate(int type, byte[] data, String password, String subjectName, byte[] encoded) : this(type, data, password, subjectName, encoded, "") {
    }

    /// <summary>
    /// Chains to the parameterless constructor, which sets isNew, then clears it. For type 99 a
    /// probe load finds the real store type, and any exception leaves type 99 unchanged. Config
    /// must be applied before loading, because the load reads thumbprint, persistPfxKey,
    /// loadAnyPfxKey and initMyCertStore.
    /// </summary>
    public Certificate(int type, byte[] data, String password, String subjectName, byte[] encoded, String config) : this() {
      isNew = false;
      if (type == 99/*CAPICOM*/) {
        try {
          CertificateLoader probe = new CertificateLoader();
          probe.J(data, true, password);
          type = probe.Y();
          // Forcing useInternalApi here changes the branch CreateStore takes through
          // IsInternalApi.
          if(probe.l() && (probe.UH().x() || probe.UH().f())) {
            useInternalApi = true;
          }
        }
        catch (Exception) {
        }
      }
      // reload is false because the load happens once, on the next line.
      ApplyConfig(config, false);
      LoadCertificate(type, data, password, subjectName, encoded);
    }

    public Certificate(int type, byte[] data, String password, String subjectName) : this(type, data, password, subjectName, Constants.h) {
    }

    public Certificate(int type, String data, String password, String subjectName) : this(type, DataUtil.ho(data), password, subjectName, Constants.h) {
    }

    public Certificate(byte[] data) : this(9/*MEMORY*/, data, "", "*", Constants.h) {
    }

    /// <summary>
    /// Reads config as newline-separated settings and assigns the matching field for each one.
    /// configText is recorded before the DataUtil.hZ early return.
    /// </summary>
    void ApplyConfig(String config, bool reload) {
      configText = config;
      if (DataUtil.hZ(config)) return;
      String[] lines = DataUtil.Y(config, "\n", true, false);
      for (int i = 0; i < lines.Length; i++) {
        String line = lines[i];
        // Drops a trailing carriage return so that CRLF-separated text matches the names in the
        // same way as LF-separated text.
        if(line.EndsWith("\r", StringComparison.Ordinal)) line = DataUtil.vv(line, 0, line.Length -1);
        ConfigLine setting = new ConfigLine(line);
        if (setting.u("PersistPFXKey")) {
          persistPfxKey = setting.d();
        }
        else if (setting.u("UseInternalSecurityAPI")) {
          useInternalApi = setting.d();
        }
        else if (setting.u("DNFormat")) {
          dnFormat = setting.x();
        }
        else if (setting.u("InitMyCertStore")) {
          initMyCertStore = setting.d();
        }
        else if (setting.u("Thumbprint")) {
          thumbprint = setting.j();
        }
        else if (setting.u("LoadAnyPFXKey")) {
          loadAnyPfxKey = setting.d();
        }
        else {
          // An unknown name aborts the loop, but settings from earlier lines in the same text have
          // already taken effect.
          throw new BleException(0xca, "Unknown config property name \"" + setting.l() + "\".");
       }
     }
     // Reloading from the stored fields makes the new settings affect store selection and lookup.
     if (reload) LoadCertificate(storeType, storeData, storePassword, subject, encodedData);
    }

    /// <summary>
    /// The fields must be assigned before CreateStore, because CreateStore reads storeType,
    /// storeData and storePassword from the fields rather than from the arguments.
    /// </summary>
    void LoadCertificate(int type, byte[] data, String password, String subjectName, byte[] encoded) {
      storeType = type;
      storeData = DataUtil.N(data);
      storePassword = password;
      subject = subjectName;
      encodedData = DataUtil.N(encoded);
      originalPassword = password;

      CreateStore();
      // A non-empty Thumbprint setting takes precedence over the subject name and the encoded
      // bytes.
      if (thumbprint != null && thumbprint.Length > 0) {
        certData = store.FindByThumbprint(thumbprint);
      }
      else {
        certData = store.FindBySubjectKey(subjectName, encoded);
      }
      // Only store types 0 and 1 are checked here. Other types continue even when the found data
      // fails the certData.Y() test.
      if (!EmptyBytes.k() && (type == 0/* MY */ || type == 1 /* CA */) && DataUtil.hZ(certData.Y()))
        throw new BleException(0x110, "Cannot find specified certificate.");

      // The loader kept here is returned as-is by ExportCertificate, and GetChain walks its
      // entries instead of asking the store.
      if (initMyCertStore && type != 0/* MY */ && type != 1/* CA */) {
        loader = new CertificateLoader();
        loader.J(data, CertUtil.XR(type), password);
        loader.k(subjectName);
        if(loadAnyPfxKey) loader.UB();
      }

      loadedSubject = subjectName;
      loaded = true;
    }

    /// <summary>
    /// The branch order matters. Types 11 and 12 take the first branch even though they are at
    /// least 6. For example, when the second branch does not apply, type 12 gives a PkcsStore, type
    /// 7 a RemoteStore, type 2 a FileStore, and types 4, 5 or a negative value throw 0x10f.
    /// </summary>
    void CreateStore() {
      if (storeType == 11/* CERTIFICATEBLOB */ || storeType == 12/* CERTIFICATEBASE64 */)
        store = new PkcsStore();
      else if (!IsInternalApi() && EmptyBytes.k()) {
        store = new CertificateStore2();
        ((CertificateStore2)store).SetExportable(persistPfxKey);
        if (EmptyBytes.crk) {
          if (storeType == 3 || storeType == 2) //STORETYPE_PFXFILE, STORETYPE_PFXBLOB
          {
            FileStore pfxStore = new FileStore(loadAnyPfxKey);
            pfxStore.Open(storeType, storeData, storePassword);
          }
        }
      }
      else if (storeType == 0/* MY */ || storeType == 1/* CA */)
        store = new JavaStore();
      else if (storeType >= 6)
          store = new RemoteStore();
      else if (storeType == 3 || storeType == 2) //STORETYPE_PFXFILE,STORETYPE_PFXBLOB
        store = new FileStore(loadAnyPfxKey);
      else
        throw new BleException(0x10f, "Store type not supported.");
      // Each branch that does not throw assigns store, so Open runs on the chosen back-end with
      // the recorded type, data and password.
      store.Open(storeType, storeData, storePassword);
    }

    public CertificateStore GetStore() {
      return store;
    }

    /// <summary>
    /// Callers get an empty table rather than null when there is no store.
    /// </summary>
    public Hashtable GetStoreAttributes() {
        return store == null ? new Hashtable() : store.vh();
    }

    public bool IsNew2() {
      return isNew;
    }

    public void SetIsNew(bool value) {
      isNew = value;
    }

    public byte[] GetStoreData() {
      return storeData;
    }

    public String GetStorePassword() {
      return storePassword;
    }

    public int GetStoreType() {
      return storeType;
    }

    /// <summary>
    /// Returns the cached loader when there is one. Otherwise it tries a PFX export from a
    /// CertificateStore2, then from a JavaStore, ignoring exceptions from each. If neither export
    /// succeeds it throws 0x120.
    /// </summary>
    public CertificateLoader ExportCertificate() {
      if (loader == null) {
        loader = new CertificateLoader();
        if (store is CertificateStore2) {
          CertificateStore2 nativeStore = (CertificateStore2) store;
          try {
            byte[] pfx = nativeStore.ExportPfx(storePassword);
            loader.J(pfx, false, storePassword);
            loader.k(subject);
            return loader;
          }
          catch (Exception) {
          }
        }
        if (store is JavaStore) {
          JavaStore javaStore = (JavaStore) store;
          try {
            byte[] exported = javaStore.ExportPfx(storePassword);
            loader.J(exported, false, storePassword);
            loader.k(subject);
            return loader;
          }
          catch (Exception) {
          }
        }
        // Clearing the field stops a half-built loader from being cached, so the next call tries
        // the export again.
        loader = null;
        throw new BleException(0x120, "Cannot export certificate.");
      }
      else {
        return loader;
      }
    }

    /// <summary>
    /// A CertificateStore2, or the absence of a loader, sends the call to the store's chain, and
    /// extraChain is then ignored. Otherwise the loader's entries and extraChain's entries are
    /// gathered into one text that CertUtil.D turns into Certificate objects. Any exception is
    /// rethrown as 0x112.
    /// </summary>
    public Certificate[] GetChain(String extraChain) {
      if (store is CertificateStore2) {
        return GetChainFromStore();
      }
      else if (loader == null) {
        return GetChainFromStore();
      }
      else {
        try {
          String pem = "";
          ObjectList chain = new ObjectList();
          ObjectList entries = loader.UE();
          for (int i = 0; i < entries.Count; i++) {
            // Each entry's encoding is labelled "CERTIFICATE" and appended to the single
            // accumulating string.
            pem += DataUtil.hf(DataUtil.H(((ChainEntry) entries[i]).F.P.H(), "CERTIFICATE"));
          }
          if (!DataUtil.hZ(extraChain)) {
            CertificateLoader extra = new CertificateLoader();
            extra.l(extraChain);
            ObjectList extraEntries = extra.UE();
            for (int i = 0; i < extraEntries.Count; i++) {
              pem += DataUtil.hf(DataUtil.H(((ChainEntry) extraEntries[i]).F.P.H(), "CERTIFICATE"));
            }
          }
          CertUtil.D(this, pem, chain);
          return (Certificate[]) chain.ToArray(typeof(Certificate));
        }
        catch (Exception ex) {
          throw new BleException(0x112, "Unable to retrieve certificate chain: " + BleException.MessageOf(ex));
        }
      }
    }


    /// <summary>
    /// Returns null, not an empty array, when there is no store.
    /// </summary>
    public Certificate[] GetChainFromStore() {
      if (store == null) {
        return null;
      }
      else {
        try {
          return store.GetChain(certData.H());
        }
        catch (Exception e) {
          throw new BleException(0x112, "Unable to retrieve certificate chain: " + BleException.MessageOf(e));
        }
      }
    }

    /// <summary>
    /// Fills encodedData on first use. For types 13 and 10 the raw bytes are kept as they are; any
    /// other type labels them "CERTIFICATE". Empty raw bytes leave the cache unfilled, so the next
    /// call tries again.
    /// </summary>
    public byte[] GetCertificateData() {
    if (encodedData == null || encodedData.Length == 0)
    {
        byte[] raw = GetRawCertificate();
        if (storeType == 13/*CERTIFICATEPEMBLOB*/ || storeType == 10 /*BUFFER_PEM*/)
          encodedData = raw;
        else if (raw.Length != 0)
          encodedData = DataUtil.H(raw, "CERTIFICATE");
    }
    return encodedData;
    }

    public byte[] GetRawCertificate() {
      if (certData == null) {
        return Constants.h;
      }
      else return certData.i();
    }

    public String GetSubjectAlternativeName() {
      byte[] value = GetExtension("2.5.29.17");
      if (value != null && value.Length != 0){
        return CertUtil.QJ(value);
      }
      else return "";
    }

    public void SetSubjectAlternativeName(String names) {
      ExtensionEncoder encoder = CertUtil.QC(names);
      SetExtension("2.5.29.17", encoder.H());
    }

    /// <summary>
    /// Loads the extensions if needed, then searches them in order, and the first OID match wins.
    /// Without a match the result is Constants.h. oid must not be null because Equals is called on
    /// it.
    /// </summary>
    public byte[] GetExtension(String oid) {
      byte[] result = Constants.h;
      if (extensions == null) {
        LoadExtensions();
      }
      if (extensions != null) {
        for(int i = 0; i < extensions.Count; i++) {
          CertificateExtension ext = (CertificateExtension) extensions[i];
          if(oid.Equals(ext.GetOid())) {
            result = ext.GetValue();
            break;
          }
        }
      }
      return result;
    }
    /// <summary>
    /// Replaces the value of the first extension with this OID, or appends a new extension that is
    /// not critical. When no list can be loaded (certData is null), nothing is stored.
    /// </summary>
    public void SetExtension(String oid, byte[] value) {
      if (!isNew) {
        throw new BleException(0xca /*E_INVALID_OPERATION*/, "This property may not be set when a certificate is loaded.");
      }
      if (extensions == null) {
        LoadExtensions();
      }
      if (extensions != null) {
        for(int i = 0; i < extensions.Count; i++) {
          CertificateExtension ext = (CertificateExtension) extensions[i];
          if(oid.Equals(ext.GetOid())) {
            ext.SetValue(value);
            return;
          }
        }
        extensions.Add(new CertificateExtension(oid, DataUtil.N(value), false));
      }
    }

    /// <summary>
    /// The list is fetched from certData only once. Later calls return the same live list that the
    /// setters edit.
    /// </summary>
    public ObjectList LoadExtensions() {
      if(extensions == null && certData != null) {
        extensions = certData.A();
      }
      return extensions;
    }

    /// <summary>
    /// Walks the DER value: each DistributionPoint child tagged 160 (context [0],
    /// distributionPoint), whose first child is also tagged 160 (fullName), contributes one string
    /// per name inside it. For example, the structure [0]{[0]{name}} yields one entry. Reasons,
    /// crlIssuer and other name forms are skipped.
    /// </summary>
    public ObjectList GetCrlDistributionPoints() {
      ObjectList points = new ObjectList();
      byte[] value = GetExtension("2.5.29.31");
      if(value.Length == 0) return points;
      BerBuffer buffer = new BerBuffer(value);
      buffer.ParseAll();
      for(int i = 0; i < buffer.GetChildCount(); i++) {
        BerBuffer distribution = buffer.GetChild(i);
        for(int j = 0; j < distribution.GetChildCount(); j++)
        {
          BerBuffer point = distribution.GetChild(j);
          if(point.GetTag() == 160) {
            BerBuffer name = point.GetChild(0);
            if(name.GetTag() == 160) {
              BerBuffer fullNames = name;
              for(int k = 0; k < fullNames.GetChildCount(); k++)
              {
                points.Add(DataUtil.hx(fullNames.GetChild(k).ReadBytesAt(0)));
              }
            }
          }
        }
      }
      return points;
    }

    /// <summary>
    /// The result alternates an access-method OID string and its AccessDescription, so entry 2k is
    /// a method, entry 2k+1 is its description, and Count is twice the number of entries.
    /// </summary>
    public ObjectList GetAuthorityInfoAccess() {
      ObjectList result = new ObjectList();
      byte[] value = GetExtension("1.3.6.1.5.5.7.1.1");
      if (value != null && value.Length != 0) {
        BerBuffer buffer = new BerBuffer(value);
        buffer.ParseAll();
        for(int i = 0; i < buffer.GetChildCount(); i++)
        {
          BerBuffer entry = buffer.GetChild(i);
          String method = entry.GetChild(0).ReadOidString();
          AccessDescription description = new AccessDescription();
          description.N(entry.GetChild(1).Data);
          result.Add(method);
          result.Add(description);
        }
      }
      return result;
    }
    public String GetExtendedKeyUsage() {
      byte[] value = GetExtension("2.5.29.37");
      return CertUtil.WI(value);
    }

    public void SetExtendedKeyUsage(String usages) {
      if (!isNew) {
        throw new BleException(0xca /*E_INVALID_OPERATION*/, "This property may not be set when a certificate is loaded.");
      }
      SetExtension("2.5.29.37", CertUtil.Wm(usages));
    }

    public String GetSerialNumber() {
      if (certData == null) {
        return "";
      }
      else return certData.c();
    }

    public String GetNotBefore() {
      if (certData == null) {
        return "";
      }
      else return certData.b();
    }

    public String GetNotAfter() {
      if (certData == null) {
        return "";
      }
      else return certData.k();
    }
    public int CompareValidity(String date) {
      DateTime when = DateTimeValue.ParseDate(DateTimeValue.FormatDateString("dd-MMM-yyyy HH:mm:ss"));
      if (!DataUtil.hZ(date)) {
        when = DateTimeValue.ParseDate(date);
      }
      DateTime notBefore = DateTimeValue.ParseDate(GetNotBefore());
      DateTime notAfter = DateTimeValue.ParseDate(GetNotAfter());
      if (when.CompareTo(notBefore) < 0) {
        return -1;
      }
      else if (when.CompareTo(notAfter) > 0) {
        return 1;
      }
      else {
        return 0;
      }
    }

    /// <summary>
    /// Without certData this returns the subject name given at load. dnFormat 1 selects
    /// certData.q(); any other value selects certData.p().
    /// </summary>
    public String GetSubjectName() {
      if (certData == null) {
        return subject;
      }
      else if(dnFormat == 1) {
        return certData.q();
      }
      else return certData.p();
    }

    public String GetIssuerName() {
      if (certData == null) {
        return "";
      }
      else if(dnFormat == 1) {
        return certData.r();
      }
      else return certData.l();
    }

    /// <summary>
    /// When a store exists, certData must not be null, because its H() value is the lookup key.
    /// </summary>
    public bool HasPrivateKey() {
      if (store == null) {
        return false;
      }
      else return store.HasPrivateKey(certData.H());
    }

    public String GetPrivateKey() {
      if (store == null) {
        return "";
      }
      else return store.GetPublicKeyPem(subject, encodedData);
    }

    /// <summary>
    /// The first call with a store asks store.GetStoreStatus. Only if that returns -1 does it map
    /// the public key algorithm name: empty to 0, "RSA_RSA" to 1, "X957_DSA" to 2, "IdEcPublicKey"
    /// to 3, "EdDSA" to 4 and anything else to 255. The result is cached; the no-store result of 0
    /// is not cached.
    /// </summary>
    public int GetKeyAlgorithm() {
      if (store == null) {
        return 0;//PUBLIC_KEY_ALGORITHM_OTHER
      }
      else {
        if (keyAlgorithm == -1) {
          keyAlgorithm = store.GetStoreStatus();
          if (keyAlgorithm == -1) {
            String algorithm = GetPublicKeyAlgorithm();
            if (algorithm == null || algorithm.Length == 0) {
                keyAlgorithm = 0; //PUBLIC_KEY_ALGORITHM_OTHER
            }
            else if (algorithm.Equals("RSA_RSA")) {
              keyAlgorithm = 1; //PUBLIC_KEY_ALGORITHM_RSA
            }
            else if (algorithm.Equals("X957_DSA")) {
              keyAlgorithm = 2; //PUBLIC_KEY_ALGORITHM_DSA
            }
            else if (algorithm.Equals("IdEcPublicKey")) {
              keyAlgorithm = 3;
            }
            else if (algorithm.Equals("EdDSA")) {
              keyAlgorithm = 4;
            }
            else {
              keyAlgorithm = 255; //PUBLIC_KEY_ALGORITHM_OTHER
            }
          }
        }
        return keyAlgorithm;
      }
    }

    public String GetPublicKeyAlgorithm() {
      if (certData == null) {
        return "";
      }
      else return certData.Y();
    }

    public String GetSignatureAlgorithm() {
      if (certData == null) {
        return "";
      }
      else return certData.G();
    }

    public String GetKeyIdentifier() {
      if (certData == null) {
        return "";
      }
      else return certData.w();
    }
    public String GetIssuerKeyId() {
      return certData.u();
    }

    public String GetIssuerHash() {
      return certData.j();
    }

    /// <summary>
    /// Converts usage names to bits with CertUtil.WK and passes them to SetKeyUsageBits.
    /// </summary>
    public void SetKeyUsageString(String usage) {
      if (!isNew) {
        throw new BleException(0xca /*E_INVALID_OPERATION*/, "This property may not be set when a certificate is loaded.");
      }
      SetKeyUsageBits(CertUtil.WK(usage));
    }

    public void SetKeyUsageBits(int bits) {
      if (!isNew) {
        throw new BleException(0xca /*E_INVALID_OPERATION*/, "This property may not be set when a certificate is loaded.");
      }
      if (bits > 0) {
        KeyUsageExtension usage = new KeyUsageExtension();
        usage.bds = DataUtil.w(bits, 2);
        SetExtension("2.5.29.15", usage.H());
      }
      else {
        if (extensions == null) {
          LoadExtensions();
        }
        if (extensions != null) {
          for(int i = 0; i < extensions.Count; i++) {
            CertificateExtension ext = (CertificateExtension) extensions[i];
            if("2.5.29.15".Equals(ext.GetOid())) {
              extensions.RemoveAt(i);
              break;
            }
          }
        }
      }
    }

    public PublicKeyInfo GetPublicKey() {
      if(store == null) {
        return null;
      }
      else return store.GetPrivateKey(certData.H());
    }

    public PublicKey GetPublicKeyObject() {
      if(store == null) {
        return null;
      }
      else return store.GetPublicKeyInfo(subject, encodedData);
    }

    public IntPtr GetHandle() {
      if(store == null) {
        return IntPtr.Zero;
      }
      else return store.GetCurrentCertHandle();
    }

    public String GetFingerprintMd5() {
      return ComputeFingerprint("MD5");
    }

    /// <summary>
    /// Builds an SSH-style key blob from the public key and hashes it. When GetPublicKeyObject
    /// returns null but GetPrivateKey yields text, that text is parsed as a new certificate to
    /// obtain the key. Algorithm codes other than 1 to 4 leave the blob empty, so the result is "".
    /// A BleException returns whatever text was built so far.
    /// </summary>
    public String ComputeFingerprint(String algorithm) {
      String fingerprint = "";
      try {
        RawDataBuilder blob = new RawDataBuilder();

        PublicKey key = GetPublicKeyObject();
        if (key == null && GetPrivateKey().Length > 0) {
          Certificate pemCert = new Certificate(DataUtil.hb(GetPrivateKey()));
          key = pemCert.GetPublicKeyObject();
        }
        if (key != null)
        {
          // The RSA blob is the name followed by the primary buffer, then the other buffer, in
          // that order.
          if(GetKeyAlgorithm() == 1/*PUBLIC_KEY_ALGORITHM_RSA*/)
          {
            IPrimaryBufferSource rsaKey = (IPrimaryBufferSource) key;
            if(rsaKey == null && GetPrivateKey().Length > 0)
            {
              Certificate rsaCert = new Certificate(DataUtil.hb(GetPrivateKey()));
              rsaKey = (IPrimaryBufferSource) rsaCert.GetPublicKeyObject();
            }
            if(rsaKey != null)
            {
              blob.ff("ssh-rsa");
              blob.fr(rsaKey.GetPrimaryBuffer().l());
              blob.fr(rsaKey.GetBuffer().l());
            }
          }
          else if(GetKeyAlgorithm() == 2 /*PUBLIC_KEY_ALGORITHM_DSA*/)
          {
            ISecondaryBufferSource dsaKey = (ISecondaryBufferSource) key;
            if(dsaKey != null)
            {
              blob.ff("");
              blob.fr(dsaKey.GetChannels().XO().l());
              blob.fr(dsaKey.GetChannels().XU().l());
              blob.fr(dsaKey.GetChannels().XE().l());
              blob.fr(dsaKey.GetSecondaryBuffer().l());
            }
          }
          else if(GetKeyAlgorithm() == 3)
          {
            IKeyedSource ecKey = (IKeyedSource) key;
            if(ecKey != null)
            {
              EcKeyData ecPoint = new EcKeyData();
              ecPoint.F = EcCurveUtil.i(ecKey.GetRecord());
              ecPoint.ayq = EcKeyData.k(EcCurveUtil.p(ecKey.GetKeyMaterial().k()), ecPoint.d());
              ecPoint.ayr = EcKeyData.k(EcCurveUtil.p(ecKey.GetKeyMaterial().S()), ecPoint.d());
              String curveName = EcCurveUtil.f(ecPoint.F);
              blob.ff("ecdsa-sha2-" + curveName);
              blob.ff(curveName);
              blob.fr(ecPoint.u(false));
            }
          }
          else if(GetKeyAlgorithm() == 4)
          {
            EdPublicKey edKey = (EdPublicKey) key;
            if(edKey != null)
            {
              EcKeyData edPoint = new EcKeyData();
              edPoint.F = edKey.G().t();
              edPoint.W = edKey.e();
              // Curve id 3 writes "ssh-ed25519"; any other id writes "ssh-ed448".
              if(edPoint.F == 3)
              {
                blob.ff("ssh-ed25519");
              }
              else
              {
                blob.ff("ssh-ed448");
              }
              blob.fr(edPoint.W);
            }
          }
        }
        if (blob.H() > 0)
        {
            byte[] keyBlob = blob.k();
            int hashAlgorithm;
            // Names matching "SHA1" or "SHA256" by DataUtil.Jk pick their own hash ids. Every
            // other name, including the "MD5" passed by GetFingerprintMd5, falls to the third id.
            if (DataUtil.Jk(algorithm, "SHA1")) hashAlgorithm = 7; else if (DataUtil.Jk(algorithm, "SHA256")) hashAlgorithm = 15; else hashAlgorithm = 6;
            byte[] hex = DataUtil.Y(8, DataUtil.Y(hashAlgorithm, keyBlob));
            // Takes two characters per step and puts colons between the pairs, so the six
            // characters "AB12CD" become "AB:12:CD".
            int index = 0;
            while (index < hex.Length) {
            fingerprint += ((char) hex[index++]).ToString();
            fingerprint += ((char) hex[index++]).ToString();
            if (index < hex.Length) {
            fingerprint += ":";
            }
          }
        }
      }
      catch (BleException) {}
      return fingerprint;
    }

    public bool HasPrivateKeyData() {
      return certData != null && certData.rq();
    }

    /// <summary>
    /// Parses storeData again on each call, using the stored type, password and subject, rather
    /// than reading certData. It returns "" when the parse finds nothing.
    /// </summary>
    public String GetCommonName() {
      CertificateLoader parser = new CertificateLoader();
      parser.J(storeData, CertUtil.XR(storeType), storePassword);
      parser.k(subject);
      if(parser.H() != null) return parser.H().F.P.t.P.F.P.h;
      else return "";
    }

    public String GetOrganization() {
      CertificateLoader parser = new CertificateLoader();
      parser.J(storeData, CertUtil.XR(storeType), storePassword);
      parser.k(subject);
      if(parser.H() != null) return parser.H().F.P.t.cih.P.h;
      else return "";
    }
    public bool IsInternalApi() {
      return useInternalApi || !EmptyBytes.f;
    }
    /// <summary>
    /// Only store types 20 and 23 count.
    /// </summary>
    public bool IsRemoteStore() {
      return storeType == 20/*SMARTCARDUSER*/ || storeType == 23/*SMARTCARDMACHINE*/;
    }

    /// <summary>
    /// MemberwiseClone copies the references, so the clone shares store, certData and the extension
    /// list with this object. Disposing either one disposes the store for both.
    /// </summary>
    public override Object Clone() {
      return MemberwiseClone();
    }
    /// <summary>
    /// These are parallel arrays: KeyUsageNames[i] names the bit KeyUsageBits[i]; for example, "Key
    /// Encryption" is 32.
    /// </summary>
    internal static int [] KeyUsageBits = {128, 64, 32, 16, 8, 4, 2, 1};
    internal static String [] KeyUsageNames = {"Digital Signatures", "Key Authentication",
      "Key Encryption", "Data Encryption", "Key Agreement",
      "Certificate Signing", "Key Signing", "Encryption Only"
    };
  }
}
