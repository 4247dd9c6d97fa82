/*
 * Routes hash, keyed-hash, RSA, DSA, EdDSA, symmetric-cipher, random-number and PBKDF2 requests to
 * one of several engine classes. The engine is chosen from a provider code (0, 1 or 2) and from
 * the flag read by IsFipsMode. Each CryptoFacade instance holds one engine in an untyped field
 * plus a numeric algorithm id. An Initialize or Set method must run first to create the engine;
 * the matching Update, Sign, Verify, Encrypt or Finalize methods then cast it back to the
 * interface they need. Name lookups turn algorithm names into ids, and those ids drive validation,
 * key and IV length checks, size tables and ResetAlgorithm. Static helpers run one-shot work on
 * fresh instances, three shared static instances back the random functions, and DsaEngine and
 * EdDsaEngine forward the signer interfaces to DsaCore and EdDsaCore.
 */
using System;
using System.Globalization;
using System.Security.Cryptography;
using nsoftware.IPWorksBLE;
namespace nsoftware.IPWorksBLE.Cryptography {
	
	/// <summary>
	/// Holds at most one engine at a time. Each Initialize or Set call replaces both engine and
	/// algorithmId, so an instance switched from hashing to RSA loses its hash state. Methods that
	/// use engine must follow the call that set it, or the cast accessors fail.
	/// </summary>
	internal sealed class CryptoFacade
	{
		/// <summary>
		/// Value -1 means nothing is set yet (see IsUninitialized). 17 is RSA, 18 DSA and 22 EdDSA.
		/// Hash ids run from 23 to 45 and keyed-hash ids from 46 to 52, and 54 marks the random
		/// generator. Symmetric ids 0 to 16 share the field, and ResetAlgorithm branches on these
		/// ranges.
		/// </summary>
		private System.Int32 algorithmId;
		/// <summary>
		/// Typed only as object because it holds whichever engine the last Initialize or Set call
		/// created; the private accessors below cast it to the interface each operation needs.
		/// </summary>
		private System.Object engine;
	
		/// <summary>
		/// Each accessor is a plain cast of engine. Calling one that does not match the stored
		/// engine throws InvalidCastException. While engine is still null the cast yields null, and
		/// the following member call throws NullReferenceException.
		/// </summary>
		private IChainedBuffer Hasher() { return (IChainedBuffer)engine; }
		private IBlockTransform KeyedHasher() { return (IBlockTransform)engine; }
		private IRsaCipher RsaCipher() { return (IRsaCipher)engine; }
		private IDsaSigner DsaSigner() { return (IDsaSigner)engine; }
		private ICryptoProvider EdDsaProvider() { return (ICryptoProvider)engine; }
		private ICipherEngine CipherEngine() { return (ICipherEngine)engine; }
		private System.Security.Cryptography.RandomNumberGenerator RandomGenerator() { return (System.Security.Cryptography.RandomNumberGenerator)engine; }
	    /// <summary>
	    /// The -1 marks a fresh instance, which lets FillRandomBytes tell when a shared static
	    /// instance still needs InitializeRandom.
	    /// </summary>
	    public CryptoFacade() { algorithmId = -1; engine = null; }
		public bool IsUninitialized() { return algorithmId == -1; }
		/// <summary>
		/// Puts the current engine back into a reusable state according to the id range. Hash
		/// engines are Reset, keyed-hash engines get Finish, and RSA, DSA and EdDSA engines clear
		/// their keys or state. Ids outside these cases, such as symmetric ids, 54 or -1, do
		/// nothing. A CryptographicException from the engine is swallowed, so callers cannot tell
		/// whether the reset worked.
		/// </summary>
		public void ResetAlgorithm() {
			try {
				if (algorithmId == 17) this.RsaCipher().Reset(); //RSA
					else if (algorithmId == 18) this.DsaSigner().ClearKeys();//DSA
					else if (algorithmId == 22) this.EdDsaProvider().Reset();//EdDSA
					else if (algorithmId >= 23 && algorithmId <= 45) { //Hash
						Hasher().Reset();
					}
					else if (algorithmId >= 46 && algorithmId <= 52) {//KeyedHash
						this.KeyedHasher().Finish();
					} 
			}
			catch(CryptographicException) {
			}
		}
		/// <summary>
		/// Both flags are read from static fields of EmptyBytes on every call; IsCngProvider is
		/// true only when EmptyBytes.crj equals 1.
		/// </summary>
		public static bool IsFipsMode() { return EmptyBytes.crk; }
		public static bool IsCngProvider() { return EmptyBytes.crj == 1; }
	
		/// <summary>
		/// One-shot hash on a fresh instance: initialize, feed data as the final chunk, then read
		/// the result. Any exception, including one for an unsupported name, is rethrown wrapped in
		/// a BleException.
		/// </summary>
		public static byte[] ComputeHash(System.String algorithm, byte[] data) {
			CryptoFacade hash = new CryptoFacade();
			try {
				hash.InitializeHash(algorithm);
				hash.UpdateHash(data, true);
				return hash.FinalizeHash();
			} 
			catch(System.Exception ex) {
				throw new BleException(ex);
			}
		}
	
		public byte[] FinalizeHash() { return Hasher().Snapshot(); }
		/// <summary>
		/// Every convenience overload in this class maps providers the same way. When IsCngProvider
		/// is true it passes provider 2, the branch commented Managed; otherwise it passes 0.
		/// Provider 1 is reached only through the WithProvider forms.
		/// </summary>
		public void InitializeHash(string algorithm) { InitializeHashWithProvider(algorithm, IsCngProvider() ? 2 : 0); }
		/// <summary>
		/// Validation runs before anything is created, so an unsupported name leaves engine and
		/// algorithmId untouched. Provider 1 is tested before the FIPS flag, so it gets the CNG
		/// engine even in FIPS mode; otherwise FIPS forces the managed engine. Example: ("SHA-256",
		/// 2) lower-cases to "sha-256", gets id 25, passes validation and creates
		/// ManagedHashEngine.
		/// </summary>
		public void InitializeHashWithProvider(System.String algorithm, int provider) {
			String name = algorithm.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			this.ValidateHashAlgorithm(name, provider);
			algorithmId = GetHashAlgorithmId(name);
			if(provider == 1) { engine = new CngHashEngine(); } //CNG
			else if (IsFipsMode() || (provider == 2)) { engine = new ManagedHashEngine(); } //Managed
			else if (provider == 0) { engine = new LegacyHashEngine(); } //CAPI
			else { throw new System.Security.Cryptography.CryptographicException("Unsupported provider."); }
			Hasher().SetLabel(name);
		}
	
		/// <summary>
		/// Reuses an already initialized instance. ResetAlgorithm discards earlier input first,
		/// then data is hashed as a single final chunk; InitializeHash must have run before.
		/// </summary>
		public byte[] HashBytes(byte[] data) { this.ResetAlgorithm(); this.UpdateHash(data, true);	return this.FinalizeHash(); }
		/// <summary>
		/// Passes the whole array, so a null data throws NullReferenceException on data.Length
		/// before the engine is reached.
		/// </summary>
		public void UpdateHash(byte[] data, bool final) { this.UpdateHashRange(data, 0, data.Length, final); }
		public void UpdateHashRange(byte[] data, int offset, int count, bool final) { Hasher().Append(data, offset, count, final); }
		/// <summary>
		/// Unknown names are rejected in every mode. In FIPS mode only ids 23, 25, 30 and 27 pass.
		/// Otherwise provider 2 also allows md5 (24), and other providers accept any known id,
		/// leaving the rest to the engine.
		/// </summary>
		private void ValidateHashAlgorithm(System.String algorithm, int provider) {
			int id = GetHashAlgorithmId(algorithm);
			if(id == -1) {
				throw new System.Security.Cryptography.CryptographicException("Could not create hash algorithm: \"" + algorithm + "\" not supported.");
			}
			if(IsFipsMode()) {
				if(id != 23 && id != 25 && id != 30 && id != 27) { //only sha1, sha256, sha384, sha512
					throw new System.Security.Cryptography.CryptographicException("Hash algorithm \"" + algorithm + "\" is not supported in FIPS compliance mode.");
				}
			}
			else if(provider == 2) { //managed
				if(id != 23 && id != 25 && id != 30 && id != 27 && id != 24) { //only sha1, sha256, sha384, sha512, md5.
					throw new System.Security.Cryptography.CryptographicException("Could not create hash algorithm: \"" + algorithm + "\" not supported.");
				}
			}
	    } 
		/// <summary>
		/// GetHashAlgorithmId lower-cases the name, so "SHA-384" maps to id 30 and a size of 48. An
		/// unknown name gives id -1 and therefore -1.
		/// </summary>
		public static int GetHashSizeByName(System.String algorithm) { return GetHashSize(GetHashAlgorithmId(algorithm)); }
		/// <summary>
		/// Output length in bytes per hash id, with -1 for any id not listed. Example: id 25
		/// (sha256) returns 32 and id 23 (sha1) returns 20.
		/// </summary>
		public static int GetHashSize(int id) { switch(id) {
				case 23: return 20;
				case 24:
				case 32:
				case 33: return 16;
				case 25:
				case 29:
				case 36:
				case 39:
				case 42: return 32;
				case 26: 
				case 28:
				case 35: 
				case 41: return 28;
				case 27: 
				case 38:
				case 40: 
				case 44: return 64;
				case 30:
				case 37:
				case 43: return 48;
				case 31: return 20;
				case 34: return 36;
				case 45: return 64;
				default: return -1;
			} 
		}
		/// <summary>
		/// Keyed-hash counterpart of ComputeHash: the same one-shot pattern on a fresh instance,
		/// with every exception wrapped in a BleException.
		/// </summary>
		public static byte[] ComputeKeyedHash(System.String algorithm, byte[] key, byte[] data) {
			CryptoFacade hmac = new CryptoFacade();
			try {
				hmac.InitializeKeyedHash(algorithm, key);
				hmac.UpdateKeyedHash(data, true);
				return hmac.FinalizeKeyedHash();
			} 
			catch(System.Exception ex) {
				throw new BleException(ex);
			}
	    }
		public byte[] FinalizeKeyedHash() { return this.KeyedHasher().GetHash(); }
		public void InitializeKeyedHash(System.String algorithm, byte[] key) { this.InitializeKeyedHashWithProvider(algorithm, key, IsCngProvider() ? 2 : 0); }
		/// <summary>
		/// Validation runs first. FIPS or provider 2 selects the managed engine and provider 0 the
		/// default one; any other provider, including 1, throws after algorithmId has already been
		/// set. The key goes to the engine through AddPart, together with the name as passed in,
		/// before any Write.
		/// </summary>
		public void InitializeKeyedHashWithProvider(System.String algorithm, byte[] key, int provider) {
			String name = algorithm.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			this.ValidateKeyedHashAlgorithm(name, provider);
			algorithmId = GetKeyedHashAlgorithmId(name);
			if(IsFipsMode() || (provider == 2)) { engine = new ManagedKeyedHashEngine(); }
			else if(provider == 0) { engine = new DefaultKeyedHashEngine(); }
			else { throw new System.Security.Cryptography.CryptographicException("Unsupported provider."); }
			this.KeyedHasher().AddPart(algorithm, key);
		}
		public void UpdateKeyedHash(byte[] data, bool final) { UpdateKeyedHashRange(data, 0, data.Length, final); }
		public void UpdateKeyedHashRange(byte[] data, int offset, int count, bool final) { this.KeyedHasher().Write(data, offset, count, final); }
		/// <summary>
		/// The id lookup ignores hyphens and case, so "HMAC-SHA256" becomes id 48. In FIPS mode or
		/// with provider 2 only ids 46, 48, 50 and 51 pass. When EmptyBytes.k() is true, an OS
		/// major version of 5 or lower, or Windows CE, also rejects 48, 50 and 51, leaving only 46.
		/// </summary>
		private void ValidateKeyedHashAlgorithm(System.String algorithm, int provider) {
			int id = GetKeyedHashAlgorithmId(algorithm);
			if(id == -1) {
				throw new System.Security.Cryptography.CryptographicException("Could not create keyed hash algorithm: \"" + algorithm + "\" not supported.");
			}
			if(IsFipsMode() || provider == 2) {
				if(id != 46 && id != 48 && id != 50 && id != 51) { //not HMACSHA1, HMACSHA256, HMACSHA384, or HMACSHA512.
					throw new System.Security.Cryptography.CryptographicException("Could not create keyed hash algorithm: \"" + algorithm + "\" not supported.");
				}
				//.Net XP
				if(EmptyBytes.k()) {
					if((Environment.OSVersion.Version.Major <= 5 || Environment.OSVersion.Platform == PlatformID.WinCE) && (id == 48 || id == 51 || id == 50)) {
						throw new System.Security.Cryptography.CryptographicException("Could not create keyed hash algorithm: \"" + algorithm + "\" not supported.");
					}
				}
			}
		}
		public void LoadRsaKeyFromHandle(System.IntPtr handle) {
			LoadRsaKeyFromHandleNamed(handle, "");
		}
		/// <summary>
		/// Always uses CngRsaEngine whatever the FIPS flag or provider, and marks the instance as
		/// RSA before handing the handle and name to it.
		/// </summary>
		public void LoadRsaKeyFromHandleNamed(System.IntPtr handle, string name) {
			engine = new CngRsaEngine();
			algorithmId = 17; //RSA
			((CngRsaEngine)engine).T(handle, name);
	    }
		public void SetRsaParameters(System.Security.Cryptography.RSAParameters parameters) { this.SetRsaParametersWithProvider(parameters, IsCngProvider() ? 2 : 0); }
	
		/// <summary>
		/// In FIPS mode or with provider 2, a key that has P and Q but lacks any of DP, DQ or
		/// InverseQ goes to CngRsaEngine; every other key goes to ManagedRsaEngine. Other providers
		/// get DefaultRsaEngine. Example: a public key with only Modulus and Exponent has null P,
		/// so it uses ManagedRsaEngine.
		/// </summary>
		public void SetRsaParametersWithProvider(System.Security.Cryptography.RSAParameters parameters, int provider) {
			algorithmId = 17; //RSA
			if(IsFipsMode() || provider == 2) {
				if( parameters.P != null && parameters.Q != null && (parameters.DP == null || parameters.DQ == null || parameters.InverseQ == null) ) engine = new CngRsaEngine();
				else engine = new ManagedRsaEngine();
			}
			else {
				engine = new DefaultRsaEngine();
			}
			this.RsaCipher().SetParameters(parameters);
		}
		/// <summary>
		/// FIPS checks run in this order: modulus size read from the current engine, then the hash
		/// name list, then EnsureCngRsa for PSS or any hash other than SHA1. It throws only if that
		/// switch to a CNG engine is impossible. Outside FIPS mode the engine signs with no checks
		/// here.
		/// </summary>
		public byte[] SignWithRsa(byte[] data, System.String hashAlgorithm, bool usePss, System.String parameter, int length) {
			if(IsFipsMode()) {
				if(GetRsaKeySize() < 2048) throw new CryptographicException("RSA error: Could not generate signature: FIPS mode requires that the RSA modulus size for signature generation must be 2048 bits or more, but the size is only " + GetRsaKeySize().ToString() + " bits.");
				ValidateRsaHashName(hashAlgorithm);
				if(usePss || hashAlgorithm.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Equals("SHA1") == false) {
					if(!EnsureCngRsa()) {
						if(usePss) throw new System.Security.Cryptography.CryptographicException("RSA error: RSA PSS is not supported in FIPS mode.");
						else throw new System.Security.Cryptography.CryptographicException("RSA error: The RSA hash algorithm is not supported in .NET FIPS mode. Only SHA1 is supported.");
					}
				}
			} 
			return this.RsaCipher().Sign(data, hashAlgorithm, usePss, parameter, length);
		}
		/// <summary>
		/// Uses the same FIPS gate as SignWithRsa but has no key-size minimum, so verification
		/// accepts keys below 2048 bits.
		/// </summary>
		public bool VerifyRsaSignature(byte[] data, byte[] signature, System.String hashAlgorithm, bool usePss, System.String parameter, int length, bool option) {
			if(IsFipsMode()) {
				ValidateRsaHashName(hashAlgorithm);
				if(usePss || hashAlgorithm.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Equals("SHA1") == false) {
					if(!EnsureCngRsa()) {
						if(usePss) throw new System.Security.Cryptography.CryptographicException("RSA error: RSA PSS is not supported in FIPS mode.");
						else throw new System.Security.Cryptography.CryptographicException("RSA error: The RSA hash algorithm is not supported in .NET FIPS mode. Only SHA1 is supported.");
					}
				}
			}
			return this.RsaCipher().Verify(data, signature, hashAlgorithm, usePss, parameter, length, option);
		}
		/// <summary>
		/// Counts bytes from the first nonzero byte and rounds that count up to a multiple of 8
		/// before converting to bits. Example: 257 bytes with one leading zero give length 256,
		/// (256+7)/8*8 = 256, and times 8 = 2048. A 255-byte modulus also gives 2048, because 262/8
		/// truncates to 32. If every byte is zero, the loop never breaks and the full length is
		/// used.
		/// </summary>
		public static int GetRsaModulusBits(System.Security.Cryptography.RSAParameters parameters) {
			int length = parameters.Modulus.Length;
			for(int index = 0; index < length; index++) {
				if(parameters.Modulus[index] != 0) {
					length -= index;
					break;
				}
			}
			return ((length + 7) / 8 * 8) * 8;
		}
		/// <summary>
		/// Reads the parameters back from the RSA engine, so SetRsaParameters or a handle load must
		/// come first.
		/// </summary>
		public int GetRsaKeySize() { return GetRsaModulusBits(this.RsaCipher().GetParameters()); }
		/// <summary>
		/// Returns true at once if the engine is already CngRsaEngine. Otherwise, when
		/// EmptyBytes.k() is true, it copies the current key into a new CngRsaEngine and replaces
		/// engine with it, so later calls on this instance use that engine. When k() is false, the
		/// engine is left alone and false is returned.
		/// </summary>
		private bool EnsureCngRsa() {
			if(this.engine is CngRsaEngine) return true;
			else {
				if(EmptyBytes.k()) { //Only convert on Windows.
					CngRsaEngine cng = new CngRsaEngine();
					cng.SetParameters(this.RsaCipher().GetParameters());
					engine = cng;
					return true;
				}
				return false;
			}
		}
		public static System.Security.Cryptography.RSAParameters GenerateRsaParameters(int keySize) { return GenerateRsaParametersWithProvider(keySize, IsCngProvider() ? 2 : 0); }
		/// <summary>
		/// FIPS or provider 2 generate with ManagedRsaEngine and anything else with
		/// DefaultRsaEngine; unlike the instance setters, no provider value throws here.
		/// </summary>
		public static System.Security.Cryptography.RSAParameters GenerateRsaParametersWithProvider(int keySize, int provider) {
			if(IsFipsMode() || provider == 2) {
				ManagedRsaEngine managed = new ManagedRsaEngine();
				return managed.GenerateParameters(keySize);
			}
			else {
				DefaultRsaEngine legacy = new DefaultRsaEngine();
				return legacy.GenerateParameters(keySize);
			}
		}
		/// <summary>
		/// Null or empty names pass without a check. The comparison upper-cases first, so "sha256"
		/// passes and "MD5" throws.
		/// </summary>
		public static void ValidateRsaHashName(string algorithm) {
			if(algorithm == null || algorithm.Length == 0) return;
			algorithm = algorithm.ToUpper(System.Globalization.CultureInfo.InvariantCulture);
			if(algorithm.Equals("SHA1") || algorithm.Equals("SHA256") || algorithm.Equals("SHA384") || algorithm.Equals("SHA512") || algorithm.Equals("RAW")) return;
			throw new System.Security.Cryptography.CryptographicException("RSA error: The hash algorithm is not supported in FIPS mode: " + algorithm);
		}
		public void SetDsaParameters(System.Security.Cryptography.DSAParameters parameters) { this.SetDsaParametersWithProvider(parameters, IsCngProvider() ? 2 : 0); }
		/// <summary>
		/// FIPS or provider 2 select DsaProvider and any other provider selects DsaEngine; the key
		/// is then loaded into the chosen engine.
		/// </summary>
		public void SetDsaParametersWithProvider(System.Security.Cryptography.DSAParameters parameters, int provider) {
			algorithmId = 18; //DSA
			if(IsFipsMode() || provider == 2) {
				engine = new DsaProvider();
			}
			else {
				engine = new DsaEngine();
			}
			this.DsaSigner().SetParameters(parameters);
		}
		/// <summary>
		/// In FIPS mode signing accepts only 2048- or 3072-bit keys as computed by GetDsaKeySize,
		/// while verification below also allows 1024.
		/// </summary>
		public byte[] SignDsa(byte[] data, System.String hashAlgorithm, int option) {
			if(IsFipsMode() && GetDsaKeySize() != 2048 && GetDsaKeySize() != 3072) {
				throw new CryptographicException("DSA error: Could not generate signature: FIPS mode requires that the DSA key size for signature generation must be 2048 or 3072 bits, but the size is " + GetDsaKeySize().ToString() + " bits.");
			}
			return this.DsaSigner().SignData(data, hashAlgorithm, option);
		}
		public bool VerifyDsaSignature(byte[] data, byte[] signature, System.String hashAlgorithm) {
			if(IsFipsMode() && GetDsaKeySize() != 1024 && GetDsaKeySize() != 2048 && GetDsaKeySize() != 3072) {
				throw new CryptographicException("DSA error: Could not verify signature: FIPS mode requires that the DSA key size for signature verification must be 1024, 2048 or 3072 bits, but the size is " + GetDsaKeySize().ToString() + " bits.");
			}
			return this.DsaSigner().VerifyData(data, signature, hashAlgorithm);
		}
		/// <summary>
		/// Converts the byte length of P to bits, adds 8, and rounds down to a multiple of 64.
		/// Example: a 257-byte P with one leading zero gives (2056+8)/64 = 32, and times 64 = 2048.
		/// A 128-byte P gives 1024.
		/// </summary>
		public int GetDsaKeySize() {
			return ((this.DsaSigner().GetParameters().P.Length * 8 + 8) / 64 * 64);
		}
		public static System.Security.Cryptography.DSAParameters GenerateDsaParameters(int keySize) { return GenerateDsaParametersWithProvider(keySize, IsCngProvider() ? 2 : 0); }
		/// <summary>
		/// Mirrors GenerateRsaParametersWithProvider: DsaProvider for FIPS or provider 2, and
		/// DsaEngine otherwise.
		/// </summary>
		public static System.Security.Cryptography.DSAParameters GenerateDsaParametersWithProvider(int keySize, int provider) {
			if(IsFipsMode() || provider == 2) {
				DsaProvider managed = new DsaProvider();
				return managed.GenerateParameters(keySize);
			}
			else {
				DsaEngine legacy = new DsaEngine();
				return legacy.GenerateParameters(keySize);
			}
		}
		public void LoadEdDsaKeyFromHandle(System.IntPtr handle) {
			LoadEdDsaKeyFromHandleNamed(handle, "");
		}
		/// <summary>
		/// Always creates ManagedEdDsaEngine whatever the FIPS flag or provider, then hands it the
		/// handle and name.
		/// </summary>
		public void LoadEdDsaKeyFromHandleNamed(System.IntPtr handle, string name) {
			engine = new ManagedEdDsaEngine();
			algorithmId = 22; //EdDSA
			((ManagedEdDsaEngine)engine).u(handle, name);
	    }
		public void SetEdDsaKey(EcKeyData key) { this.SetEdDsaKeyWithProvider(key, IsCngProvider() ? 2 : 0); }
		/// <summary>
		/// FIPS or provider 2 use ManagedEdDsaEngine, except that FIPS mode rejects keys for which
		/// key.UU() is true. Provider 1 also uses ManagedEdDsaEngine but rejects keys whose F is 3
		/// or 4. Any other provider uses EdDsaEngine. algorithmId is set to 22 before these checks,
		/// so it stays 22 even when one of them throws.
		/// </summary>
		public void SetEdDsaKeyWithProvider(EcKeyData key, int provider) {
			algorithmId = 22; //EdDSA
			if(IsFipsMode() || provider == 2) {
				if (IsFipsMode() && key.UU()) throw new System.Security.Cryptography.CryptographicException("EdDSA is unsupported in FIPS mode.");
				engine = new ManagedEdDsaEngine();
			}
			else if(provider == 1) {
				if(key.F == 3 || key.F == 4) throw new System.Security.Cryptography.CryptographicException("EdDSA is unsupported in CNG.");
				engine = new ManagedEdDsaEngine();
			}
			else {
				engine = new EdDsaEngine();
			}
			this.EdDsaProvider().SetKey(key);
		}
		public byte[] SignEdDsa(byte[] data) { return this.SignEdDsaWithContext(data, 0); }
		/// <summary>
		/// SetKeySize stores the size on the engine before ComputeHash runs, and the value persists
		/// for later calls on the same engine; SignEdDsa passes 0.
		/// </summary>
		public byte[] SignEdDsaWithContext(byte[] data, int size) { this.EdDsaProvider().SetKeySize(size); return this.EdDsaProvider().ComputeHash(data); }
		public bool VerifyEdDsaData(byte[] data, byte[] signature) { return this.EdDsaProvider().Verify(data, signature); }
		/// <summary>
		/// The plain forms pass prehash false and an empty context to the WithOptions variants.
		/// </summary>
		public byte[] ComputeEdDsaSignature(byte[] data) { return this.ComputeEdDsaSignatureWithOptions(data, false, new byte[0]); }
		public byte[] ComputeEdDsaSignatureWithOptions(byte[] data, bool prehash, byte[] context) { return this.EdDsaProvider().Sign(data, prehash, context); }
		public bool VerifyEdDsaSignature(byte[] data, byte[] signature) { return this.VerifyEdDsaSignatureWithOptions(data, signature, false, new byte[0]); }
		public bool VerifyEdDsaSignatureWithOptions(byte[] data, byte[] signature, bool prehash, byte[] context) { return this.EdDsaProvider().VerifyDetached(data, signature, prehash, context); }
	
		public static EcKeyData GenerateEdDsaKey(int curve) { return GenerateEdDsaKeyWithProvider(curve, IsCngProvider() ? 2 : 0); }
		/// <summary>
		/// Checks the same codes 3 and 4 that SetEdDsaKeyWithProvider checks: FIPS mode and
		/// provider 1 both reject them. Other curves go to ManagedEdDsaEngine for FIPS mode or
		/// providers 2 and 1, and to EdDsaEngine for any other provider.
		/// </summary>
		public static EcKeyData GenerateEdDsaKeyWithProvider(int curve, int provider) {
			if(IsFipsMode() || provider == 2) {
				if (IsFipsMode() && (curve == 3 || curve == 4)) throw new System.Security.Cryptography.CryptographicException("EdDSA is unsupported in FIPS mode.");
				ManagedEdDsaEngine managed = new ManagedEdDsaEngine();
				return managed.GenerateKey(curve);
			}
			else if(provider == 1) {
				if(curve == 3 || curve == 4) throw new System.Security.Cryptography.CryptographicException("EdDSA is unsupported in CNG.");
				ManagedEdDsaEngine cng = new ManagedEdDsaEngine();
				return cng.GenerateKey(curve);
			}
			else {
				EdDsaEngine legacy = new EdDsaEngine();
				return legacy.GenerateKey(curve);
			}
		}
		public void InitializeSymmetric(System.String algorithm, byte[] key, byte[] iv, bool encrypt, System.Security.Cryptography.CipherMode mode, System.Security.Cryptography.PaddingMode padding) { this.InitializeSymmetricWithProvider(algorithm, key, iv, encrypt, mode, padding, IsCngProvider() ? 2 : 0, ""); }
		/// <summary>
		/// Order matters: name validation, id lookup, key and IV length checks, and only then
		/// engine creation, so a bad size throws before any engine exists. An empty key skips the
		/// key check. The IV check is skipped for an empty IV, ECB mode and AES-GCM (id 15).
		/// Example: "AES" with a 24-byte key gives 192 bits, which is inside 128 to 256 and a
		/// multiple of 64, so it passes. In FIPS mode the FIPS engine is used whatever the
		/// provider.
		/// </summary>
		public void InitializeSymmetricWithProvider(System.String algorithm, byte[] key, byte[] iv, bool encrypt, System.Security.Cryptography.CipherMode mode, System.Security.Cryptography.PaddingMode padding, int provider, System.String options) {
			String name = algorithm.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			this.ValidateSymmetricAlgorithm(name, provider, mode, padding, options);
			algorithmId = GetSymmetricAlgorithmId(name);
			if (key.Length != 0 && IsValidKeyLength(algorithmId, key.Length * 8) == false) {
				throw new System.Security.Cryptography.CryptographicException("Specified key is not a valid size for this algorithm.");
			}
			if(iv.Length != 0 && mode != System.Security.Cryptography.CipherMode.ECB && algorithmId != 15 && IsValidIvLength(algorithmId, iv.Length*8) == false) {
				throw new System.Security.Cryptography.CryptographicException("Specified initialization vector (IV) does not match the block size for this algorithm.");
			}
			if(IsFipsMode()) {
				engine = new FipsSymmetricEngine();
			}
			else if(provider == 2) {
				engine = new ManagedSymmetricEngine();
			}
			else if(provider == 0) {
				engine = new DefaultSymmetricEngine();
			}
			else if(provider == 1) {
				engine = new CngSymmetricEngine(); //CNG
			}
			else {
				throw new System.Security.Cryptography.CryptographicException("Unsupported provider.");
			}
			CipherEngine().Initialize(name, key, iv, encrypt, mode, padding, options);
		}
		/// <summary>
		/// This call and the nonce and block calls below require InitializeSymmetric first; final
		/// is passed to the engine unchanged.
		/// </summary>
		public byte[] EncryptSymmetric(byte[] data, int offset, int count, bool final) { return CipherEngine().Encrypt(data, offset, count, final); }
		public byte[] DecryptSymmetric(byte[] data, int offset, int count, bool final) { return CipherEngine().Decrypt(data, offset, count, final); }
		public void SetSymmetricNonce(byte[] nonce, int offset, byte[] data) { this.SetSymmetricNonceWithOptions(nonce, offset, data, false); }
		/// <summary>
		/// Only the FIPS engine with AES-GCM enforces a 12-byte nonce here; other engines receive a
		/// nonce of any length.
		/// </summary>
		public void SetSymmetricNonceWithOptions(byte[] nonce, int offset, byte[] data, bool final) {
			if(CipherEngine() is FipsSymmetricEngine && algorithmId == 15 && nonce.Length != 12) {
				throw new System.Security.Cryptography.CryptographicException("Invalid IV size: Windows CNG requires that the IV size for AES-GCM must be 96 bits.");
			}
			CipherEngine().TransformBlock(nonce, offset, data, final);
		}
		/// <summary>
		/// Forwards to the engine's DecryptBlock.
		/// </summary>
		public byte[] TransformSymmetricBlock(byte[] data, int offset, int count, bool final) { return CipherEngine().DecryptBlock(data, offset, count, final); }
		/// <summary>
		/// Outside FIPS mode every id is allowed. In FIPS mode only 0 and 15 pass, plus 2 when
		/// EmptyBytes.crl is true, which matches IsLegacyCipherAllowed.
		/// </summary>
		public static bool IsAllowedInCurrentMode(int algorithm) {
			if((CryptoFacade.IsFipsMode() && algorithm != 0 && algorithm != 15 && (algorithm != 2 || EmptyBytes.crl == false))) { //AES supported in FIPS mode.
				return false;
			}
			return true;
		}
		/// <summary>
		/// In FIPS mode the id must be 0, 15, or 2 with IsLegacyCipherAllowed true. CTS and OFB
		/// modes are refused, and OFB with "FeedbackSize=8" in options only gets a different
		/// message. With provider 2, ids 0, 1, 2, 3, 4, 7, 8, 15 and 16 pass and the rest throw.
		/// Other providers get only the unknown-name check.
		/// </summary>
		private void ValidateSymmetricAlgorithm(System.String algorithm, int provider,  System.Security.Cryptography.CipherMode mode, System.Security.Cryptography.PaddingMode padding, System.String options) {
			int id = GetSymmetricAlgorithmId(algorithm);
			if(id == -1) {
				throw new System.Security.Cryptography.CryptographicException("Could not create symmetric algorithm: \"" + algorithm + "\" not supported.");
			}
			if(CryptoFacade.IsFipsMode()) {
				if(!(id == 0 || id == 15 || id == 2 && CryptoFacade.IsLegacyCipherAllowed())) { //Only AES, 3DES, and AES-GCM are supported in FIPS mode.
					throw new CryptographicException("Symmetric algorithm \"" + algorithm + "\" is not supported in FIPS compliance mode.");
				}
				if(mode == System.Security.Cryptography.CipherMode.CTS) {
					throw new System.Security.Cryptography.CryptographicException("CipherMode CTS is not supported in FIPS compliance mode.");
				}
				if(mode == System.Security.Cryptography.CipherMode.OFB && options.Contains("FeedbackSize=8")) {
					throw new System.Security.Cryptography.CryptographicException("CipherMode 8OFB is not supported in FIPS compliance mode.");
				}
				if(mode == System.Security.Cryptography.CipherMode.OFB) {
					throw new System.Security.Cryptography.CryptographicException("CipherMode OFB is not supported in .NET FIPS compliance mode.");
				}
			} 
			else if(provider == 2) { //managed
				switch(id) {
					case 0: //AES
					case 1: //DES
					case 2: //3DES
					case 4: //Blowfish
					case 8: //RC2
					case 7: //RC4
					case 16: //ChaCha20-Poly1305
					case 15: break; //AES-GCM
					default:
						if(id != 3 && id != 8) throw new System.Security.Cryptography.CryptographicException("Could not create symmetric algorithm: \"" + algorithm + "\" not supported.");
						break;
				}
			}
		}
		public static BigNumber[] GenerateRandomBigIntegerPair(BigNumber generator, BigNumber prime, int bits) {
			// In FIPS or CNG mode, the pair comes from the Diffie-Hellman helper. Otherwise the
			// private value is bits/8 random bytes, and pair[1] is
			// computed from it with generator.Y.
			if(CryptoFacade.IsFipsMode() || CryptoFacade.IsCngProvider()) {
				return DiffieHellmanHelper.GenerateDhKeyPair(generator, prime, bits);
			}
			else {
				BigNumber[] pair = new BigNumber[2];
				// bits/8 truncates, so a bits value of 1023 draws 127 random bytes.
				pair[0] = new BigNumber(1, CryptoFacade.GenerateRandomBytes(bits/8));
				pair[1] = generator.Y(pair[0], prime);
				return pair;
			}
		}
		/// <summary>
		/// In FIPS or CNG mode the result comes from DiffieHellmanHelper.DeriveSecretSimple with
		/// all four arguments. The other branch calls value.Y(exponent, modulus) and does not use
		/// parameter.
		/// </summary>
		public static BigNumber ModPow(BigNumber value, BigNumber exponent, BigNumber modulus, BigNumber parameter) {
			if(CryptoFacade.IsFipsMode() || CryptoFacade.IsCngProvider()) {
				return new BigNumber(1, DiffieHellmanHelper.DeriveSecretSimple(value, exponent, modulus, parameter));
			}
			else {
				return value.Y(exponent, modulus);
			}
		}
		/// <summary>
		/// Draws only nonzero bytes, yielding bytes 1 to 255 and never 0. A null buffer or a zero
		/// count returns without drawing.
		/// </summary>
		public void FillNonZeroRandomBytes(byte[] buffer, int offset, int count) {
			if(buffer == null || count == 0) return;
			// When the range covers the whole buffer, it is filled in place. Otherwise count is
			// clipped to the bytes left after offset and filled through a temporary array.
			// Example: a 10-byte buffer with offset 6 and count 8 fills 4 bytes.
			if(offset == 0 && count == buffer.Length) {
				RandomGenerator().GetNonZeroBytes(buffer);
			}
			else {
				count = Math.Min(count, buffer.Length - offset);
				byte[] temp = new byte[count];
				RandomGenerator().GetNonZeroBytes(temp);
				Array.Copy(temp, 0, buffer, offset, count);
			}
		}
		/// <summary>
		/// Uses the same clipping as FillNonZeroRandomBytes, but zero bytes may appear and a
		/// temporary array is always used. InitializeRandom must have set engine first.
		/// </summary>
		private void FillRandomRange(byte[] buffer, int offset, int count) {
			if(buffer == null || count == 0) return;
			count = Math.Min(count, buffer.Length - offset);
			byte[] temp = new byte[count];
			RandomGenerator().GetBytes(temp);
			Array.Copy(temp, 0, buffer, offset, count);
		}
		/// <summary>
		/// Sets algorithmId to 54 first, so IsUninitialized reports false from then on. "hash_drbg"
		/// in any case builds HashDrbg and refuses FIPS mode. A CryptographicException from that
		/// constructor is swallowed, leaving engine as it was. Every other name gets the platform
		/// RandomNumberGenerator.
		/// </summary>
		public void InitializeRandom(string algorithm) {
			algorithmId = 54;
			String name = algorithm.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			if(name.Equals("hash_drbg")) {
				if(CryptoFacade.IsFipsMode()) throw new BleException("Hash_DRBG is not supported in FIPS mode.");
				try {
					engine = new HashDrbg();
				}catch(CryptographicException) { }
			}
			else {
				engine = System.Security.Cryptography.RandomNumberGenerator.Create();
			}
		}
		/// <summary>
		/// Allocates count bytes and fills all of them from the shared generator that
		/// FillRandomBytes selects.
		/// </summary>
		public static Byte[] GenerateRandomBytes(int count) {
			Byte[] buffer = new byte[count];
			FillRandomBytes(buffer, 0, count);
			return buffer;
		}
		/// <summary>
		/// Picks one of three shared instances: the Hash_DRBG one when EmptyBytes.U is 2 (refused
		/// in FIPS mode), the FIPS one in FIPS mode, and otherwise the default one. Each is
		/// initialized on first use, checked through IsUninitialized, and then filled through
		/// FillRandomRange.
		/// </summary>
		public static void FillRandomBytes(byte[] buffer, int offset, int count) {
			if(EmptyBytes.U == 2) {
				if(CryptoFacade.IsFipsMode()) throw new BleException("Hash_DRBG is not supported in FIPS mode.");
				if(CryptoFacade.drbgRandom.IsUninitialized()) CryptoFacade.drbgRandom.InitializeRandom("hash_drbg");
				CryptoFacade.drbgRandom.FillRandomRange(buffer, offset, count);
			}
			else if(IsFipsMode()) {
				if(CryptoFacade.fipsRandom.IsUninitialized()) CryptoFacade.fipsRandom.InitializeRandom("rng");
				CryptoFacade.fipsRandom.FillRandomRange(buffer, offset, count);
			}
			else {
				if(CryptoFacade.defaultRandom.IsUninitialized()) CryptoFacade.defaultRandom.InitializeRandom("rng");
				CryptoFacade.defaultRandom.FillRandomRange(buffer, offset, count);
			}
		}
		/// <summary>
		/// Builds a big-endian int from four random bytes and clears the sign bit, giving 0 to
		/// 2147483647. Example: bytes FF 00 00 01 give 0xFF000001, which the mask turns into
		/// 0x7F000001.
		/// </summary>
		public static int GenerateNonNegativeInt() {
			byte[] bytes = CryptoFacade.GenerateRandomBytes(4);
			int value = 0;
			for(int index = 0; index < 4; index++) {
				value = ((value << 8) + (bytes[index] & 0xff));
			}
			return (value & 0x7FFFFFFF);
		}
		/// <summary>
		/// For a power-of-two bound the 31-bit value is scaled: with bound 8, 8*value &gt;&gt; 31
		/// keeps the top 3 bits, giving 0 to 7. Otherwise the loop redraws any value that falls in
		/// the incomplete last block of the range and detects that case through int overflow.
		/// Example: bound 10 and bits 2147483647 give remainder 7, and 2147483647 - 7 + 9 overflows
		/// to a negative number, so a new value is drawn.
		/// </summary>
		public static int GenerateRandomIntBelow(int bound) {
			int value = CryptoFacade.GenerateNonNegativeInt();
			int mask = bound - 1;
			if((bound & mask) == 0) value = (int)((long)bound*(long)value >> 31);
			else {
				for(int bits = value; (bits - (value = bits % bound) + mask) < 0; bits = CryptoFacade.GenerateNonNegativeInt()) { }
			}
			return value;
		}
		/// <summary>
		/// The hash name is upper-cased first. In FIPS or CNG mode the work goes to CngPbkdf2.T
		/// only when EmptyBytes.k() is true, and otherwise it throws. FIPS mode also requires a
		/// salt of at least 16 bytes, checked before that. The managed path passes the hash name,
		/// keyLength*8 (so 32 becomes 256), the password, the iterations and the salt to
		/// ManagedPbkdf2, then returns the result of Xg.
		/// </summary>
		public static byte[] DeriveKeyPbkdf2(System.String hashAlgorithm, byte[] password, byte[] salt, int iterations, int keyLength) {
			hashAlgorithm = hashAlgorithm.ToUpper(CultureInfo.InvariantCulture);
			if(CryptoFacade.IsFipsMode() || CryptoFacade.IsCngProvider()) { //BCrypt or CryptoAPI
				if(IsFipsMode() && salt.Length < 16) throw new System.Security.Cryptography.CryptographicException("Salt too short. FIPS mode requires that salt must be at least 16 bytes (128 bits), but the salt is only " + salt.Length.ToString() + " bytes.");
				if (EmptyBytes.k()) {
					return CngPbkdf2.T(iterations, hashAlgorithm, password, salt, keyLength);
				}
				throw new System.Security.Cryptography.CryptographicException("FIPS compliant PBKDF2 is supported for Windows only.");
			}
			ManagedPbkdf2 pbkdf2 = new ManagedPbkdf2();
			pbkdf2.H(hashAlgorithm);
			pbkdf2.k(keyLength * 8);
			pbkdf2.G(password);
			pbkdf2.q(iterations);
			pbkdf2.e(salt);
			return pbkdf2.Xg();
		}
		/// <summary>
		/// In FIPS mode the answer comes from EmptyBytes.crl; outside FIPS mode it is always true.
		/// </summary>
		public static bool IsLegacyCipherAllowed() {
			if(CryptoFacade.IsFipsMode()) {
				return EmptyBytes.crl;
			}
			return true;
		}
		/// <summary>
		/// Lower-cases again so callers may pass any case. Most names accept both the bare and the
		/// hyphenated spelling, e.g. "SHA-512" and "sha512" both give 27. Unknown names return -1,
		/// which the validators turn into exceptions.
		/// </summary>
		private static int GetHashAlgorithmId(string algorithm) {
			algorithm = algorithm.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			if (algorithm.Equals("sha1") || algorithm.Equals("sha-1")) return 23;
			else if (algorithm.Equals("md5")) return 24;
			else if (algorithm.Equals("sha256") || algorithm.Equals("sha-256")) return 25;
			else if (algorithm.Equals("sha224") || algorithm.Equals("sha-224")) return 26;
			else if (algorithm.Equals("sha512") || algorithm.Equals("sha-512")) return 27;
			else if (algorithm.Equals("sha512/224") || algorithm.Equals("sha-512/224")) return 28;
			else if (algorithm.Equals("sha512/256") || algorithm.Equals("sha-512/256")) return 29;
			else if (algorithm.Equals("sha384") || algorithm.Equals("sha-384")) return 30;
			else if (algorithm.Equals("sha3_224") || algorithm.Equals("sha3-224")) return 35;
			else if (algorithm.Equals("sha3_256") || algorithm.Equals("sha3-256")) return 36;
			else if (algorithm.Equals("sha3_384") || algorithm.Equals("sha3-384")) return 37;
			else if (algorithm.Equals("sha3_512") || algorithm.Equals("sha3-512")) return 38;
			else if (algorithm.Equals("keccak224")) return 41;
			else if (algorithm.Equals("keccak256")) return 42;
			else if (algorithm.Equals("keccak384")) return 43;
			else if (algorithm.Equals("keccak512")) return 44;
			else if (algorithm.Equals("shake128")) return 39;
			else if (algorithm.Equals("shake256")) return 40;
			else if (algorithm.Equals("md4")) return 32;
			else if (algorithm.Equals("md2")) return 33;
			else if (algorithm.Equals("md5sha1")) return 34;
			else if (algorithm.Equals("blake2b")) return 45;
			else if (algorithm.Equals("ripemd160") || algorithm.Equals("ripemd-160") || algorithm.Equals("md160")) return 31;
			else return -1;
		}
		/// <summary>
		/// Removing hyphens lets "HMAC-SHA-512" match "hmacsha512", which gives id 50.
		/// </summary>
		private static int GetKeyedHashAlgorithmId(string algorithm) {
			string name = algorithm.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			name = name.Replace("-", "");
			if (name.Equals("hmacsha1")) return 46;
			else if (name.Equals("hmacmd5")) return 47;
			else if (name.Equals("hmacsha256")) return 48;
			else if (name.Equals("hmacsha224")) return 49;
			else if (name.Equals("hmacsha384")) return 51;
			else if (name.Equals("hmacsha512")) return 50;
			else if (name.Equals("hmacripemd160")) return 52;
			else return -1;
		}
		private static int GetSymmetricAlgorithmId(string algorithm) {
			string name = algorithm.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			// "aes-ccm" and "aes-ocb" share id 0 with plain AES, so validation and length checks
			// treat them as AES; only "aes-gcm" gets its own id, 15.
			if (name.Equals("aes") || name.Equals("aes-ccm") || name.Equals("aes-ocb")) return 0;
			else if (name.Equals("3des") || name.Equals("tripledes")) return 2;
			else if (name.Equals("des")) return 1;
			else if (name.Equals("rc2")) return 8;
			else if (name.Equals("cast5") || name.Equals("cast128")) return 3;
			else if (name.Equals("blowfish")) return 4;
			else if (name.Equals("twofish")) return 5;
			else if (name.Equals("idea")) return 6;
			else if (name.Equals("rc4") || name.Equals("arcfour")) return 7;
			else if (name.Equals("tea")) return 9;
			else if (name.Equals("xtea") || name.Equals("blocktea")) return 10;
			else if (name.Equals("xxtea") || name.Equals("correctedblocktea")) return 11;
			else if (name.Equals("rijndael")) return 12;
			else if (name.Equals("chacha20")) return 13;
			else if (name.Equals("salsa20")) return 14;
			else if (name.Equals("aes-gcm")) return 15;
			else if (name.Equals("chacha20-poly1305")) return 16;
			else return -1;
		}
		/// <summary>
		/// Each id sets an allowed range of bits and a step, where step 0 means an exact size. Ids
		/// 7, 13, 16 and 14 skip the final test and always return true. Example: Rijndael (12)
		/// accepts 128, 192 or 256 bits, since 192 % 64 == 0, and rejects 160. Ids not listed keep
		/// the range 0 to 0, so only 0 bits pass.
		/// </summary>
		public static bool IsValidIvLength(int algorithm, int bits) {
			int minimum = 0;
			int maximum = 0;
			int step = 0;
			if (algorithm == 0 || algorithm == 15) {
				minimum = 128;//AES
				maximum = 128;
				step = 0;
			} else if (algorithm == 1) {
				minimum = 64;//DES
				maximum = 64;
				step = 0;
			} else if (algorithm == 6) {
				minimum = 64;//Idea
				maximum = 64;
				step = 0;
			} else if (algorithm == 8) {
				minimum = 64;//RC2
				maximum = 64;
				step = 0;
			} else if (algorithm == 7) {
				minimum = 8;//RC4
				maximum = 2048;
				step = 8;
			} else if (algorithm == 2) {
				minimum = 64;//3DES
				maximum = 64;
				step = 0;
			} else if (algorithm == 4) {
				minimum = 64;//Blowfish
				maximum = 64;
				step = 0;
			} else if (algorithm == 5) {
				minimum = 128;//Twofish
				maximum = 128;
				step = 0;
			} else if (algorithm == 3) {
				minimum = 64;//CAST5
				maximum = 64;
				step = 0;
			} else if (algorithm == 9) {
				minimum = 64;//TEA
				maximum = 64;
				step = 0;
			} else if (algorithm == 10) {
				minimum = 64;//XTEA
				maximum = 64;
				step = 0;
			} else if (algorithm == 11) {
				minimum = 64;//XXTEA
				maximum = Int32.MaxValue;
				step = 32;
			} else if (algorithm == 12) {
				minimum = 128;//Rijndael
				maximum = 256;
				step = 64;
			} else if (algorithm == 13) {
				minimum = 512;//ChaCha
				maximum = 512;
				step = 0;
			} else if (algorithm == 16) {
				minimum = 512;//ChaCha20-Poly1305
				maximum = 512;
				step = 0;
			} else if (algorithm == 14) {
				minimum = 512;//Salsa20
				maximum = 512;
				step = 0;
			}
			if((algorithm != 7 && algorithm != 13 && algorithm != 16 && algorithm != 14) && (bits < minimum || bits > maximum || (step != 0 && bits % step != 0))) {
				return false;
			}
			return true;
		}
		/// <summary>
		/// Applies the same range-and-step test to key bits. The minimums for RC2, RC4, Blowfish
		/// and CAST5 drop when EmptyBytes.crm is true and are 112 otherwise. Example: 3DES with a
		/// 16-byte key gives 128 bits, which is allowed; a 20-byte key gives 160, not a multiple of
		/// 64, so it returns false.
		/// </summary>
		public static bool IsValidKeyLength(int algorithm, int bits) {
			int minimum = 0;
			int maximum = 0;
			int step = 0;
			if(algorithm == 0 || algorithm == 12) { //AES,Rijndael
				minimum = 128;
				maximum = 256;
				step = 64;
			}
			else if(algorithm == 15) { //AES-GCM
				minimum = 128;
				maximum = 256;
				step = 8;
			}
			else if(algorithm == 1) { //DES
				minimum = 64;
				maximum = 64;
				step = 0;
			}
			else if(algorithm == 6) { //Idea
				minimum = 128;
				maximum = 128;
				step = 0;
			}
			else if(algorithm == 8) { //RC2
				minimum = EmptyBytes.crm ? 8 : 112;
				maximum = 128;
				step = 8;
			}
			else if(algorithm == 7) { //RC4
				minimum = EmptyBytes.crm ? 8 : 112;
				maximum = 2048;
				step = 8;
			}
			else if(algorithm == 2) { //3DES
				minimum = 128;
				maximum = 192;
				step = 64;
			}
			else if(algorithm == 4) { //Blowfish
				minimum = EmptyBytes.crm ? 32 : 112;
				maximum = 448;
				step = 1;
			}
			else if(algorithm == 5) { //Twofish
				minimum = 128;
				maximum = 256;
				step = 8;
			}
			else if(algorithm == 3) {//CAST5
				minimum = EmptyBytes.crm ? 40 : 112;
				maximum = 128;
				step = 8;
			}
			else if (algorithm == 9 || algorithm == 10 || algorithm == 11) {//TEA,XTEA,XXTEA
				minimum = 128;
				maximum = 128;
				step = 0;
			}
			else if (algorithm == 13 || algorithm == 16) {//ChaCha, ChaCha20-Poly1305
				minimum = 256;
				maximum = 256;
				step = 0;
			}
			else if (algorithm == 14) {//Salsa20
				minimum = 128;
				maximum = 256;
				step = 128;
			}
			if(bits < minimum || bits > maximum || (step != 0 && bits % step != 0)) {
				return false;
			}
			return true;
		}
		/// <summary>
		/// Shared static instances behind FillRandomBytes. They are created empty and initialized
		/// lazily on first use, one per generator kind, so the three paths never share an engine.
		/// </summary>
		private static readonly CryptoFacade defaultRandom = new CryptoFacade();
		private static readonly CryptoFacade fipsRandom = new CryptoFacade();
		private static readonly CryptoFacade drbgRandom = new CryptoFacade(); //Hash_DRBG, not for fips-140
	} //end of CryptoFacade
	
	/// <summary>
	/// Forwards IDsaSigner calls to DsaCore and keeps a copy of the last parameters set, which
	/// GetParameters returns.
	/// </summary>
	internal sealed class DsaEngine : IDsaSigner {
		/// <summary>
		/// Replaces dsa with a new DsaCore on every call, so state from an earlier key is dropped.
		/// </summary>
		public void SetParameters(DSAParameters parameters) { dsa = new DsaCore(); dsa.XB(parameters); this.keyParameters = parameters; }
		public DSAParameters GetParameters() { return keyParameters; }
		/// <summary>
		/// Works on the current dsa, which the field initializer supplies even before
		/// SetParameters, so a fresh DsaEngine can generate parameters.
		/// </summary>
		public DSAParameters GenerateParameters(int keySize) { dsa.KeySize = keySize; return dsa.J(true, false); }
		public void ClearKeys() { dsa.r(); }
		public byte[] SignData(byte[] data, System.String hashAlgorithm, int option) {
			dsa.t(option);
			return dsa.N(data, hashAlgorithm);
		}
		public bool VerifyData(byte[] data, byte[] signature, System.String hashAlgorithm) {
			return dsa.U(signature, hashAlgorithm, data);
		}
		private DsaCore dsa = new DsaCore();
		private System.Security.Cryptography.DSAParameters keyParameters = new System.Security.Cryptography.DSAParameters();
	} //end of DsaEngine
	
	/// <summary>
	/// Each method forwards to one member of core. SetKey replaces core with a new EdDsaCore first,
	/// so state from an earlier key is dropped.
	/// </summary>
	internal sealed class EdDsaEngine : ICryptoProvider {
		public void SetKey(EcKeyData key) {
			core = new EdDsaCore();
			core.A(key);
		}
		/// <summary>
		/// Acts on the same key object that GetKey returns, calling S on it.
		/// </summary>
		public void Reset() {
			core.XX().S();
		}
		public EcKeyData GetKey() {
			return core.XX();
		}
		/// <summary>
		/// Uses the current core, which the field initializer provides when no key has been set.
		/// </summary>
		public EcKeyData GenerateKey(int curve) {
			core.c(curve);
			return core.t(true);
		}
		public void SetKeySize(int size) { core.j(size); }
		public byte[] ComputeHash(byte[] data) {
			return core.r(data);
		}
		public bool Verify(byte[] data, byte[] signature) {
			return core.N(data, signature);
		}
		public byte[] Sign(byte[] data, bool prehash, byte[] context) { return core.J(data, prehash, context); }
		public bool VerifyDetached(byte[] data, byte[] signature, bool prehash, byte[] context) { return core.w(data, signature, prehash, context); }
		public byte[] Wrap(EcKeyData key, int option, byte[] first, byte[] second, byte[] third) { return core.t(key, option, first, second, third); }
		public byte[] Unwrap(EcKeyData key, System.String algorithm, byte[] first, byte[] second, byte[] third, byte[] fourth, byte[] fifth) { return core.U(key, algorithm, first, second, third, fourth, fifth); }
		private EdDsaCore core = new EdDsaCore();
	} //end of EdDsaEngine
}
