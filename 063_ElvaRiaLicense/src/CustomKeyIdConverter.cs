/*
 * Converts between integer customer ids and eight-digit uppercase hex keys: ToKey encodes an id,
 * and ToCustomId decodes a key after checking that it re-encodes to itself.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Globalization;

namespace ElvaRia.License
{
    public static class CustomKeyIdConverter
    {
        /// <summary>
        /// Accepts only strings of exactly eight uppercase hex digits that encode back to the same
        /// string, so lowercase input or any altered key throws LicenseException.
        /// </summary>
        public static int ToCustomId(string key)
        {
            Regex regex = new Regex("^[0-9A-F]{8}$");
            if (regex.IsMatch(key))
            {
                if (ToKey(_toCustomerId(key)) != key)
                {
                    throw new LicenseException("This is not a valid key.");
                }
            }
            else
            {
                throw new LicenseException("This is not a valid key.");
            }

            return _toCustomerId(key);
        }

        public static string ToKey(int id)
        {
            // Example: id 1234 becomes 1244, giving head 12 and tail 2244. Then 12 * 2244 = 26928,
            // which is 6930 hex, and 12 + 6 = 18, which is 12 hex, giving "693012" padded to
            // "00693012". The shifted id must print with at least two characters for Substring.
            id = id + 10;
            int head = int.Parse(id.ToString().Substring(0, 2));
            int tail = id + 1000;

            // For a head between 10 and 99, head + 6 lies between 16 and 105, which is always two
            // hex digits, so decoding can take the last two characters.
            return ((head * tail).ToString("X") + (head + 6).ToString("X")).PadLeft(8, '0');
        }

        private static int _toCustomerId(string key)
        {
            // Reverses ToKey: "00693012" splits into 006930 and 12, then 26928 / (18 - 6) = 2244,
            // and 2244 minus 1010 gives 1234.
            string tail = key.Substring(key.Length - 2, 2);
            string head = key.Remove(key.Length - 2, 2);

            int headHex = int.Parse(tail, NumberStyles.HexNumber);
            int id = int.Parse(head, NumberStyles.HexNumber) / (headHex - 6) - 1000 - 10; // get customer id
            return id;
        }
    }
}
