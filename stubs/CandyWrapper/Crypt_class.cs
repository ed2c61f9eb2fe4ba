// Stand-in for the CRM helper library's Crypt_class: AES encryption of text under a key string.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CandyWrapper
{
    public class Crypt_class
    {
        private readonly byte[] _key;

        public Crypt_class(string key)
        {
            using (var sha = SHA256.Create())
                _key = sha.ComputeHash(Encoding.UTF8.GetBytes(key ?? ""));
        }

        // Base64 of a random IV followed by the AES-CBC cipher text of the UTF-8 text.
        public string EncryptData(string plainText)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = _key;
                aes.GenerateIV();
                using (var ms = new MemoryStream())
                {
                    ms.Write(aes.IV, 0, aes.IV.Length);
                    using (var cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        var data = Encoding.UTF8.GetBytes(plainText);
                        cs.Write(data, 0, data.Length);
                    }
                    return Convert.ToBase64String(ms.ToArray());
                }
            }
        }

        // Throws on text that EncryptData did not make under the same key.
        public string DecryptData(string cipherText)
        {
            var data = Convert.FromBase64String(cipherText);
            using (var aes = Aes.Create())
            {
                aes.Key = _key;
                var iv = new byte[aes.BlockSize / 8];
                Array.Copy(data, iv, iv.Length);
                aes.IV = iv;
                using (var dec = aes.CreateDecryptor())
                    return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, iv.Length, data.Length - iv.Length));
            }
        }
    }
}
