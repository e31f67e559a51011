/*
 * Checks StringEx's parsing extensions on empty, null and malformed input.
 */
using System;
using MelsaRia.Internal.Extensions;
using Xunit;

namespace ToolsTests
{
    public class StringExTests
    {
        [Fact]
        public void NumberParsing()
        {
            Assert.Equal(0, "".ToInteger());
            // NegOne changes only the null result; the malformed 12x on the next line still gives
            // 0.
            Assert.Equal(-1, ((string)null).ToInteger(StringEx.EIntNull.NegOne));
            Assert.Equal(0, "12x".ToInteger(StringEx.EIntNull.NegOne));
            Assert.Equal(42, "42".ToIntegerOrNull());
            // Text with a decimal point is not an integer, so the OrNull form gives null.
            Assert.Null("4.2".ToIntegerOrNull());
            Assert.Null("".ToDecimalOrNull());
            Assert.Equal(1234567890123L, "1234567890123".ToLongOrNull());
        }

        [Fact]
        public void BoolAndDateParsing()
        {
            Assert.True("".ToBool(true));
            Assert.True("TRUE".ToBool());
            Assert.True("yes".ToBool(true));
            Assert.False("false".ToBool(true));
            Assert.Null(" ".Trim().ToBoolOrNull());
            Assert.Equal(new DateTime(2018, 1, 3), "20180103".ToDateTime(true));
            Assert.Equal(default(DateTime), "".ToDateTime(true));
            // Month 13 makes the conversion throw a plain Exception whose message names its
            // source.
            var ex = Assert.Throws<Exception>(() => "20181301".ToDateTime(true));
            Assert.StartsWith("(StringEx.ConvertToDate)", ex.Message);
            // The OrNull form throws rather than returning null when the text is not a date.
            Assert.Throws<Exception>(() => "not a date".ToDateTimeOrNull());
        }
    }
}
