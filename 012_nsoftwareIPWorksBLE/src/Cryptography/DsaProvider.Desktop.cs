/*
 * Holds one native DSA key handle plus a cached DSAParameters copy, and moves keys between the two
 * forms. ImportKey serializes the parameters into one of two blob layouts chosen by prime length
 * and hands the blob to NativeDsa to get a new handle. ExportKey creates a key through GenerateKey
 * when no handle exists, then parses an exported blob back through ReadKeyBlob. SignData and
 * VerifyData need a handle from one of those paths and throw without one. Nonzero native statuses
 * in import, generation, export and signing are turned into BleException messages by CheckStatus,
 * while GetParameters returns the cached copy without touching the handle.
 */
using System;
using System.Security.Cryptography;

namespace nsoftware.IPWorksBLE.Cryptography
{
    /*
     *
     * DsaProvider class
     *
     * Handle creation and export/import of DSA keys, and signing and verification.
     *
     */
    internal sealed class DsaProvider : IDsaSigner
    {
        /// <summary>
        /// Passed as the algorithm name to the key-creation call in GenerateKey.
        /// </summary>
        private static string AlgorithmName = "DSA";

        // The key handle and the DSAParameters member to hold our DSA keys.
        private IntPtr keyHandle = IntPtr.Zero;
        /// <summary>
        /// Cached copy of the last imported or exported parameters; GetParameters returns it as is,
        /// so it reflects the handle only after ImportKey or ExportKey has run.
        /// </summary>
        private DSAParameters keyParameters = new DSAParameters();
        public void SetParameters(DSAParameters parameters)
        {
            ImportKey(parameters);
        }
        /// <summary>
        /// Passes the handle to NativeDsa.N and zeroes it, then nulls every parameter array, so
        /// SignData and VerifyData throw until a key is imported or generated again.
        /// </summary>
        public void ClearKeys()
        {
            if (keyHandle != IntPtr.Zero)
            {
                NativeDsa.N(ref keyHandle);
                keyHandle = IntPtr.Zero;
            }
            keyParameters.P = null;
            keyParameters.Q = null;
            keyParameters.G = null;
            keyParameters.Y = null;
            keyParameters.X = null;
            keyParameters.J = null;
            keyParameters.Seed = null;
            keyParameters.Counter = 0;
        }
        public DSAParameters GetParameters()
        {
            return keyParameters;
        }
        /// <summary>
        /// Same as ExportKey with the private value included; keySize matters only when no handle
        /// exists yet.
        /// </summary>
        public DSAParameters GenerateParameters(int keySize)
        {
            return ExportKey(keySize, true);
        }
        public void ImportKey(DSAParameters parameters)
        {
            uint ulErr = 0;
            IntPtr hImportKey = IntPtr.Zero;
            // The cache is replaced and the old handle dropped before the blob is built. If an
            // unsupported size or a native failure throws later, the provider is left with no
            // handle and with the rejected parameters cached.
            keyParameters = parameters;

            // The cached copy is passed by ref, so any change CryptoUtil.c makes applies both to
            // what is serialized below and to what GetParameters later returns.
            CryptoUtil.c(ref keyParameters);

            // Release the current key.
            if (keyHandle != IntPtr.Zero)
            {
                NativeDsa.N(ref keyHandle);
                keyHandle = IntPtr.Zero;
            }

            ulErr = NativeDsa.T(
                out hImportKey,
                NativeDsa.n,
                0);
            if (ulErr != 0)
            {
                CheckStatus(ulErr);
            }

            // Check if it's a type 512+ or type 1024+
            byte[] blobMagic;
            string blobType;
            ByteBuffer ms = new ByteBuffer();

            // The layout is chosen from the prime length. 64 to 128 bytes (512 to 1024 bits) takes
            // the first branch, 129 to 384 bytes (1032 to 3072 bits) takes the second, and any
            // other length throws.
            int keyBits = keyParameters.P.Length * 8;
            if (keyBits >= 512 && keyBits <= 1024)
            {
                // Type 512+

                // Pick the correct blob type
                if (keyParameters.X != null && keyParameters.X.Length != 0)
                {
                    blobMagic = NativeCrypt.A;
                    blobType = NativeCrypt.avg;
                }
                else
                {
                    blobMagic = NativeCrypt.aux;
                    blobType = NativeCrypt.K;
                }

                // Write the magic
                ms.z(blobMagic);

                // Write the length
                ms.z(DataUtil.JU(keyBits / 8, 4));

                // Without a seed, the counter is written as four 0xff bytes and a placeholder seed
                // of Q.Length 0xff bytes fills the slot, keeping the field order. ReadKeyBlob
                // reads that counter as -1 and turns it back into Counter 0 with no seed.
                // ReadKeyBlob reads this layout's seed, Q and X as 20 bytes each.
                if (keyParameters.Seed != null && keyParameters.Seed.Length != 0)
                {
                    // Write the Count
                    ms.z(DataUtil.JY(keyParameters.Counter, 4));

                    // Write the Seed
                    ms.z(keyParameters.Seed);
                }
                else
                {
                    // Set the counter to like 0xffffffff
                    ms.z(new byte[] { 0xff, 0xff, 0xff, 0xff });

                    // Write the Seed of all 1s just so it's not nothing
                    for (int i = 0; i < keyParameters.Q.Length; i++)
                        ms.FP(0xff);
                }

                // Write Q
                ms.z(keyParameters.Q);

                // Write P
                ms.z(keyParameters.P);

                // Write G
                ms.z(keyParameters.G);

                // Write Y
                ms.z(keyParameters.Y);

                // Write the private key
                if (blobMagic == NativeCrypt.A)
                {
                    // Appended only when the private magic was chosen. The array comparison above
                    // is by reference, and it holds because blobMagic was assigned NativeCrypt.A
                    // itself.
                    ms.z(keyParameters.X);
                }
            }
            else if (keyBits > 1024 && keyBits <= 3072)
            {
                // Type 1024+

                // Pick the correct blob type
                if (keyParameters.X != null && keyParameters.X.Length != 0)
                {
                    blobMagic = NativeCrypt.J;
                    blobType = NativeCrypt.avg;
                }
                else
                {
                    blobMagic = NativeCrypt.W;
                    blobType = NativeCrypt.K;
                }

                // Write the magic
                ms.z(blobMagic);

                // Write the length
                ms.z(DataUtil.JU(keyBits / 8, 4));

                // Write the 2 unknown numbers
                ms.z(DataUtil.JU(1L, 4));
                // Together with the previous line, these are the two 4-byte fields ReadKeyBlob
                // skips when it advances 12 bytes from the start of the width.
                ms.z(DataUtil.JU(1L, 4));

                // With a seed, the seed length and Q length are written before the counter.
                // Without one, Q's length is written twice, because the 0xff placeholder seed is
                // Q.Length bytes long; this keeps both length fields accurate for ReadKeyBlob.
                if (keyParameters.Seed != null && keyParameters.Seed.Length != 0)
                {
                    // Write the original Seed length
                    ms.z(DataUtil.JU(keyParameters.Seed.Length, 4));

                    // Write the Q length
                    ms.z(DataUtil.JU(keyParameters.Q.Length, 4));

                    // Write the Count
                    ms.z(DataUtil.JY(keyParameters.Counter, 4));

                    // Write the Seed
                    ms.z(keyParameters.Seed);
                }
                else
                {
                    // Write the Q length
                    ms.z(DataUtil.JU(keyParameters.Q.Length, 4));

                    // Write the Q length
                    ms.z(DataUtil.JU(keyParameters.Q.Length, 4));

                    // Set the counter to -1 so there's no point to the fake seed
                    ms.z(new byte[] { 0xff, 0xff, 0xff, 0xff });

                    // Write the fake Seed of all 1s
                    for (int i = 0; i < keyParameters.Q.Length; i++)
                        ms.FP(0xff);
                }

                // Write Q
                ms.z(keyParameters.Q);

                // Write P
                ms.z(keyParameters.P);

                // Write G
                ms.z(keyParameters.G);

                // Write Y
                ms.z(keyParameters.Y);

                // Write the private key
                if (blobMagic == NativeCrypt.J)
                {
                    ms.z(keyParameters.X);
                }
            }
            else
            {
                // Reached for primes under 64 bytes or over 384 bytes.
                throw new BleException("Inner Error: Unsupported key size");
            }

            try
            {
                // The new handle is written straight into keyHandle, and hImportKey is passed to
                // NativeDsa.N in the finally block whether or not the import succeeds.
                ulErr = NativeDsa.C(
                    hImportKey,
                    IntPtr.Zero,
                    blobType,
                    IntPtr.Zero,
                    out keyHandle,
                    ms.Y(),
                    ms.l(),
                    0
                    );

                if (ulErr != 0)
                {
                    CheckStatus(ulErr);
                }
            }
            finally
            {
                NativeDsa.N(ref hImportKey);
            }
        }
        /// <summary>
        /// Generates a key only when no handle exists, so keySize is otherwise ignored: after
        /// importing a 1024-bit key, ExportKey(2048, true) returns that 1024-bit key's parameters.
        /// The result also replaces the cached keyParameters.
        /// </summary>
        public DSAParameters ExportKey(int keySize, bool includePrivate)
        {
            if (keyHandle == IntPtr.Zero)
            {
                GenerateKey(keySize);
            }
            ReadKeyBlob(includePrivate, ref keyParameters);
            return keyParameters;
        }
        /// <summary>
        /// Properties are set on keyHandle in order, export policy first and then the optional
        /// length, before NativeDsa.M is called, so they are in place before the provider generates
        /// the key. A keySize of zero or less skips the length property.
        /// </summary>
        private void GenerateKey(int keySize)
        {
            uint ulErr = 0;
            IntPtr hKeyPair = IntPtr.Zero;

            // If we already have a key, clean it up.
            if (keyHandle != IntPtr.Zero)
            {
                // The old handle is passed to NativeDsa.N but not zeroed here; keyHandle receives
                // its new value from the NativeDsa.s call below through its out parameter.
                NativeDsa.N(ref keyHandle);
            }

            try
            {
                ulErr = NativeDsa.T(out hKeyPair, NativeDsa.n, 0);
                if (ulErr != 0)
                {
                    CheckStatus(ulErr);
                }

                string key_type = AlgorithmName; // BCRYPT_DSA_ALGORITHM
                ulErr = NativeDsa.s(hKeyPair, out keyHandle, key_type, null, 0, 0);
                if (ulErr != 0)
                {
                    CheckStatus(ulErr);
                }

                byte[] ExportPolicyOption = BitConverter.GetBytes(NativeDsa.U);
                ulErr = NativeDsa.T(
                    keyHandle,
                    "Export Policy",
                    ExportPolicyOption,
                    ExportPolicyOption.Length,
                    0x80000000
                    );
                if (ulErr != 0)
                {
                    CheckStatus(ulErr);
                }

                if (keySize > 0)
                {
                    byte[] KeyLength = BitConverter.GetBytes(keySize);

                    ulErr = NativeDsa.T(
                        keyHandle,
                        "Length",
                        KeyLength,
                        KeyLength.Length,
                        0);
                    if (ulErr != 0)
                    {
                        CheckStatus(ulErr);
                    }
                }

                // Finally, let the provider generate the key.
                ulErr = NativeDsa.M(keyHandle, 0);
                if (ulErr != 0)
                {
                    CheckStatus(ulErr);
                }
            }
            finally
            {
                NativeDsa.N(ref hKeyPair);
            }
        }
        /// <summary>
        /// Exports the current handle as a public or private blob and parses it into a fresh
        /// DSAParameters, which replaces whatever the ref argument held. The first four bytes
        /// choose the layout and whether X is present, using the same four magics ImportKey writes.
        /// </summary>
        private void ReadKeyBlob(bool includePrivate, ref DSAParameters parameters)
        {
            uint ulErr = 0;
            int blobLength = 0;
            string blobType = includePrivate ? NativeCrypt.avg : NativeCrypt.K;

            // This function allows us to export a key blob once a key is generated.
            ulErr = NativeDsa.F(
                keyHandle,
                IntPtr.Zero,
                blobType,
                IntPtr.Zero,
                null,
                0,
                out blobLength,
                0);
            if (ulErr != 0)
            {
                CheckStatus(ulErr);
            }

            // The first export call, with a null buffer and zero length, supplied blobLength; this
            // buffer is sized from it for the second call.
            byte[] authBlob = new byte[blobLength];
            ulErr = NativeDsa.F(
                keyHandle,
                IntPtr.Zero,
                blobType,
                IntPtr.Zero,
                authBlob,
                authBlob.Length,
                out blobLength,
                0);
            if (ulErr != 0)
            {
                CheckStatus(ulErr);
            }

            parameters = new DSAParameters();

            string keyName;
            int offset = 0;
            bool isv2 = false;

            // Matching the magic against the four known values, rather than relying on blobType,
            // makes the parsed layout follow what the blob actually holds; anything else throws.
            if (ByteBuffer.u(authBlob, offset, NativeCrypt.aux, 0, 4))
            {
                keyName = NativeCrypt.K;
            }
            else if (ByteBuffer.u(authBlob, offset, NativeCrypt.A, 0, 4))
            {
                keyName = NativeCrypt.avg;
            }
            else if (ByteBuffer.u(authBlob, offset, NativeCrypt.W, 0, 4))
            {
                isv2 = true;
                keyName = NativeCrypt.K;
            }
            else if (ByteBuffer.u(authBlob, offset, NativeCrypt.J, 0, 4))
            {
                isv2 = true;
                keyName = NativeCrypt.avg;
            }
            else
            {
                throw new BleException("Specified DSA keys are invalid.");
            }
            offset += 4;

            // First layout: width, counter, then a 20-byte seed, a 20-byte Q, then p, g and y at
            // the width, and a 20-byte X for private blobs. For a private 1024-bit key that reads
            // 4 + 4 + 4 + 20 + 20 + 3 * 128 + 20 = 456 bytes.
            if (!isv2)
            {
                int keyLength = (int)DataUtil.vD(authBlob, offset, 4);
                offset += 4;

                parameters.Counter = (int)DataUtil.vO(authBlob, offset, 4);
                offset += 4;

                parameters.Seed = new byte[20];
                Array.Copy(authBlob, offset, parameters.Seed, 0, 20);
                offset += 20;

                parameters.Q = new byte[20];
                Array.Copy(authBlob, offset, parameters.Q, 0, 20);
                offset += 20;

                parameters.P = new byte[keyLength];
                Array.Copy(authBlob, offset, parameters.P, 0, keyLength);
                offset += keyLength;

                parameters.G = new byte[keyLength];
                Array.Copy(authBlob, offset, parameters.G, 0, keyLength);
                offset += keyLength;

                parameters.Y = new byte[keyLength];
                Array.Copy(authBlob, offset, parameters.Y, 0, keyLength);
                offset += keyLength;

                if (keyName == NativeCrypt.avg)
                {
                    parameters.X = new byte[20];
                    Array.Copy(authBlob, offset, parameters.X, 0, 20);
                }
            }
            else
            {
                // Second layout: offset jumps 12 bytes past the width and the two fields after it.
                // The seed and Q lengths are read from the blob rather than fixed, and X takes Q's
                // length.
                int keyLength = (int)DataUtil.vD(authBlob, offset, 4);
                offset += 12;

                int SeedLength = (int)DataUtil.vD(authBlob, offset, 4);
                offset += 4;

                int QLength = (int)DataUtil.vD(authBlob, offset, 4);
                offset += 4;

                parameters.Counter = (int)DataUtil.vO(authBlob, offset, 4);
                offset += 4;

                parameters.Seed = new byte[SeedLength];
                Array.Copy(authBlob, offset, parameters.Seed, 0, SeedLength);
                offset += SeedLength;

                parameters.Q = new byte[QLength];
                Array.Copy(authBlob, offset, parameters.Q, 0, QLength);
                offset += QLength;

                parameters.P = new byte[keyLength];
                Array.Copy(authBlob, offset, parameters.P, 0, keyLength);
                offset += keyLength;

                parameters.G = new byte[keyLength];
                Array.Copy(authBlob, offset, parameters.G, 0, keyLength);
                offset += keyLength;

                parameters.Y = new byte[keyLength];
                Array.Copy(authBlob, offset, parameters.Y, 0, keyLength);
                offset += keyLength;

                if (keyName == NativeCrypt.avg)
                {
                    parameters.X = new byte[QLength];
                    Array.Copy(authBlob, offset, parameters.X, 0, QLength);
                }
            }

            // Undoes ImportKey's no-seed placeholder: a counter of four 0xff bytes reads as -1 and
            // becomes Counter 0 with a null Seed, so a seedless key comes back seedless.
            if (parameters.Counter == -1)
            {
                parameters.Counter = 0;
                parameters.Seed = null;
            }
        }
        /// <summary>
        /// Signs the given bytes as they are with the current handle, using the same size-then-fill
        /// pair of calls as ReadKeyBlob. The returned array has the length reported by the first
        /// call.
        /// </summary>
        public byte[] SignData(byte[] hash, string hashAlgorithm, int flags)
        {
            byte[] signature = null;
            uint ulErr = 0;
            int cbSignature = 0;

            if (keyHandle == IntPtr.Zero)
            {
                throw new BleException("Specified DSA keys are invalid.");
            }

            ulErr = NativeDsa.O(keyHandle, IntPtr.Zero, hash, hash.Length, null, 0, out cbSignature, 0);
            if (ulErr != 0)
            {
                CheckStatus(ulErr);
            }

            signature = new byte[cbSignature];
            ulErr = NativeDsa.O(keyHandle, IntPtr.Zero, hash, hash.Length, signature, signature.Length, out cbSignature, 0);
            if (ulErr != 0)
            {
                CheckStatus(ulErr);
            }

            return signature;
        }
        /// <summary>
        /// Any nonzero status returns false rather than throwing, so a failed native call and a
        /// wrong signature look the same to the caller; only a missing handle throws.
        /// </summary>
        public bool VerifyData(byte[] signature, byte[] hash, string hashAlgorithm)
        {
            uint status = 0;

            if (keyHandle == IntPtr.Zero)
            {
                throw new BleException("Specified DSA keys are invalid.");
            }

            status = NativeDsa.W(
                keyHandle,
                IntPtr.Zero,
                hash,
                hash.Length,
                signature,
                signature.Length,
                0);

            return (status == 0);
        }
        /// <summary>
        /// Four known status values get fixed messages. Any other nonzero status is shown as
        /// lowercase hexadecimal without padding, so 0x12AB gives "Inner Error: 0x12ab". Zero
        /// returns with no effect, though every caller here checks for nonzero first.
        /// </summary>
        private void CheckStatus(uint status)
        {
            if (status == 0)
            {
                return;
            }
            else if (status == 0x80090026)
            {
                throw new BleException("Inner Error: The supplied handle is invalid.");
            }
            else if (status == 0x80090028)
            {
                throw new BleException("Inner Error: The buffer supplied to a function was too small.");
            }
            else if (status == 0x80090029)
            {
                throw new BleException("Inner Error: The requested operation is not supported.");
            }
            else if (status == 0x80090027)
            {
                throw new BleException("Inner Error: The parameter is incorrect.");
            }
            else
            {
                throw new BleException("Inner Error: 0x" + Convert.ToString((long)status, 16));
            }
        }
    }
}
