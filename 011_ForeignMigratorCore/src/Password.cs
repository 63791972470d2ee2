using System.Security.Cryptography;
using System.Text;

namespace ForeignMigratorCore
{
    public static class Password
    {
        private const string c_chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";

        /// <summary>
        /// A string of the given length of letters and digits, each drawn from a cryptographic
        /// random source.
        /// </summary>
        public static string GenerateRandomString(int length)
        {
            StringBuilder result = new StringBuilder(length);
            byte[] buffer = new byte[4];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            {
                while (result.Length < length)
                {
                    rng.GetBytes(buffer);
                    uint value = System.BitConverter.ToUInt32(buffer, 0);
                    // Values of the last incomplete round are drawn again, so every character is
                    // equally likely.
                    if (value >= uint.MaxValue - uint.MaxValue % (uint)c_chars.Length)
                        continue;
                    result.Append(c_chars[(int)(value % (uint)c_chars.Length)]);
                }
            }
            return result.ToString();
        }
    }
}
