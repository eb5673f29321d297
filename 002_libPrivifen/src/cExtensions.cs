/*
 * Extension helpers for WinForms text boxes, fixed-width number formatting, substring trimming and
 * a one-byte additive checksum written as two hex characters. The text box helper hands its work
 * to the UI thread when called from another thread. The number formatters pad on the left and keep
 * the rightmost characters, so each result is exactly the requested width. The checksum methods
 * add up the bytes, keep the low eight bits and map each four-bit half to a hex digit.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace libPrivifen
{
    public static class cExtensions
    {
        public static void AppendTextBoxText(this TextBox textBox, string text)
        {
            // Off the UI thread, BeginInvoke queues the append and returns without waiting. Both
            // branches then move the caret to the end and scroll, so the newest text stays
            // visible.
            if (textBox.InvokeRequired)
            {
                textBox.BeginInvoke(new Action(() =>
                {
                    textBox.AppendText(text);
                    textBox.SelectionStart = textBox.Text.Length;
                    textBox.SelectionLength = 0;
                    textBox.ScrollToCaret();
                }));
            }
            else
            {
                textBox.AppendText(text);
                textBox.SelectionStart = textBox.Text.Length;
                textBox.SelectionLength = 0;
                textBox.ScrollToCaret();
            }
        }

        /// <summary>
        /// Converts a float input into a string to a tenths place
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public static string DDString(this float input)
        {
            return input.FloatToString(3, 1);
        }

        public static string JudgeString(this float input)
        {
            return input.FloatToString(4, 1);
        }

        public static string ScoreString(this float input)
        {
            return input.FloatToString(6, 2);
        }

        public static string FloatToString(this float input, int length, int numDecimals)
        {
            // A new NumberFormatInfo uses culture-independent defaults, so the separator is always
            // a period. Example: 3.14159 with length 6 and 2 decimals formats as "3.14", is padded
            // to ten characters, and its last six give "  3.14". A value wider than length loses
            // its leading characters: 12345.6 at length 4 gives "45.6".
            return String.Join("", ("".PadLeft(length) + String.Format(new NumberFormatInfo { NumberDecimalDigits = numDecimals }, "{0:F}", input)).ToCharArray().Reverse().Take(length).Reverse());
        }

        public static string FloatToString(this float? input, int length, int numDecimals)
        {
            // A null input formats as an empty string, so the result is length spaces.
            return String.Join("", ("".PadLeft(length) + String.Format(new NumberFormatInfo { NumberDecimalDigits = numDecimals }, "{0:F}", input)).ToCharArray().Reverse().Take(length).Reverse());
        }

        public static string DecimalToString(this decimal input, int length, int numDecimals)
        {
            return String.Join("", ("".PadLeft(length) + String.Format(new NumberFormatInfo { NumberDecimalDigits = numDecimals }, "{0:F}", input)).ToCharArray().Reverse().Take(length).Reverse());
        }

        public static string ReverseString(this string s)
        {
            var charArray = s.ToCharArray();
            Array.Reverse(charArray);
            return new string(charArray);
        }

        /// <summary>
        /// Gets the right portion of a string of a specified length.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="length">The number of characters you wish returned.</param>
        /// <returns></returns>
        public static string Right(this string value, int length)
        {
            // Null or empty input gives String.Empty, not null. A length at or above the string's
            // length returns the whole string.
            if (String.IsNullOrEmpty(value))
                return String.Empty;
            if (value.Length > length)
            {
                return value.Substring(value.Length - length);
            }
            return value;
        }

        /// <summary>
        /// Gets the left portion of a string with specified maximum length.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="maxLength">Maximum number of characters to return.</param>
        /// <returns></returns>
        public static string Left(this string value, int maxLength)
        {
            // Unlike Right, a null input comes back as null. A negative maxLength is treated as
            // its absolute value.
            if (string.IsNullOrEmpty(value)) return value;
            maxLength = Math.Abs(maxLength);

            return (value.Length <= maxLength
                   ? value
                   : value.Substring(0, maxLength)
                   );
        }

        public static string CalculateCRC(this byte[] bData)
        {
            var hexDigits = new[] { "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F", };
            uint uiSum = 0;
            foreach (uint b in bData)
                uiSum += b;

            // Example: bytes 0x41, 0x42 and 0x43 sum to 0xC6 (198). The high half is 12, giving
            // "C", and the low half is 6, giving "6", so the result is "C6".
            uiSum = (uiSum & 0xFF);

            uint crc1 = uiSum >> 4;
            uint crc2 = uiSum & 15;

            return hexDigits[crc1] + hexDigits[crc2];
        }

        public static string CalculateCRC(this string sData)
        {
            var hexDigits = new[] { "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F", };
            uint uiSum = 0;
            // Encoding.ASCII replaces any non-ASCII character with '?' (0x3F) before summing, so
            // such characters all count the same.
            foreach (uint b in Encoding.ASCII.GetBytes(sData))
                uiSum += b;

            uiSum = (uiSum & 0xFF);

            uint crc1 = uiSum >> 4;
            uint crc2 = uiSum & 15;

            return hexDigits[crc1] + hexDigits[crc2];
        }
    }
}
