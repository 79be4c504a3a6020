/*
 * Generic swap helpers and non-zero random integers drawn from the cryptographic
 * RandomNumberGenerator.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Security.Cryptography;

namespace Logging
{
    public static class RandomUtil
    {
        public static void Swap<T>(ref T first, ref T second)
        {
            T temp = first;

            first = second;
            second = temp;
        }

        /// <summary>
        /// Returns the same list so that calls can be chained; indexes outside the list throw from
        /// the indexer.
        /// </summary>
        public static IList<T> SwapElements<T>(this IList<T> list, int first, int second)
        {
            T temp = list[first];
            list[first] = list[second];
            list[second] = temp;

            return list;
        }

        public static ulong NextRandomUlong()
        {
            byte[] buffer = new byte[8];
            ulong value;
            // A new generator is created and disposed on each call.
            using (RandomNumberGenerator generator = RandomNumberGenerator.Create())
            {
                // Zero is rejected and redrawn, so the result ranges from 1 to ulong.MaxValue.
                do
                {
                    generator.GetBytes(buffer);
                    value = BitConverter.ToUInt64(buffer, 0);
                } while (value == 0);
            }

            return value;
        }

        public static UInt32 NextRandomUint()
        {
            byte[] buffer = new byte[4];
            uint value;
            using (RandomNumberGenerator generator = RandomNumberGenerator.Create())
            {
                // The same loop over four bytes, so the result ranges from 1 to uint.MaxValue.
                do
                {
                    generator.GetBytes(buffer);
                    value = BitConverter.ToUInt32(buffer, 0);
                } while (value == 0);
            }

            return value;
        }
    }
}
