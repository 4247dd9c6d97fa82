/*
 * Wraps a native Windows certificate store handle for encoding types below 6, and hands types 6
 * and above to the RemoteStore base class; each call chooses between the two by checking the cfq
 * field. Opening a store sets storeHandle from encoded bytes or from a PFX. Lookups then set
 * currentCert, the certificate context that chain building, deletion, PFX export, public key
 * extraction and private key export all act on, so a Find call has to come before those
 * operations. Certificate creation builds a CERT_INFO, signs it with a new key container or with
 * an issuer located through base.T and J, and adds the result to the store. Reset frees
 * currentCert and closes the store, and Dispose(true) calls it.
 */
using System;
using System.Collections;
using System.Security.Cryptography;
using nsoftware.Sys.Internal.Public;

namespace nsoftware.IPWorksBLE.Cryptography
{
    /// <summary>
    /// Instances hold unmanaged certificate and store handles, so Dispose(true) or Reset must run
    /// to release them.
    /// </summary>
    internal sealed class CertificateStore2 : RemoteStore, CertificateStore, System.IDisposable
	{
		/// <summary>
		/// Native store handle opened by OpenStore or ImportPrivateKey. A zero value means there is
		/// no store, and FindNextCert and FindCertByName then fall back to currentCert.
		/// </summary>
		protected System.IntPtr storeHandle = System.IntPtr.Zero;
		/// <summary>
		/// Set to true when the handle comes from a PFX import. Reset then deletes the store's
		/// certificates before closing the store.
		/// </summary>
		public bool ownsStore = false;
	    /// <summary>
	    /// The selected certificate context. Find methods and SetCertificateHandle replace it, and
	    /// Delete and Reset clear it back to zero.
	    /// </summary>
	    private System.IntPtr currentCert = System.IntPtr.Zero;
		internal string storeName = "";
	    private ObjectList certList = new ObjectList();
	    /// <summary>
	    /// Set only by CreateCertificateFromKey. When it is set, SignWithIssuer looks for the
	    /// issuer in that certificate's store instead of in this one.
	    /// </summary>
	    private Certificate issuerCertificate = null;
	    /// <summary>
	    /// When false, OpenStore adds 32768 to the PFX import flags. The default true adds nothing.
	    /// </summary>
	    private bool exportable = true;
	    /// <summary>
	    /// Base flags that OpenStore combines with the exportable bit for PFX imports.
	    /// </summary>
	    private uint pfxImportFlags = 0;

	    public CertificateStore2() : base()
	    {
        }

	    /// <summary>
	    /// Reset runs only on explicit disposal. A call with disposing false goes straight to the
	    /// base.
	    /// </summary>
	    public override void Dispose(bool disposing)
	    {
		    if (disposing) Reset();
		    base.Dispose(disposing);
	    }
	
	    /// <summary>
	    /// Returns cfq, the encoding type recorded by the last OpenStore. BuildAndStoreCertificate
	    /// compares it with 1 to choose its key container flags.
	    /// </summary>
	    public int StoreType()
	    {
		    return cfq;
	    }

	    /// <summary>
	    /// For local types this returns -1 once a certificate is selected and 0 otherwise.
	    /// GetPublicKeyType reads -1 as the signal to take the algorithm from the certificate.
	    /// </summary>
	    public override int GetStoreStatus()
        {
            if (cfq >= 6) return base.GetStoreStatus();
            if (currentCert != System.IntPtr.Zero) return -1;
            return 0;
        }

	    /// <summary>
	    /// Builds the chain from the currently selected certificate and walks every simple chain
	    /// and each element in it. Each element is converted into a Certificate object. When no
	    /// certificate is selected, the result is an empty array.
	    /// </summary>
	    public override Certificate[] GetChain(string certSubject)
        {
            ArrayList certArrayList = new ArrayList();

            System.IntPtr certContext = GetCurrentCertHandle();

            if (certContext != IntPtr.Zero)
            {
                IntPtr certChainContext = IntPtr.Zero;
                // Chain-building failures surface as BleException code 274 carrying the native
                // message.
                try { certChainContext = CertMgrLib.GetChainContext(certContext); }
                catch (NSSystemException ex) { throw new BleException(ex, 274, ex.Message); }
                try
                {
                    // The outer loop advances across simple chains with GetNextChain. The inner
                    // loop advances across the elements of one chain with GetNextChainElem.
                    IntPtr certChain = CertMgrLib.GetChain(certChainContext);
                    int numCertChains = CertMgrLib.GetChainCount(certChainContext);
                    for (int chainIndex = 0; chainIndex < numCertChains; chainIndex++)
                    {
                        IntPtr chainElem = CertMgrLib.GetChainElem(certChain);                  // Return each chain element in the chain.
                        int numChainElems = CertMgrLib.GetChainElemCount(certChain);
                        for (int elemIndex = 0; elemIndex < numChainElems; elemIndex++)
                        {
                            IntPtr elemCertContext = CertMgrLib.GetCertContext(chainElem);
                            if (elemCertContext == IntPtr.Zero) break;                          // If we see a null element, stop.
                            Certificate element = new Certificate(ToCertificateData(elemCertContext)); // Copy out each certificate.
                            certArrayList.Add(element);
                            chainElem = CertMgrLib.GetNextChainElem(chainElem);                 // Move to the next chain element.
                        }
                        certChain = CertMgrLib.GetNextChain(certChain);
                    }
                }
                finally
                {
                    // The chain context is freed even when converting an element throws. The
                    // returned Certificate objects are built from ToCertificateData results, not
                    // from the native element pointers.
                    if (certChainContext != IntPtr.Zero) WinSSL.CertFreeCertificateChain(certChainContext);   // Clean it up.
                }
            }
            return (Certificate[])certArrayList.ToArray(typeof(Certificate));
	    }
	
	    /// <summary>
	    /// Types below 6 are opened here as native stores with persistKeys false. Types 6 and up go
	    /// to RemoteStore.Open.
	    /// </summary>
	    public override void Open(int certEncodingType, byte[] certStore, string storePassword)
        {
		    if (certEncodingType < 6) OpenStore(certEncodingType, certStore, storePassword, false);
            else base.Open(certEncodingType, certStore, storePassword);
	    }
	
	    internal void OpenStore(int certEncodingType, byte[] certStore, string storePassword, bool persistKeys)
        {
		    // Reset runs first so that any previous store and selected certificate are released,
		    // and ownsStore is cleared, before a new handle is assigned.
		    Reset();
            // Types 4 and 5 are always rejected with code 702, whatever the input bytes are.
            if (certEncodingType == 4 || certEncodingType == 5)
            {
                String msg = "Functionality not available: cannot open certificate store type \"" + certEncodingType + "\" in Windows.";
                throw new BleException(702, msg);
            }
            else
            {
                // With a null certStore no handle is opened. cfq, P and cfr are still recorded
                // below, and storeHandle stays zero.
                if (certStore != null)
                {
                    int keySetFlags = 0;
                    switch (certEncodingType)
                    {

                        // Types 0 and 1 build flags from the type. Type 0 adds 65536, type 1 adds
                        // 131072, persistKeys adds 32768, and 16384 is always set. For example,
                        // type 1 with persistKeys gives 131072|32768|16384 = 180224. These stores
                        // do not set ownsStore.
                        case 0:
                        case 1:
                            if (certEncodingType == 0) keySetFlags |= 65536;
                            else keySetFlags |= 131072;

                            if (persistKeys) keySetFlags |= 32768;

                            keySetFlags |= 16384;
                            this.storeHandle = CertStoreFactory.S(keySetFlags, DataUtil.hU(certStore));
                            break;
                        // Types 2 and 3 are PFX imports. Type 2 first passes the bytes through
                        // CertUtil.Qv, and type 3 uses them as given.
                        case 2:
                        case 3:
                            OperatingSystem osVer = Environment.OSVersion;
                            // PFX import is refused with code 702 on Windows CE with a major
                            // version below 5.
                            if (osVer.Platform == PlatformID.WinCE && osVer.Version.Major < 5)
                            {
                                String msg = "Functionality not available: PFX stores are not supported on Windows CE before version 5.0.";
                                throw new BleException(702, msg);
                            }
                            byte[] pfxToUse = certStore;
                            if (certEncodingType == 2)
                            {
                                pfxToUse = CertUtil.Qv(DataUtil.hU(certStore));
                            }
                            // Bytes that DataUtil.hP rejects are rewritten by DataUtil.S(1, ...)
                            // before import.
                            if (!DataUtil.hP(pfxToUse))
                            {
                                pfxToUse = DataUtil.S(1, pfxToUse);
                            }

                            try {
                                // With the defaults (exportable true, pfxImportFlags 0) this is 0.
                                // With exportable false it becomes 32768.
                                uint keysetFlags = pfxImportFlags | (uint)((exportable) ? 0 : 32768);
                                // Native import errors surface as BleException code 271.
                                this.storeHandle = CertLib.OpenPFXStore(pfxToUse, storePassword, keysetFlags);
                            }
                            catch (NSSystemException ex) { throw new BleException(ex, 271, ex.Message); }
                            // PFX stores are marked as owned, so Reset deletes their certificates
                            // before closing.
                            this.ownsStore = true;
                            break;
                    }
                }
                // These are recorded even when certStore is null, so later calls still take the
                // local path for this type.
                this.cfq = certEncodingType;
                this.P = certStore;
                this.cfr = storePassword;
            }
	    }
	
	    public override CertificateData FindByThumbprint(string CertThumbPrint)
	    {
            // Empty issuer, serial and subject leave the thumbprint as the only criterion, and
            // FindCert checks the thumbprint first.
            return FindCert("", "", "", null, CertThumbPrint);
	    }
	
	    public override CertificateData FindBySubjectKey(string SerialNumber, byte[] CertStoreBytes)
        {
            // SerialNumber lands in FindCert's Subject position and the bytes in CertStoreBytes,
            // so this runs a subject/bytes search.
            return FindCert("", "", SerialNumber, CertStoreBytes, null);
	    }
	
	    public override CertificateData FindByIssuerAndSerial(String Issuer, String SerialNumber)
	    {
            // FindCertificate takes the issuer-and-serial branch only when both strings are
            // non-empty.
            return FindCert(Issuer, SerialNumber, "", null, null);
	    }
	
	    /// <summary>
	    /// Subject and the DataUtil.N result of the bytes are stored in base.T and J before
	    /// dispatch. Both paths see these criteria, and SignWithIssuer and GetCurrentCertHandle
	    /// reuse them later. For local types a non-empty thumbprint takes precedence over issuer,
	    /// serial and subject.
	    /// </summary>
	    protected internal override CertificateData FindCert(String Issuer, String SerialNumber, String Subject, byte[] CertStoreBytes, String CertThumbPrint)
	    {
            base.T = Subject;
            J = DataUtil.N(CertStoreBytes);
            if (cfq >= 6)
            {
                return base.FindCert(Issuer, SerialNumber, base.T, J, CertThumbPrint);
            }
            else if (CertThumbPrint != null && CertThumbPrint.Length > 0)
            {
                // The thumbprint string is turned into bytes by DataUtil.hW before the native
                // lookup.
                byte[] thumbprint = DataUtil.hW(CertThumbPrint);
                // The lookup result replaces currentCert directly. On no match it is zero, and
                // ToCertificateData then returns an empty CertificateData.
                currentCert = CertLib.FindCertThumbprint(this.storeHandle, thumbprint);
                return ToCertificateData(currentCert);
            }
            else
            {
                currentCert = FindCertificate(Issuer, SerialNumber, base.T, J);
                return ToCertificateData(currentCert);
            }
	    }
	
	    /// <summary>
	    /// Issuer and SerialNumber must not be null, because their Length is read. When both are
	    /// non-empty, the issuer lookup wins. Otherwise the search uses the subject and the
	    /// optional certificate bytes, and PFX store types 2 and 3 pass true as the final argument.
	    /// Native errors become code 272.
	    /// </summary>
	    public System.IntPtr FindCertificate(String Issuer, String SerialNumber, String Subject, byte[] CertStoreBytes)
        {
		    try
		    {
			    if (Issuer.Length > 0 && SerialNumber.Length > 0) 
			    	return CertLib.FindCertIssuer(this.storeHandle, Issuer, SerialNumber);
                // Non-empty certificate bytes go through CertUtil.QB before the search, the same
                // conversion CreateCertificateContext applies.
                if (CertStoreBytes != null && CertStoreBytes.Length != 0)
                    CertStoreBytes = CertUtil.QB(CertStoreBytes);
			    return CertLib.FindCert(this.storeHandle, Subject, CertStoreBytes, (cfq == 3 || cfq == 2));
		    }
		    catch (NSSystemException ex) {throw new BleException(ex, 272, ex.Message); }
	    }

        /// <summary>
        /// A zero context yields an empty CertificateData rather than null, so callers always get
        /// an object. Otherwise every field is read from the native context, and the MD5, SHA1 and
        /// SHA256 fingerprints are computed over the DER bytes fetched first.
        /// </summary>
        private static CertificateData ToCertificateData(System.IntPtr context)
        {
            CertificateData result = new CertificateData(); // an empty certificate
            if (context == System.IntPtr.Zero) return result;

            byte[] derCert = CertLib.GetDEREncoded(context);
            result.N(derCert);
            result.i(CertLib.GetEffectiveDate(context));
            result.t(CertLib.GetExpirationDate(context));
            result.x(GetExtensions(context));
            result.f(CertLib.GetIssuer(context));
            // The issuer and subject ASN encodings both pass through CertUtil.R with true. Subject
            // follows the same pattern below.
            result.S(CertUtil.R(CertLib.GetIssuerAsn(context), true));
            result.o(CertLib.GetPublicKeyAlgorithm(context));
            result.Y(CertLib.GetPublicKeyLength(context));
            result.j(CertLib.GetSerialNumber(context));
            result.G(CertLib.GetSignatureAlgorithm(context));
            result.hQ(CertLib.GetSubject(context));
            result.k(CertUtil.R(CertLib.GetSubjectAsn(context), true));
            result.hh(CertUtil.nW("MD5", derCert));
            result.hk(CertUtil.nW("SHA1", derCert));
            result.hS(CertUtil.nW("SHA256", derCert));
            result.hN(CertLib.GetVersion(context));
            result.hP(CertLib.GetFriendlyName(context));
            return result;
        }

        /// <summary>
        /// The algorithm name is read only when GetStoreStatus returns -1, which means a local type
        /// with a selected certificate. RSA_RSA maps to 1, X957_DSA to 2, IdEcPublicKey to 3, null
        /// to 0 and any other name to 255. In every other case the status value itself is returned,
        /// so with nothing selected the result is 0 and no key object is built.
        /// </summary>
        private int GetPublicKeyType(IntPtr GetContext)
        {
            int PublicKeyType = this.GetStoreStatus();
            if (PublicKeyType == -1)
            {
                string ans = CertLib.GetPublicKeyAlgorithm(GetContext);
                if (ans == null) PublicKeyType = 0;
                else if (ans.Equals("RSA_RSA")) PublicKeyType = 1;
                else if (ans.Equals("X957_DSA")) PublicKeyType = 2;
                else if (ans.Equals("IdEcPublicKey")) PublicKeyType = 3;
                else PublicKeyType = 255;
            }
            return PublicKeyType;
        }

        private byte[] GetPublicKeyBlob(IntPtr GetContext)
        {
            // Stays empty when GetPublicKeyObject yields null, so GetPublicKeyPem still returns a
            // PEM wrapper.
            byte[] GetPublicKey = EmptyBytes.h;
            PublicKey result = this.GetPublicKeyObject(GetContext);
            if (result != null) GetPublicKey = result.GetBytes();

            return GetPublicKey;
        }

        /// <summary>
        /// Returns null for a zero context or for a type other than 1, 2 or 3. The key info and the
        /// raw key blob are read from the certificate before the type decides how to decode them.
        /// </summary>
        private PublicKey GetPublicKeyObject(IntPtr GetContext)
        {
            PublicKey result = null;
            if (GetContext != System.IntPtr.Zero)
            {
                CERT_PUBLIC_KEY_INFO pubKeyInfo = CertLib.GetSubjectPublicKeyInfo(GetContext);
                int pubKeyType = this.GetPublicKeyType(GetContext);
                byte[] pubKeyBlob = CertLib.GetPublicKeyBlob(pubKeyInfo);
                if (pubKeyType == 1)
                {
                    AsnDocument asn1 = new AsnDocument();
                    // The RSA blob is wrapped as an "RSA PUBLIC KEY" PEM, parsed into an
                    // AsnDocument by CertUtil.ny, and turned into a PublicKey through
                    // CertUtil.nP(...).j().
                    CertUtil.ny(asn1, DataUtil.hx(DataUtil.H(pubKeyBlob, "RSA PUBLIC KEY")));
                    result = CertUtil.nP(asn1, "").j();

                }
                else if (pubKeyType == 2)
                {
                    // The DSA key blob holds the public value as one encoded integer. The
                    // parameter buffer is a sequence that NarrowToElement enters, and it is then
                    // read in the order p, q, g, as in the standard DSA parameter sequence.
                    BerBuffer xp_extractor = new BerBuffer(pubKeyBlob);
                    BigNumber publicKey = new BigNumber(1, xp_extractor.ReadBytes());

                    byte[] pubParamsBuff = CertLib.GetParamBuff(pubKeyInfo);
                    xp_extractor = new BerBuffer(pubParamsBuff);
                    xp_extractor.NarrowToElement();

                    BigNumber p = new BigNumber(1, xp_extractor.ReadBytes());
                    BigNumber q = new BigNumber(1, xp_extractor.ReadBytes());
                    BigNumber g = new BigNumber(1, xp_extractor.ReadBytes());

                    AsymmetricKeyParams dsaPubKey = new DsaPublicKeyParams(publicKey, p, q, g);
                    CryptoProvider dsaPubKey_asn1 = CryptoProvider.N("DSA");
                    result = dsaPubKey_asn1.Xs(dsaPubKey);

                }
                else if (pubKeyType == 3)
                {
                    // For EC a SubjectPublicKeyInfo is rebuilt by hand. An outer sequence holds an
                    // algorithm identifier, made of the EC public key OID followed by the raw
                    // curve parameters from the certificate, and the key bytes as a BIT STRING.
                    // This is then routed through PEM like the RSA case.
                    AsnDocument asn1 = new AsnDocument();

                    byte[] OIParameters = CertLib.GetParamBuff(pubKeyInfo);

                    BerBuffer parser = new BerBuffer();
                    parser.BeginSequence();
                    parser.BeginSequence();
                    parser.WriteOid("1.2.840.10045.2.1 ");
                    parser.WriteRaw(OIParameters);
                    parser.EndSequence();
                    parser.WriteBitStringWithTag(pubKeyBlob, 3);
                    parser.EndSequence();
                    byte[] ec = parser.GetEncodedBytes();

                    CertUtil.ny(asn1, DataUtil.hx(DataUtil.H(ec, "EC PUBLIC KEY")));
                    result = CertUtil.nP(asn1, "").j();
                }
            }
            return result;
        }

        /// <summary>Obtains the Base64 encoding of the public key.</summary>
        public override String GetPublicKeyPem(String SubjectName, byte[] CertStoreBytes)
        {
            // Remote types delegate. Local types search by subject and bytes instead of using
            // currentCert.
            if (cfq >= 6) return base.GetPublicKeyPem(SubjectName, CertStoreBytes);
            IntPtr GetContext = this.FindCertificate("", "", SubjectName, CertStoreBytes);
            // FindCertificate returns a context that is not kept in currentCert, so this method
            // frees it in finally after the blob is read.
            try
            {
                byte[] pubKeyBlob = this.GetPublicKeyBlob(GetContext);
                return DataUtil.hx(DataUtil.H(pubKeyBlob, "PUBLIC KEY"));
            }
            finally
            {
                if (GetContext != System.IntPtr.Zero)
                    WinSSL.CertFreeCertificateContext(GetContext);
            }
        }

        /// <summary>
        /// Each GetNextExtension call receives the previous extension pointer. Starting from zero
        /// returns the first one, and the loop runs exactly GetExtensionCount times.
        /// </summary>
        private static ObjectList GetExtensions(IntPtr CertContext)
        {
            ObjectList certArrayList = new ObjectList();
            IntPtr extensionPtr = IntPtr.Zero;
            int numExtensions = CertLib.GetExtensionCount(CertContext);
            for (int x = 0; x < numExtensions; x++)
            {
                extensionPtr = CertLib.GetNextExtension(CertContext, extensionPtr);
                // For each extension, store the OID, value, and whether or not it's critical.
                String extOID = CertLib.GetExtensionOid(extensionPtr);
                byte[] extData = CertLib.GetExtensionValue(extensionPtr);
                bool cridata = CertLib.GetExtensionCritical(extensionPtr);

                // Create an element and add the Extension OID, byte encoded value, and whether or not it's critical to it
                certArrayList.Add(new CertificateExtension(extOID, extData, cridata));
            }
            return certArrayList;
        }
        /// <summary>
        /// When no private key is available, an empty byte array is still wrapped under a "PRIVATE
        /// KEY" header and returned.
        /// </summary>
        public override String GetPrivateKeyPem(String CertSubject)
        {
            if (cfq >= 6) return base.GetPrivateKeyPem(CertSubject);
            byte[] GetPrivateKeyBytes = EmptyBytes.h;
            PublicKeyInfo pkey = GetPrivateKey(CertSubject);
            if (pkey != null) GetPrivateKeyBytes = pkey.GetBytes();
            return DataUtil.hx(DataUtil.H(GetPrivateKeyBytes, "PRIVATE KEY"));
        }

        /// <summary>
        /// Returns null unless a certificate is selected. When acquisition reports keySpec -1, the
        /// key is exported through the NCrypt calls, with a PFX round trip as fallback. Otherwise
        /// it is exported through CryptGetUserKey and CryptExportKey. Both blob routes then share
        /// the parsing below, which relies on the algorithm type read up front.
        /// </summary>
        public override PublicKeyInfo GetPrivateKey(String CertSubject)
        {
            if (cfq >= 6) return base.GetPrivateKey(CertSubject);
            PublicKeyInfo result = null;

            if (currentCert != System.IntPtr.Zero)
            {
                System.IntPtr hKey = System.IntPtr.Zero;
                bool mustFree = false;
                IntPtr hProv = IntPtr.Zero;
                int keySpec = 0;
                int pkType = GetPublicKeyType(currentCert);
                // These bytes are written as the key's "Export Policy" property before export, on
                // the keySpec -1 path only.
                byte[] exportPolicy = DataUtil.JU(3L, 4);

                try
                {
                    // The acquisition failure is reported through BleSession with the native last
                    // error and its text.
                    if (!WinSSL.CryptAcquireCertificatePrivateKey(currentCert, 65537, ref hProv, ref keySpec, ref mustFree))
                        throw new BleSession(RtlLib.GetLastError(), RtlLib.FormatLastError());

                    byte[] rawKey = null;
                    if (keySpec == -1)
                    {
                        WinSSL.NCryptSetProperty.Invoke(hProv, "Export Policy", exportPolicy, exportPolicy.Length, 0u);
                        // The export uses a fixed 12000-byte buffer. pdwBlobLen receives the
                        // written length, and a zero length sends control to the PFX fallback
                        // instead of blob parsing.
                        byte[] bBlobBuch = new byte[12000];
                        int pdwBlobLen = 0;
                        WinSSL.NCryptExportKey.Invoke(hProv, IntPtr.Zero, "CAPIPRIVATEBLOB", IntPtr.Zero, bBlobBuch, 12000, out pdwBlobLen, 0);

                        if (pdwBlobLen != 0)
                        {
                            // Only the first pdwBlobLen bytes are kept for parsing.
                            rawKey = DataUtil.u(bBlobBuch, 0, pdwBlobLen);
                        }
                        else
                        {
                            // The selected certificate is exported to PFX with the password "-"
                            // and reloaded with the same password. This lets CertificateLoader
                            // expose the key parameters, and every branch here returns directly,
                            // skipping the blob parsing below.
                            byte[] pfx = ExportPfx("-");
                            
                            CertificateLoader pfxLoader = new CertificateLoader();
                            pfxLoader.J(pfx, false, "-");
                            AsymmetricKeyParams asn1Key = null;
                            CryptoProvider asn1 = null;

                            if(pfxLoader.A()) // RSA
                            {
                                RSAParameters pKey = pfxLoader.UU();
                                asn1Key = new RsaKeyParams(
                                    new BigNumber(1, pKey.Modulus),
                                    new BigNumber(1, pKey.Exponent), 
                                    new BigNumber(1, pKey.D),
                                    new BigNumber(1, pKey.P),
                                    new BigNumber(1, pKey.Q),
                                    new BigNumber(1, pKey.DP),
                                    new BigNumber(1, pKey.DQ),
                                    new BigNumber(1, pKey.InverseQ));
                                asn1 = CryptoProvider.N("RSA");

                            }
                            else if (pfxLoader.q()) // DSA
                            {
                                DSAParameters pKey = pfxLoader.US();
                                asn1Key = new DsaPrivateKeyParams(
                                    new BigNumber(1, pKey.X), 
                                    new BigNumber(1, pKey.P),
                                    new BigNumber(1, pKey.Q),
                                    new BigNumber(1, pKey.G));
                                asn1 = CryptoProvider.N("DSA");
                            }
                            else if (pfxLoader.f()) // ECDSA
                            {
                                // EC keys come back from CertUtil.nP over the loader's UH()
                                // result, without going through a CryptoProvider.
                                return CertUtil.nP(pfxLoader.UH(), "").N();
                            }

                            // A key type the loader does not recognize yields null.
                            if (asn1 == null) return null;
                            return asn1.XP(asn1Key);
                        }
                    }
                    else
                    {
                        // The existing key for keySpec is opened. Failure throws BleSession with
                        // the native error.
                        if (!WinSSL.CryptGetUserKey.Invoke(hProv, keySpec /*AT_SIGNATURE/AT_KEYEXCHANGE*/, ref hKey))
                            throw new BleSession(RtlLib.GetLastError(), RtlLib.FormatLastError());
                        int buffLen = 0;
                        // The first export passes a null buffer only to learn the size. Failure
                        // with a size of zero is reported as a non-exportable key, after two
                        // characters are trimmed from a message that ends with a newline.
                        if (!WinSSL.CryptExportKey.Invoke(hKey, System.IntPtr.Zero, 7, 0, (byte[])null, ref buffLen) && buffLen == 0)
                            { String reason = RtlLib.FormatLastError(); if (reason.EndsWith(Environment.NewLine)) reason = reason.Substring(0, reason.Length - 2); throw new BleSession(RtlLib.GetLastError(), "Failed to export private key: The private key must be marked as exportable (" + reason + ")."); }
                        // The second call fills a buffer of exactly the reported size.
                        rawKey = new byte[buffLen];
                        if (!WinSSL.CryptExportKey.Invoke(hKey, System.IntPtr.Zero, 7, 0, rawKey, ref buffLen))
                            throw new BleSession(RtlLib.GetLastError(), RtlLib.FormatLastError());

                    }

                    AsymmetricKeyParams spec = null;
                    CryptoProvider asn = null;
                    // The blob header carries a four-character tag at offset 8 and the key bit
                    // length as an Int32 at offset 12. Key material starts at offset 16.
                    string pkType_tag = DataUtil.vu(rawKey, 8, 4);
                    int pkBitSize = BitConverter.ToInt32(rawKey, 12);
                    int pkByteSize = (pkBitSize / 8);
                    const String pktRSA_tag = "RSA2";
                    const String pktDSS_tag = "DSS2";

                    // For a 2048-bit RSA key, pkByteSize is 256 and pkHalfKey is 128. The exponent
                    // is 4 bytes at 16, the modulus 256 bytes at 20, P at 276, Q at 404, DP at
                    // 532, DQ at 660 and InverseQ at 788. The private exponent is 256 bytes at
                    // 916, ending at 1172. The tag must be "RSA2", or code 280 is thrown.
                    if (pkType == 1)
                    {
                        if (pkType_tag != pktRSA_tag)
                        {
                            String msg = "The certificate could not be decoded: corrupt RSA key blob.";
                            throw new BleException(280, msg);
                        }

                        // Create an RSA key from its components.
                        int pkHalfKey = pkByteSize / 2;
                        BigNumber PublicExponent = new BigNumber(1, this.ReverseSubset(rawKey, 16, 4));
                        BigNumber Modulus = new BigNumber(1, this.ReverseSubset(rawKey, 20, pkHalfKey * 2));
                        BigNumber P = new BigNumber(1, this.ReverseSubset(rawKey, 20 + (pkHalfKey * 2), pkHalfKey));
                        BigNumber Q = new BigNumber(1, this.ReverseSubset(rawKey, 20 + (pkHalfKey * 3), pkHalfKey));
                        BigNumber DP = new BigNumber(1, this.ReverseSubset(rawKey, 20 + (pkHalfKey * 4), pkHalfKey));
                        BigNumber DQ = new BigNumber(1, this.ReverseSubset(rawKey, 20 + (pkHalfKey * 5), pkHalfKey));
                        BigNumber InverseQ = new BigNumber(1, this.ReverseSubset(rawKey, 20 + (pkHalfKey * 6), pkHalfKey));
                        BigNumber PrivateExponent = new BigNumber(1, this.ReverseSubset(rawKey, 20 + (pkHalfKey * 7), pkHalfKey * 2));
                        spec = new RsaKeyParams(Modulus, PublicExponent, PrivateExponent, P, Q, DP, DQ, InverseQ);
                        asn = CryptoProvider.N("RSA");
                    }
                    else if (pkType == 2)
                    {
                        if (pkType_tag != pktDSS_tag)
                        {
                            String msg = "The certificate could not be decoded: corrupt DSA key blob.";
                            throw new BleException(280, msg);
                        }
                        // For a 1024-bit DSA key, pkByteSize is 128. p covers bytes 16 to 143, q
                        // is 20 bytes at 144, g is 128 bytes at 164, and the private value is 20
                        // bytes at 292. The tag must be "DSS2", or code 280 is thrown.
                        BigNumber p = new BigNumber(1, this.ReverseSubset(rawKey, 16, (pkBitSize / 8)));
                        BigNumber q = new BigNumber(1, this.ReverseSubset(rawKey, 16 + pkByteSize, 20));
                        BigNumber g = new BigNumber(1, this.ReverseSubset(rawKey, 16 + pkByteSize + 20, pkByteSize));
                        BigNumber privateKey = new BigNumber(1, this.ReverseSubset(rawKey, 16 + pkByteSize + 20 + pkByteSize, 20));
                        spec = new DsaPrivateKeyParams(privateKey, p, q, g);
                        asn = CryptoProvider.N("DSA");
                    }
                    // Any type other than 1 or 2 leaves asn null, so the method returns null.
                    if (asn != null)
                    {
                        result = asn.XP(spec);
                    }
                }
                finally
                {
                    // hKey is set only on the CryptGetUserKey path. It is destroyed even when
                    // parsing throws.
                    if (hKey != System.IntPtr.Zero)
                        WinSSL.CryptDestroyKey.Invoke(hKey);
                }
            }
            return result;
        }

        /// <summary>
        /// Reverses the slice from DataUtil.u so that the little-endian blob values come out
        /// most-significant byte first.
        /// </summary>
        private byte[] ReverseSubset(byte[] OriginalArray, int index, int size)
        {
            byte[] buff = DataUtil.u(OriginalArray, index, size);
            System.Array.Reverse(buff);
            return buff;
        }

        /// <summary>
        /// Affects only stores opened afterwards through the PFX branch of OpenStore.
        /// </summary>
        public void SetExportable(bool flag)
        {
            exportable = flag;
        }

        /// <summary>(HasPrivateKeyAccess) - Returns a value indicating whether the certificate has private keyAccess.</summary>
        public override bool HasPrivateKey(String SubjectName)
        {
            // Remote types delegate. With no selected certificate the answer is false.
            if (cfq >= 6) return base.HasPrivateKey(SubjectName);
            if (currentCert == System.IntPtr.Zero) return false;
            int pdwDataLen = 0;
            // A null buffer asks only for the size of property 6. Any non-zero size counts as
            // having the key.
            WinSSL.CertGetCertificateContextProperty(currentCert, 6, System.IntPtr.Zero, ref pdwDataLen);
            return pdwDataLen > 0;
        }

        public override String GetPrivateKeyContainer(String CertSubject)
        {
            if (cfq >= 6) return base.GetPrivateKeyContainer(CertSubject);
            // Reads the container name from the selected certificate, which may be zero if nothing
            // is selected.
            return CertLib.GetPrivateKeyContainer(this.currentCert);
        }

        /// <summary>
        /// CertContext receives a new context that the caller must free, as
        /// BuildAndStoreCertificate and ImportCertificate do. Native errors become code 282.
        /// </summary>
        internal void AddToStore(byte[] CertBytes, int dwFlags, ref IntPtr CertContext)
        {
            try
            {
                // Create a certificate from the byte array
                CertLib.AddEncodedCertToStore(storeHandle, CertBytes, dwFlags, ref CertContext);
            }
            catch (NSSystemException ex) { throw new BleException(ex, 282, ex.Message); }
        }

        /// <summary>
        /// Without a store this yields currentCert once and then zero. A previous value of zero
        /// returns currentCert, and a previous value equal to currentCert returns zero, so the
        /// enumeration loop stops after one item.
        /// </summary>
        internal System.IntPtr FindNextCert(int encodingType, int flags, IntPtr prevcertcontext)
        {
            if (storeHandle == System.IntPtr.Zero)
                return prevcertcontext == currentCert ? System.IntPtr.Zero : currentCert;
            else
                return WinSSL.CertFindCertificateInStore(storeHandle, encodingType, 0, flags, System.IntPtr.Zero, prevcertcontext);
        }

        /// <summary>(Delete) - Removes the certificate from its store.</summary>
        public override void Delete(String SubjectName)
        {
            // Local types delete the selected certificate from its store and throw code 287 on
            // failure. currentCert is cleared afterwards even when nothing was selected.
            if (cfq < 6)
            {
                if (currentCert != System.IntPtr.Zero)
                {
                    if (!WinSSL.CertDeleteCertificateFromStore(currentCert))
                    {
                        String msg = "Can't delete certificate.";
                        throw new BleException(287, msg);
                    }
                }
                currentCert = System.IntPtr.Zero;
            }
            else base.Delete(SubjectName);
        }
        public override void EnumerateCertificates(CertificateCallback certCallback)
        {
            if (cfq >= 6)
            {
                base.EnumerateCertificates(certCallback);
                return;
            }
            j(null);
            // Passing each returned context back as the previous one makes the native search
            // advance through the store. The loop ends when zero comes back.
            int encodingType = 65537;
            IntPtr prevContext = System.IntPtr.Zero;
            IntPtr context = System.IntPtr.Zero;
            while (true)
            {
                FN();
                context = FindNextCert(encodingType, 0, prevContext);
                prevContext = context;
                if (context == System.IntPtr.Zero) break;
                FN();
                string subj = CertLib.GetSubject(context);
                string issuer = CertLib.GetIssuer(context);
                string serialNumber = CertLib.GetSerialNumber(context);
                int hasPrKey = 0;
                // As in HasPrivateKey, a non-zero size of property 6 becomes the hasPrivateKey
                // flag given to the callback.
                WinSSL.CertGetCertificateContextProperty(context, 6, System.IntPtr.Zero, ref hasPrKey);
                byte[] cert = CertLib.GetDEREncoded(context);
                // Each certificate reaches the callback as PEM bytes under a "CERTIFICATE" header,
                // together with its subject, issuer and serial number.
                cert = DataUtil.H(cert, "CERTIFICATE");
                certCallback.k(cert, subj, issuer, serialNumber, hasPrKey > 0);

            }
        }
        /// <summary>Exports Certificate in Protected Format, and returns it as a byte array.</summary>
        public override byte[] ExportPfx(String Password)
        {
            // The selected certificate is copied into a temporary memory store, so the PFX holds
            // just that certificate. The store is closed in finally.
            IntPtr tmpstore = WinSSL.CertOpenStore(2 /*CERT_STORE_PROV_MEMORY*/, 0, IntPtr.Zero, 0, (string)null);
            IntPtr cert = GetCurrentCertHandle();
            // A missing selection raises code 272, and a failed copy raises code 282.
            if (cert == IntPtr.Zero) throw new BleException(272, "Cannot find certificate.");
            if (!WinSSL.CertAddCertificateContextToStore(tmpstore, cert, 3))
            {
                throw new BleException(282, "Can't add certificate to store.");
            }
            try
            {
                CRYPT_BLOB PasswrdBlob = new CRYPT_BLOB();
                byte[] exportedCert = EmptyBytes.h;
                try
                {
                    // The first argument is twice the public key length of the certificate. Export
                    // errors become code 288.
                    exportedCert = CertMgrLib.GetPFXExportCertStore((CertLib.GetPublicKeyLength(cert) * 2),
                        tmpstore, PasswrdBlob, Password, 4u);
                }
                catch (NSSystemException ex) { throw new BleException(ex, 288, ex.Message); }

                return exportedCert;
            }
            finally
            {
                if (tmpstore != System.IntPtr.Zero)
                    WinSSL.CertCloseStore(tmpstore, 0);
            }
        }

        public override void CreateCertificate(string subject, int serialNumber, int startDay, int validDays, Certificate ca, CertificateData cert, ObjectList extOIDs, string provider, int keyLength, string signatureAlg, string password)
        {
            // Always creates a self-signed certificate through BuildAndStoreCertificate, with
            // selfSigned true.
            BuildAndStoreCertificate(subject, serialNumber, startDay, validDays, provider, keyLength, true, signatureAlg);
        }

        public override void CreateCertificateFromKey(string subject, int serialNumber, int startDay, int validDays, Certificate ACertificate, CertificateData RequestedCert, ObjectList ExtOIDs, String provider, int KeyLength, String SignatureAlgorithm)
        {
            // base.T, J and issuerCertificate are set first because SignWithIssuer locates the
            // signing certificate by these values.
            base.T = ACertificate.GetSubjectName();
            J = ACertificate.GetCertificateData();
            this.issuerCertificate = ACertificate;
            BuildAndStoreCertificate(subject, serialNumber, startDay, validDays, provider, KeyLength, false, SignatureAlgorithm);
        }

        /// <summary>
        /// Creates a key container and a key, encodes the subject name, builds and fills the
        /// CERT_INFO, and exports the new public key into it. The certificate is then signed by the
        /// container key (self-signed) or by the issuer, added to the store, and linked to the
        /// container. The finally block frees the added context and the serial buffer allocated by
        /// BuildCertInfo.
        /// </summary>
        internal void BuildAndStoreCertificate(string subject, int serialNumber, int startDay, int validDays, string provider, int keyLength, bool selfSigned, string sigalg)
        {
            System.IntPtr outCert = System.IntPtr.Zero;
            CAPIBlob nameBlob = new CAPIBlob();
            CertBuilder container = new CertBuilder();
            int keyType = 1;
            CERT_INFO certInfo = new CERT_INFO();
            try
            {
                // The current tick count serves as the container name, so each call names a fresh
                // container.
                string containerName = DateTime.Now.Ticks.ToString() ?? "";
                uint flags = 8;

                // Store type 1 switches the container flags from 8 to 32.
                if (StoreType() == 1) // CERT_SYSTEM_STORE_LOCAL_MACHINE
                {
                    flags = 32;
                }

                // Create a new key container.
                container.u(provider, containerName, flags);
                container.H(keyType, (uint)keyLength);
                try { nameBlob.EncodeName(subject); }
                catch (NSSystemException ex) { throw new BleException(ex, 283, ex.Message); }

                certInfo = BuildCertInfo(nameBlob.GetBlob(), serialNumber, startDay, validDays, CertUtil.QT(sigalg));
                int outboundBuffSize = 3000;

                // The public key is exported into certInfo.SubjectPublicKeyInfo with a 3000-byte
                // size argument. Errors here become code 283.
                try { CertMgrLib.CryptExportPublicKeyInfo(outboundBuffSize, container.N(), keyType, ref certInfo.SubjectPublicKeyInfo); }
                catch (NSSystemException ex) { throw new BleException(ex, 283, ex.Message); }
                byte[] outCertBlob = new byte[outboundBuffSize];
                if (selfSigned)
                {
                    // For a self-signed certificate the issuer name is the subject name blob
                    // itself.
                    certInfo.Issuer = nameBlob.GetBlob();
                    try { CertMgrLib.CryptSignAndEncodeCertificate(container.N(), keyType, certInfo, certInfo.SignatureAlgorithm, outCertBlob, ref outboundBuffSize); }
                    catch (NSSystemException ex) { throw new BleException(ex, 283, ex.Message); }
                }
                else
                {
                    // With an issuer, the output is the trimmed array from SignWithIssuer rather
                    // than the fixed 3000-byte buffer.
                    outCertBlob = this.SignWithIssuer(certInfo); // signs the cert using an existing issuer certificate
                }
                // Create a certificate from the byte array
                this.AddToStore(outCertBlob, 3, ref outCert);
                // Links the new certificate to its container. The flag 32 is used when cfq is 1,
                // matching the container flags above.
                try { CertMgrLib.CertSetCertificateContextProperty(containerName, provider, (uint)(cfq == 1 ? 32 : 0), keyType, outCert); }
                catch (NSSystemException ex) { throw new BleException(ex, 282, ex.Message); }
            }
            finally
            {
                if (outCert != System.IntPtr.Zero)
                    WinSSL.CertFreeCertificateContext(outCert);
                if (certInfo.SerialNumber.pbData != System.IntPtr.Zero)
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(certInfo.SerialNumber.pbData);
            }
        }

        /// <summary>
        /// The caller must free certInfo.SerialNumber.pbData, which is allocated here with
        /// AllocHGlobal.
        /// </summary>
        private CERT_INFO BuildCertInfo(CRYPT_BLOB subject, int serialNumber, int startday, int enddays, string sigalg)
        {
            CERT_INFO certInfo = new CERT_INFO();
            certInfo.dwVersion = 2;
            certInfo.cExtension = 0;
            certInfo.Subject = subject;
            // A zero serial is replaced by the low 32 bits of the current tick count. Either way
            // BitConverter yields 4 bytes in machine byte order.
            if (serialNumber == 0) serialNumber = ((int)DateTime.Now.Ticks);
            byte[] bytes = BitConverter.GetBytes(serialNumber);
            certInfo.SerialNumber.pbData = System.Runtime.InteropServices.Marshal.AllocHGlobal(bytes.Length);
            System.Runtime.InteropServices.Marshal.Copy(bytes, 0, certInfo.SerialNumber.pbData, bytes.Length);
            certInfo.SerialNumber.cbData = bytes.Length;

            // The algorithm OID string gets a terminating null character before DataUtil.hm
            // encodes it for SetCertInfoSignatureAlg.
            byte[] uPtrAlgID = DataUtil.hm(sigalg + "\0");
            CertMgrLib.SetCertInfoSignatureAlg(uPtrAlgID, ref certInfo);

            // The validity start is UtcNow plus startday days, and the end is that start plus
            // enddays. For example, startday -1 and enddays 365 give a NotBefore one day ago and a
            // NotAfter 364 days ahead. Each date goes through SYSTEMTIME to FILETIME.
            DateTime startDate = DateTime.UtcNow.AddDays(startday);
            MYFILETIME sTempFTime = new MYFILETIME();

            SYSTEMTIME start = new SYSTEMTIME(); // SYSTEMTIME
            start.wYear = (short)startDate.Year;
            start.wMonth = (short)startDate.Month;
            start.wDay = (short)startDate.Day;
            start.wHour = (short)startDate.Hour;
            start.wMinute = (short)startDate.Minute;
            start.wSecond = (short)startDate.Second;
            start.wMilliseconds = (short)startDate.Millisecond;
            start.wDayOfWeek = (short)startDate.DayOfWeek;
            RtlLib.SystemTimeToFileTime(ref start, ref sTempFTime);
            certInfo.NotBefore = sTempFTime;

            // The same SYSTEMTIME and FILETIME variables are refilled for the end date after
            // NotBefore has already been assigned.
            DateTime endDate = startDate.AddDays(enddays);
            start.wYear = (short)endDate.Year;
            start.wMonth = (short)endDate.Month;
            start.wDay = (short)endDate.Day;
            start.wHour = (short)endDate.Hour;
            start.wMinute = (short)endDate.Minute;
            start.wSecond = (short)endDate.Second;
            start.wMilliseconds = (short)endDate.Millisecond;
            start.wDayOfWeek = (short)endDate.DayOfWeek;
            RtlLib.SystemTimeToFileTime(ref start, ref sTempFTime);
            certInfo.NotAfter = sTempFTime;
            return certInfo;
        }

        public override string CreateCertificateFromRequest(byte[] ReqBuffer, int StartDate, int NumDays, int minKeyLength, string sigalg)
        {
            byte[] prefixed;
            // The request is first decoded under the "NEW CERTIFICATE REQUEST" header. If that
            // throws, it is decoded again under "CERTIFICATE REQUEST".
            try { prefixed = DataUtil.e(ReqBuffer, "NEW CERTIFICATE REQUEST"); }
            catch { prefixed = DataUtil.e(ReqBuffer, "CERTIFICATE REQUEST"); }
            int buffSize = 2048;
            byte[] pbCSR = new byte[buffSize];
            // The decoded request must fit the 2048-byte buffer. Failure throws CSystemException.
            if (!WinSSL.CryptDecodeObject(65537, 4, prefixed, pbCSR.Length, 0, pbCSR, ref buffSize))
            {
                throw new CSystemException();
            }
            CERT_REQUEST_INFO reqInfo = CertMgrLib.SetCSR(pbCSR);
            string algo = "1.2.840.113549.1.1.5"; //default is sha1
            // Names are compared in lower case, so "SHA256" selects the ...1.11 OID. Any unlisted
            // name keeps the sha1 default.
            if (sigalg.ToLower().Equals("md2")) algo = "1.2.840.113549.1.1.2";
            else if (sigalg.ToLower().Equals("md5")) algo = "1.2.840.113549.1.1.4";
            else if (sigalg.ToLower().Equals("sha1")) algo = "1.2.840.113549.1.1.5";
            else if (sigalg.ToLower().Equals("sha256")) algo = "1.2.840.113549.1.1.11";
            else if (sigalg.ToLower().Equals("sha384")) algo = "1.2.840.113549.1.1.12";
            else if (sigalg.ToLower().Equals("sha512")) algo = "1.2.840.113549.1.1.13";
            // These arguments feed BuildCertInfo's start-day and end-day parameters. A zero serial makes it generate one.
            CERT_INFO certInfo = this.BuildCertInfo(reqInfo.Subject, 0, StartDate, NumDays, algo);
            // The request's subject and public key go into the certificate, so no key container is
            // created here.
            certInfo.SubjectPublicKeyInfo = reqInfo.SubjectPublicKeyInfo;
            // The issuer is found through base.T and J, so a FindCert or CreateCertificateFromKey
            // call must have set them first.
            byte[] outCertBlob = this.SignWithIssuer(certInfo);
            byte[] outCertpem = DataUtil.H(outCertBlob, "CERTIFICATE");
            return DataUtil.hx(outCertpem);
        }

        /// <summary>
        /// Looks up the issuer using base.T and J, acquires its private key, and signs certInfo
        /// into a 3000-byte buffer. Only the bytes actually written are returned.
        /// </summary>
        private byte[] SignWithIssuer(CERT_INFO certInfo)
        {
            int outboundBuffSize = 3000;
            byte[] outCertBlob = new byte[outboundBuffSize];
            // When issuerCertificate's store is not a CertificateStore2, xp is null, the lookup is
            // skipped, and code 144 follows.
            CertificateStore2 xp = issuerCertificate != null ? issuerCertificate.GetStore() as CertificateStore2 : this;
            System.IntPtr issuerCert = IntPtr.Zero;
            if (xp != null)
            {
                issuerCert = xp.FindCertificate("", "", base.T, this.J);
            }
            // Both a missing context and a context without certificate info count as no issuer.
            if (issuerCert == System.IntPtr.Zero || CertMgrLib.GetCertInfo(issuerCert) == System.IntPtr.Zero)
            {
                throw new BleException(144, "Can't find Issuer certificate.");
            }
            // The new certificate's issuer field is taken from the issuer certificate.
            certInfo.Issuer = CertMgrLib.GetIssuerBlob(issuerCert);
            IntPtr prov = System.IntPtr.Zero;
            int keySpec = 0;
            bool mustFree = false;
            // Failure to get the issuer key throws code 286. Signing errors become code 283.
            if (!WinSSL.CryptAcquireCertificatePrivateKey(issuerCert, 1, ref prov, ref keySpec, ref mustFree))
            {
                String msg = "Cannot acquire Issuer private key.";
                throw new BleException(286, msg);
            }
            try { CertMgrLib.CryptSignAndEncodeCertificate(prov, keySpec, certInfo, certInfo.SignatureAlgorithm, outCertBlob, ref outboundBuffSize); }
            catch (NSSystemException ex) { throw new BleException(ex, 283, ex.Message); }

            // The result is trimmed to the outboundBuffSize reported by the signing call.
            byte[] returnBuff = new byte[outboundBuffSize];
            System.Array.Copy(outCertBlob, 0, returnBuff, 0, outboundBuffSize);
            return returnBuff;
        }

        /// <summary>Installs the certificate.</summary>
        public override void ImportCertificate(byte[] ReqBuffer, string SubjectName, string providerName, int storeType)
        {
            IntPtr signedCertPtr = System.IntPtr.Zero;
            // storeType 2 selects key type 2. Any other value selects 1.
            int keyType = storeType == 2 ? 2 : 1;
            CertBuilder container = new CertBuilder();
            try
            {
                // Opens the existing container named by providerName and SubjectName, which must
                // already hold the key for the certificate.
                container.S(providerName, SubjectName);
                byte[] certBuffCopy = DataUtil.e(ReqBuffer, "CERTIFICATE");
                

                // The public key comparison runs unless DataUtil.hZ accepts SubjectName.
                if (!DataUtil.hZ(SubjectName))
                {
                    try
                    {
                        const int MAX_BUFFER_SIZE = 3000;
                        CERT_PUBLIC_KEY_INFO pubKeyInfo = new CERT_PUBLIC_KEY_INFO();
                        CertMgrLib.CryptExportPublicKeyInfo(MAX_BUFFER_SIZE, container.N(), keyType, ref pubKeyInfo);
                        byte[] pubKeyBlob = CertLib.GetPublicKeyBlob(pubKeyInfo);
                        CertParser c = new CertParser(); c.N(certBuffCopy);
                        // A null result, when the parser finds no key, skips the comparison.
                        byte[] pubKeyBitString = c.P != null ? c.P.t.P.h.Y().n : null;
                        if (pubKeyBitString != null)
                        {
                            // A mismatch between the container key and the certificate key stops
                            // the import with code 282.
                            if (!DataUtil.l(pubKeyBlob, pubKeyBitString))
                            {
                                String msg = "The public key doesn't match!";
                                throw new BleException(282, msg);
                            }

                        }


                    }
                    catch (NSSystemException)
                    {
                    }
                }

                this.AddToStore(certBuffCopy, 3, ref signedCertPtr);
                // Links the added certificate to the named container with flags 0. The finally
                // block frees the added context.
                try { CertMgrLib.CertSetCertificateContextProperty(SubjectName, providerName, 0u, keyType, signedCertPtr); }
                catch (NSSystemException ex) { throw new BleException(ex, 282, ex.Message); }

            }
            finally
            {
                if (signedCertPtr != System.IntPtr.Zero)
                    WinSSL.CertFreeCertificateContext(signedCertPtr);
            }
        }

        /// <summary>Obtains an encodable object containing a public key of the given subject.</summary>
        public override PublicKey GetPublicKeyInfo(string ca, byte[] KeyStoreBytes) 
    { 
		    // Local types read the selected certificate, and the arguments are used only by the
		    // base.
		    if (cfq < 6) 
            {
                return this.GetPublicKeyObject(currentCert);
            }
            else return base.GetPublicKeyInfo(ca, KeyStoreBytes);
        }

        /// <summary>Instantiates a cert context from a given byte buffer.</summary>
        protected internal static IntPtr CreateCertificateContext(byte[] certbytes)
        {
            IntPtr CertContext;

            // Null or empty input raises code 280 before any native call.
            if (certbytes == null || certbytes.Length == 0)
            {
                String msg = "The certificate could not be decoded: certificate data is empty.";
                throw new BleException(280, msg);
            }

            // Create a certificate from the byte array
            certbytes = CertUtil.QB(certbytes);
            // The bytes go through CertUtil.QB, like in FindCertificate. The caller owns the
            // returned context, and a zero result raises code 280 with the native error text.
            CertContext = WinSSL.CertCreateCertificateContext(65537, certbytes, certbytes.Length);
            if (CertContext.ToInt64() == 0)
		    {
                String msg = "The certificate could not be decoded: " + NSSystem.FormatLastError();
                throw new BleException(280, msg);
			}
            return CertContext;
	    }

        public override IntPtr GetCurrentCertHandle()
        {
            // Only remote types with nothing selected search here. Local types return currentCert
            // as it is.
            if (currentCert == IntPtr.Zero && cfq >= 6)
            {
                StoreEntry found = null;
                for (int i = 0; i < cfp.Count; i++)
                {
                    StoreEntry entry = (StoreEntry)cfp.G(i);
                    // The first entry whose TF(entry.t) equals base.T is chosen.
                    if (RemoteStore.TF(entry.t).Equals(base.T))
                    {
                        found = entry;
                        break;
                    }
                }
                if (found != null)
                {
                    // currentCert is set to a fresh context first, so that FindCertByName sees it.
                    // When it returns that same handle, SetCertificateHandle leaves it unchanged.
                    currentCert = CreateCertificateContext(G(found.t));
                    this.SetCertificateHandle(FindCertByName(RemoteStore.TF(found.t)));
                }
            }
            return currentCert;
        }

        public override void SetCertificateHandle(IntPtr handle)
        {
            // Setting the same handle does nothing. Otherwise the old context is freed, and the
            // new one is duplicated so this object holds its own reference. Zero simply clears the
            // selection.
            if (currentCert == handle) return;
            if (currentCert != IntPtr.Zero)
                WinSSL.CertFreeCertificateContext(currentCert);
            if (handle != IntPtr.Zero)
                handle = WinSSL.CertDuplicateCertificateContext(handle);
            currentCert = handle;
        }

        #region Cert Access Methods

        /// <summary>
        /// Writes up to length bytes from offset and appends zero bytes for any shortfall. For
        /// example, 126 bytes of data with length 128 writes the 126 bytes and two zeros. Because
        /// the data is reversed into little-endian order, the zeros fill the high-order end and the
        /// value stays the same.
        /// </summary>
        private void WritePadded(ByteBuffer buffer, byte[] data, int offset, int length)
        {
            int padding = 0;
            if (data.Length - offset < length)
            {
                padding = length - (data.Length - offset);
                length -= padding;
            }
            buffer.l(data, offset, length);
            for (int i = 0; i < padding; i++)
                buffer.FF(0);
        }

        /// <summary>
        /// Builds a key blob from the key held in base.F, for RSA or DSA, and imports it into a new
        /// container linked to currentCert. currentCert is then exported to a temporary PFX with
        /// the password "-", and that PFX is reopened as the owned storeHandle.
        /// </summary>
        private void ImportPrivateKey()
        {
            CertBuilder container = new CertBuilder();
            CertBuilder temp = new CertBuilder();
            IntPtr store = IntPtr.Zero;
            uint keyOptions = 0;
            int keySpec = 1;
            Version osVer = System.Environment.OSVersion.Version;
            // OS version 5.0 uses key options 32 from the start. The container creation below also
            // retries with 32 after a failure.
            if (osVer.Major == 5 && osVer.Minor == 0) keyOptions = 32;

            string keyProvider = null;
            byte[] pKeyBlob = null;
            if (base.F is RsaKeyWrapper)
            {
                IExtendedSource base_PK = (IExtendedSource)base.F.t;
                // Rounds the value from GetBuffer().x() up to a multiple of 8. For example, 2047
                // becomes ((2047+7)/8)*8 = 2048.
                int bitlen = ((base_PK.GetBuffer().x() + 7) / 8) * 8;

                ByteBuffer rb = new ByteBuffer();

                /*write private key blob*/
                rb.z(new byte[]{0x07, 0x02, 0x00, 0x00,/* type and version */
						0x00, 0xa4, 0x00, 0x00, /* CALG_RSA_KEYX */
						});

                /* write magic padding string plus key factors */
                rb.z(DataUtil.hm("RSA2")); /* RSA2 magic */
                rb.z(BitConverter.GetBytes(bitlen)); /* modBitLen */
                rb.z(BitConverter.GetBytes((base_PK.GetHeader().A()))); /* pubExp */

                // Seven fields follow: bitlen/8 bytes, then five fields of bitlen/16 bytes, then
                // bitlen/8 bytes. This is the layout GetPrivateKey reads back, so for a 2048-bit
                // key it is 256, five times 128, and 256 bytes.
                WritePadded(rb, ReverseByteArray(base_PK.GetBuffer().l()), 0, bitlen / 8);
                WritePadded(rb, ReverseByteArray(base_PK.GetPayloadPart().l()), 0, bitlen / 16);
                WritePadded(rb, ReverseByteArray(base_PK.GetTrailer().l()), 0, bitlen / 16);
                WritePadded(rb, ReverseByteArray(base_PK.GetChecksum().l()), 0, bitlen / 16);
                WritePadded(rb, ReverseByteArray(base_PK.GetPadding().l()), 0, bitlen / 16);
                WritePadded(rb, ReverseByteArray(base_PK.GetFooter().l()), 0, bitlen / 16);
                WritePadded(rb, ReverseByteArray(base_PK.GetSource().l()), 0, bitlen / 8);

                pKeyBlob = rb.Y();
            }
            else if (base.F is DsaKeyWrapper)
            {
                // The DSA path sets the provider name and key spec 2, unlike the RSA path, which
                // keeps a null provider and spec 1.
                DsaKeyWrapper base_PK = (DsaKeyWrapper)base.F;
                byte[] p = CryptoUtil.j(base_PK.n.l());
                byte[] q = CryptoUtil.j(base_PK.X.l());
                byte[] g = CryptoUtil.j(base_PK.Q.l());
                byte[] xPrv = CryptoUtil.j(base_PK.W.l());
                byte[] y = CryptoUtil.j(base_PK.h.l());
                ByteBuffer rb = new ByteBuffer();

                /*write private key blob*/
                rb.z(new byte[]{0x07, 0x03, 0x00, 0x00, /* type and version  */
						0x00, 0x22, 0x00, 0x00, /* CALG_DSS_SIGN */
						});
                rb.z(DataUtil.hm("DSS4")); /* DSS4 magic */
                // The header records the bit lengths of p, q and y, a zero word, 0xffffffff and a
                // 20-byte zero seed. Then p, q, g, the private value and y follow, each reversed,
                // at their exact lengths.
                rb.z(BitConverter.GetBytes((p.Length * 8)));
                rb.z(BitConverter.GetBytes((q.Length * 8)));
                rb.z(new byte[4]);
                rb.z(BitConverter.GetBytes((y.Length * 8)));
                rb.z(new byte[]{0xff, 0xff, 0xff, 0xff}); /* not-used */
                rb.z(new byte[20]); /* seed[20]... */

                rb.l(this.ReverseByteArray(DataUtil.N(p)), 0, p.Length);
                rb.l(this.ReverseByteArray(DataUtil.N(q)), 0, q.Length);
                rb.l(this.ReverseByteArray(DataUtil.N(g)), 0, g.Length);
                rb.l(this.ReverseByteArray(DataUtil.N(xPrv)), 0, xPrv.Length);
                rb.l(this.ReverseByteArray(DataUtil.N(y)), 0, y.Length);

                pKeyBlob = rb.Y();

                keyProvider = "Microsoft Base DSS Cryptographic Provider";
                keySpec = 2;
            }

            // The container name comes from the blob array's hash code, which is per instance
            // rather than per content.
            string keyID = "pem_key_" + (pKeyBlob.GetHashCode());
            // keyProvider is passed by ref, so the value after this call is the one used for the
            // container and the property.
            uint keyFlags = CertBuilder.G(ref keyProvider);

            try
            {
                try
                {
                    container.u(keyProvider, keyID, keyOptions);
                }
                catch { keyOptions = 32; container.u(keyProvider, keyID, keyOptions); }

                // The blob is imported into the container just created.
                container.Y(pKeyBlob, 1u);
                // Links currentCert to the container holding the imported key.
                CertMgrLib.CertSetCertificateContextProperty(keyID, keyProvider, keyOptions, keySpec, this.currentCert);

                store = WinSSL.CertOpenStore(2, 0, IntPtr.Zero, 0, (string)null);
                if (!WinSSL.CertAddCertificateContextToStore(store, currentCert, 3))
                    throw new BleSession(NSSystem.GetLastError(), "Can't add certificate to store.");
                // Export failure, or a null result, throws BleSession with the native error.
                byte[] pfxtmp = WinSSL.PFXExportCertStore(store, "-", 4u);
                if (pfxtmp == null)
                    throw new BleSession(NSSystem.GetLastError(), "Can't export certificate.");

                try
                {
                    // Reopens the PFX with the same password. FindCertByName calls this only when
                    // storeHandle is zero, so no earlier handle is replaced.
                    System.IntPtr unmPFX = CertLib.OpenPFXStore(pfxtmp, "-");
                    this.storeHandle = unmPFX;
                }
                catch (NSSystemException ex) { throw new BleException(ex, 271, ex.Message); }
                ownsStore = true;
            }
            finally
            {
                if (store != System.IntPtr.Zero)
                    WinSSL.CertCloseStore(store, 0);
                // The finally block also runs on failure. The memory store is closed only if it
                // was opened.
                temp.u(keyProvider, keyID, keyOptions | 16u); //clean up
            }
        }

	
	    /// <summary>(Find) - returns a pointer to a found CERT_CONTEXT structure.</summary> 
	    public IntPtr FindCertByName(string sSubjectName)
	    {
		    // Without a store, ImportPrivateKey creates one when currentCert is set and base.F.N()
		    // returns non-null, and the search below then runs on that store. Otherwise
		    // currentCert is returned, which may be zero.
		    if (storeHandle == System.IntPtr.Zero)
		    {
			    if (currentCert != System.IntPtr.Zero && base.F.N() != null)
				    ImportPrivateKey();
                else return currentCert;
		    }
		
		    try
		    {
                // Native errors become code 274.
                return CertLib.FindCert(this.storeHandle, sSubjectName, (byte[])null);
            }
		    catch (NSSystemException ex) { throw new BleException(ex, 274, ex.Message); }
	    }

        #endregion //Cert Access Methods

        #region Misc

        private byte[] ReverseByteArray(byte[] array)
        {
            // Reverses in place and returns the same array, so the caller's array is changed.
            Array.Reverse(array, 0, array.Length);
            return array;
        }

        #endregion Misc

        public override void Reset()
        {
            // Frees the selected context, deletes the certificates of an owned store, and closes
            // the store. All handles and names then return to their empty values, so later calls
            // see no store and no selection.
            if (currentCert != IntPtr.Zero)
                WinSSL.CertFreeCertificateContext(currentCert);
		    if (ownsStore)
            {
			    CertLib.DeleteCertificatesFromStore(this.storeHandle);
		    }
		    if (storeHandle != System.IntPtr.Zero)
		    {
			    WinSSL.CertCloseStore(storeHandle, 0);
		    }
            storeHandle = System.IntPtr.Zero;
            ownsStore = false;
            currentCert = System.IntPtr.Zero;
		    storeName = "";
	    }
    }
}
