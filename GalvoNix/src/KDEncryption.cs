using System;
using System.Security.Cryptography;
using System.Text;

namespace GalvoNix
{
    /// <summary>
    /// The reversible encryption of sam.ini's values and of the uploader's stored settings: AES
    /// over a fixed key, as Base64 text. Decrypt gives "" for any text that is not its own.
    /// </summary>
    public static class KDEncryption
    {
        private static readonly byte[] Key = Encoding.ASCII.GetBytes("KHData.KDEncryption.Key.32bytes!");
        private static readonly byte[] IV = Encoding.ASCII.GetBytes("KDEncryption.IV!");

        public static string Encrypt(string sPlain)
        {
            using (Aes oAes = Aes.Create())
            using (ICryptoTransform oEncryptor = oAes.CreateEncryptor(Key, IV))
            {
                byte[] aPlain = Encoding.UTF8.GetBytes(sPlain ?? "");
                return Convert.ToBase64String(oEncryptor.TransformFinalBlock(aPlain, 0, aPlain.Length));
            }
        }

        public static string Decrypt(string sEncrypted)
        {
            try
            {
                using (Aes oAes = Aes.Create())
                using (ICryptoTransform oDecryptor = oAes.CreateDecryptor(Key, IV))
                {
                    byte[] aEncrypted = Convert.FromBase64String(sEncrypted ?? "");
                    return Encoding.UTF8.GetString(oDecryptor.TransformFinalBlock(aEncrypted, 0, aEncrypted.Length));
                }
            }
            catch (Exception)
            {
                return "";
            }
        }
    }
}
