/*
 * Wraps BlowfishCore as an encrypting transform and a decrypting transform for the block-cipher
 * base classes. Each constructor fills that instance's own key tables through BlowfishCore.X
 * before any block is processed, and each later block call reads those tables through f or A.
 */
using System.Security.Cryptography;

namespace nsoftware.IPWorksBLE.Cryptography {
  internal sealed class BlowfishEncryptor : BlockCipherTransformBase {
    /// <summary>
    /// Instances share no tables, and they are filled only once, in the constructor.
    /// </summary>
    private uint[] subkeys = new uint[18];
    private uint[] sbox0  = new uint[256];
    private uint[] sbox1  = new uint[256];
    private uint[] sbox2  = new uint[256];
    private uint[] sbox3  = new uint[256];

    internal BlowfishEncryptor(byte[] key, byte[] iv, System.Security.Cryptography.CipherMode mode, System.Security.Cryptography.PaddingMode padding, int feedbackSize) : base(iv, 8, 8, mode, padding, feedbackSize) {

      BlowfishCore.X(key, subkeys, sbox0, sbox1, sbox2, sbox3);

      ls = true;
      lt = true;

    }

    protected override void EncryptBlock() {
      BlowfishCore.f(lx, subkeys, sbox0, sbox1, sbox2, sbox3);
    }
  }

  internal sealed class BlowfishDecryptor : BlockCipherDecryptBase {
    private uint[] subkeys = new uint[18];
    private uint[] sbox0 = new uint[256];
    private uint[] sbox1 = new uint[256];
    private uint[] sbox2 = new uint[256];
    private uint[] sbox3 = new uint[256];

    internal BlowfishDecryptor(byte[] key, byte[] iv, System.Security.Cryptography.CipherMode mode, System.Security.Cryptography.PaddingMode padding, int feedbackSize) : base(iv, 8, 8, mode, padding, feedbackSize) {

      BlowfishCore.X(key, subkeys, sbox0, sbox1, sbox2, sbox3);

      ls = true;
      lt = true;

    }

    protected override void TransformBlock() {
      // CFB and OFB decrypt by running the cipher in the same direction as encryption, so these
      // modes reuse the encryptor's call to f, and every other mode calls A.
      if (lz == System.Security.Cryptography.CipherMode.CFB || lz == System.Security.Cryptography.CipherMode.OFB) {
        BlowfishCore.f(lx, subkeys, sbox0, sbox1, sbox2, sbox3);
      } else {
        BlowfishCore.A(lx, subkeys, sbox0, sbox1, sbox2, sbox3);
      }
    }
  }

}
