/*
 * Checks the string helpers that the scoreboard packets rely on: fixed-width number text,
 * substrings that keep one end, and the two-hex-digit checksum.
 */
using System.Text;
using Xunit;

namespace libPrivifen.Tests
{
    public class ExtensionsTests
    {
        [Fact]
        public void FloatsArePaddedAndCutToTheirWidth()
        {
            Assert.Equal(" 7.5", 7.5f.FloatToString(4, 1));
            // 123.4 at one decimal is "123.4", five characters, so a width of 3 keeps its right
            // end.
            Assert.Equal("3.4", 123.4f.FloatToString(3, 1));
            Assert.Equal("    ", ((float?)null).FloatToString(4, 1));
            Assert.Equal("2.4", 2.35f.DDString());
            Assert.Equal("10.0", 10f.JudgeString());
            Assert.Equal("345.65", 345.65f.ScoreString());
            Assert.Equal("  0.00", 0f.ScoreString());
        }

        [Fact]
        public void RightAndLeftKeepTheirEnd()
        {
            Assert.Equal("105B", "5105B".Right(4));
            Assert.Equal("ab", "ab".Right(4));
            Assert.Equal(string.Empty, ((string)null).Right(2));
            Assert.Equal("Ann", "Ann Lee".Left(3));
            // A negative length gives the same three characters as a positive one.
            Assert.Equal("Ann", "Ann Lee".Left(-3));
            Assert.Null(((string)null).Left(3));
        }

        [Fact]
        public void ChecksumIsTheLowByteOfTheSumInHex()
        {
            // 0x41 + 0x42 = 0x83; an empty array sums to zero, which gives "00".
            Assert.Equal("83", new byte[] { 0x41, 0x42 }.CalculateCRC());
            Assert.Equal("00", new byte[0].CalculateCRC());
            Assert.Equal("83", "AB".CalculateCRC());
            Assert.Equal("B6", "000301000\u0002".CalculateCRC());
            // The string form and its ASCII bytes give the same checksum.
            Assert.Equal("000301000\u0002".CalculateCRC(), Encoding.ASCII.GetBytes("000301000\u0002").CalculateCRC());
        }
    }
}
