// Stand-in for the CRM helper library's RandomKeyGenerator: random keys drawn from given letters and numbers.
using System;
using System.Security.Cryptography;
using System.Text;

namespace CandyWrapper
{
    public class RandomKeyGenerator
    {
        public string KeyLetters { get; set; } = "";
        public string KeyNumbers { get; set; } = "";
        // Length of the generated key.
        public int KeyChars { get; set; }

        // KeyChars characters, each drawn uniformly from KeyLetters and KeyNumbers together.
        public string Generate()
        {
            var pool = KeyLetters + KeyNumbers;
            var limit = uint.MaxValue - uint.MaxValue % (uint)pool.Length;
            var sb = new StringBuilder();
            var buffer = new byte[4];
            using (var rng = RandomNumberGenerator.Create())
                while (sb.Length < KeyChars)
                {
                    rng.GetBytes(buffer);
                    var value = BitConverter.ToUInt32(buffer, 0);
                    if (value < limit) sb.Append(pool[(int)(value % (uint)pool.Length)]);
                }
            return sb.ToString();
        }
    }
}
