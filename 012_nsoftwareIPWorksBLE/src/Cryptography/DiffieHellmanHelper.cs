/*
 * Builds ephemeral Diffie-Hellman key pairs and derives shared secrets. It does so by packing
 * BigNumber values into fixed-layout byte blobs and passing them to NativeCrypt calls.
 * GenerateDhKeyPair sends the prime and generator, then reads the private and public values back
 * out of an exported blob and returns them as BigNumbers. The three derive methods form a chain:
 * DeriveSecretSimple and DeriveSecret fill in defaults and end in DeriveSecretWithParams. That
 * method imports the remote public key and the local key pair, runs the agreement, then sizes and
 * reads the derived output. Each handle and unmanaged buffer the methods obtain is released in a
 * finally block, so a BleException thrown at any step still lets those be released.
 */
using System;
using System.Runtime.InteropServices;

namespace nsoftware.IPWorksBLE.Cryptography
{
    /*
     * Collection of security-related helper functions for Diffie-Hellman
     * 
     */
    internal sealed class DiffieHellmanHelper
    {
        /*
         * Generates an Ephemeral Diffie Hellman Key Pair
         * 
         * Parameters:
         *     generator:
         *         The generator of the Diffie-Hellman group.
         *     prime:
         *         The prime modulus of the Diffie-Hellman group.
         *     keySize: 
         *         The key size of the Diffie-Hellman key to use.
         * Return:
         *     An array holding the generated private key and public key, in this order.
         */
        public static BigNumber[] GenerateDhKeyPair(BigNumber generator, BigNumber prime, int keySize)
        {
            // Both handles start as IntPtr.Zero so the finally block can tell which ones were
            // actually obtained and release only those.
            IntPtr phAlgorithm = IntPtr.Zero;
            IntPtr phKey = IntPtr.Zero;
            // Integer division truncates: a keySize of 2048 gives 256 bytes, and 2050 also gives
            // 256. The prime and generator are laid out at this width below, so the cap of 512
            // bytes matches the 4096-bit limit in the message.
            int byteCount = keySize / 8;
            if (byteCount > 512)
            {
                throw new BleException(1004, "The DH key size should less than or equal to 4096 bits.");
            }
            // The results feed the parameter blob below, which copies exactly byteCount bytes from
            // each, so both must be at least that long.
            byte[] arr1 = CryptoUtil.C(byteCount, prime.l());
            byte[] arr2 = CryptoUtil.C(byteCount, generator.l());
            // The algorithm handle is obtained before the try block, so if this call fails nothing
            // has been acquired yet and the exception needs no cleanup.
            int err = NativeCrypt.k(out phAlgorithm, NativeCrypt.avh, null, 0);
            if (err != 0)
            {
                throw new BleException(1003, "Cannot open Diffie Hellman algorithm provider.");
            }
            try
            {
                // The size is passed as byteCount * 8 rather than keySize, so a truncated request
                // such as 2050 is passed on as 2048.
                err = NativeCrypt.E(phAlgorithm, out phKey, byteCount * 8, 0);
                if (err != 0)
                {
                    throw new BleException(1004, "Cannot generate Diffie Hellman key pair.");
                }
                // The parameter blob is three 4-byte header fields followed by the prime and the
                // generator at byteCount bytes each. For 2048 bits that is 12 + 256 * 2 = 524
                // bytes, and the copies below fill it exactly with no gap.
                int keyLength = 12 + byteCount * 2;
                byte[] pBuffer = new byte[keyLength];
                // The first header field is the total blob length and the third is the per-value
                // width, both as BitConverter bytes in machine byte order; the second is four
                // bytes copied from NativeCrypt.r.
                byte[] oblength = BitConverter.GetBytes(keyLength);
                byte[] q_incremented_array_length = BitConverter.GetBytes(byteCount);
                int offset = 0;
                Array.Copy(oblength, 0, pBuffer, offset, 4);
                offset += 4;
                Array.Copy(NativeCrypt.r, 0, pBuffer, offset, 4);
                offset += 4;
                Array.Copy(q_incremented_array_length, 0, pBuffer, offset, 4);
                offset += 4;
                Array.Copy(arr1, 0, pBuffer, offset, byteCount);
                offset += byteCount;
                Array.Copy(arr2, 0, pBuffer, offset, byteCount);
                offset += byteCount;
                // The parameters are set on phKey before the following call on the same handle,
                // and the blob is exported only after both have succeeded.
                err = NativeCrypt.C(phKey, NativeCrypt.avi, pBuffer, 0);
                if (err != 0)
                {
                    throw new BleException(1004, "Cannot import Diffie Hellman parameters.");
                }
                err = NativeCrypt.k(phKey, 0);
                if (err != 0)
                {
                    throw new BleException(1004, "Cannot generate Diffie Hellman key pair.");
                }
                int blobLength = 0;
                // The first call, with a null buffer and zero length, supplies blobLength, which
                // sizes the buffer handed to the second call.
                err = NativeCrypt.c(phKey, IntPtr.Zero, NativeCrypt.avj, null, 0, out blobLength, 0);
                if (err != 0)
                {
                    throw new BleException(1004, "Cannot generate Diffie Hellman key pair.");
                }
                byte[] keyBlob = new byte[blobLength];
                err = NativeCrypt.c(phKey, IntPtr.Zero, NativeCrypt.avj, keyBlob, keyBlob.Length, out blobLength, 0);
                if (err != 0)
                {
                    throw new BleException(1004, "Cannot generate Diffie Hellman key pair.");
                }
                // The value width is read from bytes 4 to 7 of the exported blob, and the values
                // start at offset 8, each offset64 bytes wide. With a width of 256, the bytes at 8
                // + 2 * 256 = 520 go into x and those at 8 + 3 * 256 = 776 into y.
                int offset64 = (int)DataUtil.vD(keyBlob, 4, 4);
                byte[] x = new byte[offset64];
                byte[] y = new byte[offset64];
                Array.Copy(keyBlob, 8 + 2 * offset64, x, 0, offset64);
                Array.Copy(keyBlob, 8 + 3 * offset64, y, 0, offset64);
                // The later field, y, is returned first as the private key and x second as the
                // public key, matching the order the header comment promises to callers.
                return new BigNumber[] {
                    new BigNumber(1, y),   // Private
                    new BigNumber(1, x)    // Public
                };
            }
            finally
            {
                // Runs on success and after any throw inside the try; the algorithm handle and the
                // key handle each go to their own release call.
                if (phAlgorithm != IntPtr.Zero)
                {
                    NativeCrypt.G(phAlgorithm, 0);
                }
                if (phKey != IntPtr.Zero)
                {
                    NativeCrypt.k(phKey);
                }
            }
        }

        /*
         * Derives a shared secret from a local key pair and remote public key
         * 
         * Parameters:
         *     remotePublicKey:
         *         The remote's public key.
         *     localPublicKey:
         *         The local public key, or null.
         *     localPrivateKey:
         *         The local private key.
         *     prime, generator:
         *         The Diffie-Hellman group.
         *     derivationFunction, secondaryFunction, utf8SharedInfo, utf8ProtocolID:
         *         The key derivation function and its hash algorithm, prepended and appended data.
         * Return:
         *     The derived shared secret.
         */
        public static byte[] DeriveSecretSimple(BigNumber remotePublicKey, BigNumber localPrivateKey, BigNumber prime, BigNumber generator)
        {
            // Passes null for the local public key; DeriveSecretWithParams still builds a field of
            // the full width for it, so a caller holding only the private value can derive a
            // secret.
            return DeriveSecret(
                remotePublicKey,
                null,
                localPrivateKey,
                prime,
                generator);
        }
        public static byte[] DeriveSecret(BigNumber remotePublicKey, BigNumber localPublicKey, BigNumber localPrivateKey, BigNumber prime, BigNumber generator)
        {
            // Uses NativeCrypt.avl as the derivation function, with no secondary function, shared
            // info or protocol ID; that value also decides the byte reversal at the end of
            // DeriveSecretWithParams.
            return DeriveSecretWithParams(
                remotePublicKey,
                localPublicKey,
                localPrivateKey,
                prime,
                generator,
                NativeCrypt.avl,
                null,
                null,
                null);
        }
        public static byte[] DeriveSecretWithParams(BigNumber remotePublicKey, BigNumber localPublicKey, BigNumber localPrivateKey, BigNumber prime,
            BigNumber generator, string derivationFunction, string secondaryFunction, byte[] utf8SharedInfo, byte[] utf8ProtocolID)
        {
            // Every handle, unmanaged buffer and the pin handle start empty, so the single finally
            // block can release exactly what was acquired wherever a failure happens.
            IntPtr phAlgorithm = IntPtr.Zero;

            IntPtr phPublicKey = IntPtr.Zero;
            IntPtr phLocalKey = IntPtr.Zero;

            IntPtr phAgreedSecret = IntPtr.Zero;
            IntPtr phDerivedKeyBuffer = IntPtr.Zero;
            IntPtr phDerivedProtocolIdBuffer = IntPtr.Zero;
            IntPtr phDerivedSecondaryKeyBuffer = IntPtr.Zero;

            // Three descriptors, filled only when derivationFunction equals NativeCrypt.f: the
            // secondary function name, the shared info and the protocol ID, in that order.
            NativeCrypt.vT[] buffers = new NativeCrypt.vT[3];
            GCHandle buffersHandle = default(GCHandle);
            byte[] bobKeyMaterial = null;

            int err = NativeCrypt.k(out phAlgorithm, NativeCrypt.avh, null, 0);
            if (err != 0)
            {
                throw new BleException(1003, "Cannot open Diffie Hellman algorithm provider.");
            }
            try
            {
                byte[] primeBytes = prime.l();
                // Rounds the prime's byte length to a multiple of 8, down when the remainder is
                // under 4 and up otherwise: 256 stays 256, 257 becomes 256 and 260 becomes 264.
                // Every value below is brought to this width, and a result above 512 bytes is
                // rejected.
                int newKeyLength = primeBytes.Length - (primeBytes.Length % 8) + ((primeBytes.Length % 8) < 4 ? 0 : 8);
                if (newKeyLength > 512)
                {
                    throw new BleException(1004, "The DH key size should less than or equal to 4096 bits.");
                }

                byte[] remotePublicKeyBytes = CryptoUtil.C(newKeyLength, remotePublicKey.l());
                byte[] localPublicKeyBytes;
                if (localPublicKey == null)
                {
                    // A null local public key still needs a field of newKeyLength bytes, so that
                    // the private value lands at the offset the local blob expects.
                    localPublicKeyBytes = new byte[newKeyLength];
                }
                else
                {
                    localPublicKeyBytes = CryptoUtil.C(newKeyLength, localPublicKey.l());
                }
                byte[] localPrivateKeyBytes = CryptoUtil.C(newKeyLength, localPrivateKey.l());
                primeBytes = CryptoUtil.C(newKeyLength, primeBytes);
                byte[] generatorBytes = CryptoUtil.C(newKeyLength, generator.l());

                // The buffer is sized for the larger four-value local blob (8 + 4n bytes) and
                // reused for the three-value remote blob. The remote blob is passed with length 8
                // + 3n, so its trailing bytes are ignored: for n = 256 that is 1032 and 776 bytes.
                int keyMaterialSize = 8 + newKeyLength * 4;
                bobKeyMaterial = new byte[keyMaterialSize];
                byte[] keyLengthBytes = BitConverter.GetBytes(newKeyLength);
                int blobLength = 8 + newKeyLength * 3;
                int offset = 0;

                // Remote blob: a 4-byte magic from NativeCrypt.auz, the 4-byte width, then p, g
                // and the remote public value y, each newKeyLength bytes.
                Array.Copy(NativeCrypt.auz, 0, bobKeyMaterial, offset, 4);
                offset += 4;
                Array.Copy(keyLengthBytes, 0, bobKeyMaterial, offset, 4);
                offset += 4;
                // p
                Array.Copy(primeBytes, 0, bobKeyMaterial, offset, newKeyLength);
                offset += newKeyLength;
                // g
                Array.Copy(generatorBytes, 0, bobKeyMaterial, offset, newKeyLength);
                offset += newKeyLength;
                // y
                Array.Copy(remotePublicKeyBytes, 0, bobKeyMaterial, offset, newKeyLength);
                // Imported under NativeCrypt.avk into phPublicKey, using only the first blobLength
                // bytes of bobKeyMaterial.
                err = NativeCrypt.j(
                    phAlgorithm,
                    IntPtr.Zero,
                    NativeCrypt.avk,
                    ref phPublicKey,
                    bobKeyMaterial,
                    blobLength,
                    0
                    );
                if (err != 0)
                {
                    throw new BleException(1004, "Cannot import Diffie Hellman key pair. A");
                }

                // The local blob overwrites the whole buffer: a magic from NativeCrypt.I, the
                // width, then p, g, the local public value and the private value x, 8 + 4n bytes
                // in all.
                blobLength = 8 + newKeyLength * 4;
                offset = 0;

                Array.Copy(NativeCrypt.I, 0, bobKeyMaterial, offset, 4);
                offset += 4;
                Array.Copy(keyLengthBytes, 0, bobKeyMaterial, offset, 4);
                offset += 4;
                // p
                Array.Copy(primeBytes, 0, bobKeyMaterial, offset, newKeyLength);
                offset += newKeyLength;
                // g
                Array.Copy(generatorBytes, 0, bobKeyMaterial, offset, newKeyLength);
                offset += newKeyLength;
                // y
                Array.Copy(localPublicKeyBytes, 0, bobKeyMaterial, offset, newKeyLength);
                offset += newKeyLength;
                // x
                Array.Copy(localPrivateKeyBytes, 0, bobKeyMaterial, offset, newKeyLength);

                err = NativeCrypt.j(
                    phAlgorithm,
                    IntPtr.Zero,
                    NativeCrypt.avj,
                    ref phLocalKey,
                    bobKeyMaterial,
                    blobLength,
                    0
                    );
                if (err != 0)
                {
                    throw new BleException(1004, "Cannot import Diffie Hellman key pair.");
                }
                // Zeroes the buffer once both imports have succeeded, so the private value doesn't
                // stay in the managed array for the rest of the method.
                Array.Clear(bobKeyMaterial, 0, bobKeyMaterial.Length);

                // Do the key agreement.
                err = NativeCrypt.S(
                    phLocalKey,
                    phPublicKey,
                    ref phAgreedSecret,
                    0
                    );
                if (err != 0)
                {
                    throw new BleException(1005, "Cannot do Diffie Hellman key exchange.");
                }

                // Now, derive the key.
                uint resultLength = 0;
                // paramList stays a zeroed struct unless the NativeCrypt.f branch below fills it;
                // both derive calls receive it by ref either way.
                NativeCrypt.vP paramList = new NativeCrypt.vP();

                if (derivationFunction == NativeCrypt.f)
                {
                    // Set up our buffer descriptions.
                    buffers[0].F = NativeCrypt.avb;
                    // The size counts UTF-16 characters plus the terminating null at two bytes
                    // each, so a six-character name gives 14 bytes. secondaryFunction must be
                    // non-null on this branch, since its Length is read unguarded.
                    buffers[0].P = (secondaryFunction.Length + 1) * 2;
                    // Allocated with StringToCoTaskMemUni, so the finally block must release it
                    // with FreeCoTaskMem and not FreeHGlobal.
                    phDerivedSecondaryKeyBuffer = Marshal.StringToCoTaskMemUni(secondaryFunction);
                    buffers[0].h = phDerivedSecondaryKeyBuffer;

                    buffers[1].F = NativeCrypt.avc;
                    // Null or empty shared info gives a zero size and leaves the data pointer at
                    // IntPtr.Zero, with no allocation to free; the protocol ID below follows the
                    // same rule.
                    buffers[1].P = utf8SharedInfo != null ? utf8SharedInfo.Length : 0;
                    if (utf8SharedInfo != null && utf8SharedInfo.Length > 0)
                    {
                        phDerivedKeyBuffer = Marshal.AllocHGlobal(utf8SharedInfo.Length);
                        Marshal.Copy(utf8SharedInfo, 0, phDerivedKeyBuffer, utf8SharedInfo.Length);
                    }
                    buffers[1].h = phDerivedKeyBuffer;

                    buffers[2].F = NativeCrypt.avd;
                    buffers[2].P = utf8ProtocolID != null ? utf8ProtocolID.Length : 0;
                    if (utf8ProtocolID != null && utf8ProtocolID.Length > 0)
                    {
                        phDerivedProtocolIdBuffer = Marshal.AllocHGlobal(utf8ProtocolID.Length);
                        Marshal.Copy(utf8ProtocolID, 0, phDerivedProtocolIdBuffer, utf8ProtocolID.Length);
                    }
                    buffers[2].h = phDerivedProtocolIdBuffer;

                    // The derivation parameters are a buffer of buffers.
                    paramList.v = buffers.Length;
                    // The managed array is pinned so its address stays valid through both derive
                    // calls below.
                    buffersHandle = GCHandle.Alloc(buffers, GCHandleType.Pinned);
                    // Points at element 0 of the pinned array, and stays valid only while
                    // buffersHandle is allocated, which is until the finally block.
                    paramList.G = Marshal.UnsafeAddrOfPinnedArrayElement(buffers, 0);
                    paramList.h = 0;
                }

                // The first call will just get the size of the buffer.
                err = NativeCrypt.m(
                    phAgreedSecret,
                    derivationFunction,
                    ref paramList,
                    null,
                    0,
                    out resultLength,
                    0);

                if (err != 0)
                {
                    throw new BleException(1005, "Cannot derive Diffie Hellman key pair.");
                }

                // We should have a valid length now - time to allocate and get the actual content.
                byte[] derivedSecret = new byte[resultLength];
                err = NativeCrypt.m(
                    phAgreedSecret,
                    derivationFunction,
                    ref paramList,
                    derivedSecret,
                    resultLength,
                    out resultLength,
                    0);
                if (err != 0)
                {
                    throw new BleException(1005, "Cannot derive Diffie Hellman key pair.");
                }

                // Only the NativeCrypt.avl path, the default from DeriveSecret, reverses the whole
                // output in place; other derivation functions return the bytes as the second call
                // wrote them.
                if (derivationFunction == NativeCrypt.avl)
                {
                    Array.Reverse(derivedSecret, 0, derivedSecret.Length);
                }
                return derivedSecret;
            }
            finally
            {
                // Each unmanaged buffer is freed with the call matching its allocator, then the
                // pin is released, then the agreed secret, both imported keys and the algorithm
                // handle; this runs whether the method returns or throws.
                if (phDerivedSecondaryKeyBuffer != IntPtr.Zero)
                {
                    Marshal.FreeCoTaskMem(phDerivedSecondaryKeyBuffer);
                }
                if (phDerivedProtocolIdBuffer != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(phDerivedProtocolIdBuffer);
                }
                if (phDerivedKeyBuffer != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(phDerivedKeyBuffer);
                }
                if (buffersHandle.IsAllocated)
                {
                    buffersHandle.Free();
                }
                if (phAgreedSecret != IntPtr.Zero)
                {
                    NativeCrypt.t(phAgreedSecret);
                }
                if (phPublicKey != IntPtr.Zero)
                {
                    NativeCrypt.k(phPublicKey);
                }
                if (phLocalKey != IntPtr.Zero)
                {
                    NativeCrypt.k(phLocalKey);
                }
                if (phAlgorithm != IntPtr.Zero)
                {
                    NativeCrypt.G(phAlgorithm, 0);
                }
            } // End of finally.
        }
    } // End of DiffieHellmanHelper class.
}
