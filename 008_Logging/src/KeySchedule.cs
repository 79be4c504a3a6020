using System.Text;

namespace Logging
{
    /// <summary>
    /// Keystream ("gamma") cipher of the product-key check: a 256-byte permutation is keyed with
    /// the UTF-8 bytes of a pass phrase, and its output stream is XORed over the data. Applying
    /// d twice with the same phrase restores the data.
    /// </summary>
    internal class KeySchedule
    {
        private readonly byte[] state = new byte[256];
        private int i, j;

        public KeySchedule(string phrase)
        {
            byte[] key = Encoding.UTF8.GetBytes(phrase);
            for (int n = 0; n < 256; n++)
                state[n] = (byte)n;
            for (int n = 0, m = 0; n < 256; n++)
            {
                m = (m + state[n] + key[n % key.Length]) & 0xFF;
                Swap(n, m);
            }
        }

        private void Swap(int a, int b)
        {
            byte t = state[a];
            state[a] = state[b];
            state[b] = t;
        }

        /// <summary>
        /// Deciphers data in place, continuing the keystream from any earlier call.
        /// </summary>
        public void d(byte[] data)
        {
            for (int n = 0; n < data.Length; n++)
            {
                i = (i + 1) & 0xFF;
                j = (j + state[i]) & 0xFF;
                Swap(i, j);
                data[n] ^= state[(state[i] + state[j]) & 0xFF];
            }
        }
    }
}
