/*
 * Decrypts a base64 string laid out as a 32-byte salt, a 32-byte IV and CBC cipher text, and
 * returns the UTF-8 plain text. The pass phrase and salt give a 32-byte key through
 * Rfc2898DeriveBytes, and the 256-bit block size needs a 32-byte IV.
 */
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace HoaDonBangKeToXML_V2
{
    /// <summary>
    /// Decrypts text made by the advanced cipher (Rijndael 256, key from the pass phrase):
    /// [32 bytes of salt] + [32 bytes of IV] + [cipher text], in base64.
    /// </summary>
    public static class StringCipher
    {
        private const int Keysize = 256;
        private const int DerivationIterations = 1000;

        public static string Decrypt(string cipherText, string passPhrase)
        {
            byte[] cipherTextBytesWithSaltAndIv = System.Convert.FromBase64String(cipherText);
            // Keysize / 8 is 32, so bytes 0–31 are the salt, 32–63 the IV and 64 onward the cipher
            // text. An input shorter than 64 bytes leaves the IV short, and decryption fails.
            byte[] saltStringBytes = cipherTextBytesWithSaltAndIv.Take(Keysize / 8).ToArray();
            byte[] ivStringBytes = cipherTextBytesWithSaltAndIv.Skip(Keysize / 8).Take(Keysize / 8).ToArray();
            byte[] cipherTextBytes = cipherTextBytesWithSaltAndIv.Skip((Keysize / 8) * 2).ToArray();

            Rfc2898DeriveBytes password = new Rfc2898DeriveBytes(passPhrase, saltStringBytes, DerivationIterations);
            // The 1000 iterations and the stored salt must match those used when encrypting.
            // Otherwise the key differs and PKCS7 unpadding throws.
            byte[] keyBytes = password.GetBytes(Keysize / 8);
            // A 256-bit block size lies outside AES, which is fixed at 128, so RijndaelManaged is
            // needed here.
            using (RijndaelManaged symmetricKey = new RijndaelManaged { BlockSize = Keysize, Mode = CipherMode.CBC, Padding = PaddingMode.PKCS7 })
            using (ICryptoTransform decryptor = symmetricKey.CreateDecryptor(keyBytes, ivStringBytes))
            using (MemoryStream memoryStream = new MemoryStream(cipherTextBytes))
            using (CryptoStream cryptoStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read))
            using (StreamReader reader = new StreamReader(cryptoStream, Encoding.UTF8))
                return reader.ReadToEnd();
        }
    }
}
