using MelsaRia.X9SQL.ICL;
using System.Text;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>The load job's record parser on records laid out as the X9.37 standard gives them.</summary>
    public class IclRecordJobTests
    {
        [Fact]
        public void AccountTotalRecordReadsItsFourteenDigitAmount()
        {
            // 40, routing, low and high account, item count, amount (14), user field, reserved: 80 characters.
            var text = "40" + "123456780" + "000000000000001111" + "000000000000009999" + "000000000002" + "00000000012550" + "USER" + "   ";
            var buf = Encoding.ASCII.GetBytes(text);
            var rec = RecordFactory.GetRecord("40", "", "x.icl", "", 0, 0, "", 1);
            rec.Parse(buf, buf.Length, new ASCIIEncoding(), true);

            Assert.Equal("00000000012550", rec.Field(6));
            Assert.Equal("USER", rec.Field(7));
        }
    }
}
