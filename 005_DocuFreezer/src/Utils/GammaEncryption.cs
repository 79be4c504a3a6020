using System.Text;

namespace Utils
{
    /// <summary>
    /// The keystream ("gamma") cipher of the serial and activation-key checks (Utils.Activation):
    /// a 256-byte permutation keyed with the UTF-8 bytes of a password, whose output stream is
    /// XORed over the data. It is the cipher that
    /// the Logging library holds, internal to it, as KeySchedule for its product-key check.
    /// </summary>
    public class GammaEncryption
    {
        private readonly byte[] state = new byte[256];
        private int i, j;

        public GammaEncryption(string password)
        {
            byte[] key = Encoding.UTF8.GetBytes(password ?? "");
            for (int n = 0; n < 256; n++)
                state[n] = (byte)n;
            if (key.Length == 0)
                return;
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

        /// <summary>Deciphers data in place, continuing the keystream of earlier calls.</summary>
        public void Decrypt(byte[] data)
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
