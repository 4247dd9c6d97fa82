/*
 * Two ciphers: one derives its key once, at construction, from fixed text and salt, and uses
 * 12-byte random IVs; the other is a CBC cipher with no padding whose encryptor and decryptor
 * differ only in CipherTransform's direction flag.
 */
using System.Security.Cryptography;
namespace nsoftware.IPWorksBLE.Cryptography {
    internal sealed class FixedKeyCipher : CipherBase {
        public FixedKeyCipher() {
            // Unicode encoding gives UTF-16, two bytes per character, as key material.
            byte[] keyMaterial = System.Text.Encoding.Unicode.GetBytes(CryptoUtil.FixedKeyText);
            CryptoUtil.DeriveKey(KeyBuffer, CryptoUtil.FixedKeySalt, keyMaterial);
        }
        public override void GenerateIV() {
            SetIV(RandomSource.GetBytes(12));
        }
    }
    internal sealed class AesCbcAlgorithm : BlockCipherBase {
        public AesCbcAlgorithm() {
            // Legal key sizes are 128, 192 or 256 bits; the default below is 256.
            LegalKeySizesValue = new System.Security.Cryptography.KeySizes[] { new System.Security.Cryptography.KeySizes(128, 256, 64) };
            LegalBlockSizesValue = new System.Security.Cryptography.KeySizes[] { new System.Security.Cryptography.KeySizes(128, 128, 0) };
            BlockSizeValue = 128;
            FeedbackSizeValue = 128;
            KeySizeValue = 256;
            ModeValue = System.Security.Cryptography.CipherMode.CBC;
            PaddingValue = System.Security.Cryptography.PaddingMode.None;
        }
        public override ICryptoTransform CreateDecryptor(byte[] key, byte[] iv) {
            return new CipherTransform(key, iv, false, ModeValue, PaddingValue, FeedbackSize);
        }
        public override ICryptoTransform CreateEncryptor(byte[] key, byte[] iv) {
            return new CipherTransform(key, iv, true, ModeValue, PaddingValue, FeedbackSize);
        }
        public override void GenerateIV() {
            // 128-bit block gives 128 / 8 = 16 random IV bytes.
            SetIV(RandomSource.GetBytes(BlockSizeValue / 8));
        }
        public override void GenerateKey() {
            // Reads KeySizeValue when called, so the default 256 bits yields 32 bytes.
            SetKey(RandomSource.GetBytes(KeySizeValue / 8));
        }
    }
}
