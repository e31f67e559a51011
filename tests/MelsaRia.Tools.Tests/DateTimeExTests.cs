using System;
using MelsaRia.Internal.Extensions;
using Xunit;

namespace ToolsTests
{
    public class DateTimeExTests
    {
        [Theory]
        [InlineData("2020-03-05", 1, "2020-03-06")]   // Thursday -> Friday
        [InlineData("2020-03-06", 1, "2020-03-09")]   // Friday -> Monday
        [InlineData("2020-03-06", 2, "2020-03-10")]   // Friday -> Tuesday
        [InlineData("2020-03-07", 1, "2020-03-09")]   // Saturday -> Monday
        [InlineData("2020-03-09", -1, "2020-03-06")]  // Monday -> previous Friday
        [InlineData("2020-03-07", 0, "2020-03-07")]   // zero days: unchanged, even on a weekend
        [InlineData("2014-12-31", 5, "2014-12-31")]   // before 2015: unchanged
        public void AddBusinessDaysSkipsWeekends(string start, int days, string expected)
        {
            Assert.Equal(DateTime.Parse(expected), DateTime.Parse(start).AddBusinessDays(days));
        }

        [Fact]
        public void TimeZoneRules()
        {
            var eastern = TimeZoneInfo.CreateCustomTimeZone("Test-5", TimeSpan.FromHours(-5), "Test-5", "Test-5");
            var central = TimeZoneInfo.CreateCustomTimeZone("Test+1", TimeSpan.FromHours(1), "Test+1", "Test+1");

            // 03:00 UTC on the 10th is still the 9th at -5: that day starts at 05:00 UTC on the 9th.
            var utc = new DateTime(2020, 3, 10, 3, 0, 0, DateTimeKind.Utc);
            Assert.Equal(new DateTime(2020, 3, 9, 5, 0, 0), utc.AtStartOfDay(eastern));
            Assert.Equal(new DateTime(2020, 3, 10, 4, 59, 59, 999), utc.AtEndOfDay(eastern));

            Assert.Equal(new DateTime(2020, 3, 10, 9, 0, 0), new DateTime(2020, 3, 10, 3, 0, 0).ConvertToTimeZone(eastern, central));
            Assert.True(new DateTime(2020, 3, 8).IsWeekend());
            Assert.False(new DateTime(2014, 3, 8).IsWeekend());
        }
    }
}
