/*
 * Checks axConfig's typed getters against values set in the test project's config file, and checks
 * that a missing or empty key yields the default passed in.
 */
using MelsaRia.Tools;
using System;
using System.IO;
using Xunit;

namespace ToolsTests
{
    /// <summary>
    /// Reads MelsaRia.Tools.Tests.dll.config (App.config of this project).
    /// </summary>
    public class AxConfigTests
    {
        [Fact]
        public void ReadsTypedValues()
        {
            Assert.Equal(7, axConfig.GetConfigValueAsInt("NumberOfRetries", 10));
            Assert.True(axConfig.GetConfigValueAsBool("EnableSOA", false));
            Assert.False(axConfig.GetConfigValueAsBool("ConvertToCsv", true));
            Assert.Equal(12.50m, axConfig.GetConfigValueAsDecimal("FeeAmount", 15m));
            // A time-of-day value comes back as that time on today's date, here 23:30.
            Assert.Equal(DateTime.Today.AddHours(23.5), axConfig.GetConfigValueAsDateTime("PurgeTime", DateTime.Today));
            Assert.Equal(new DateTime(2019, 2, 3), axConfig.GetConfigValueAsDateTime("ArchiveSchemeStartDate", new DateTime(2000, 1, 1)));
            Assert.Equal("Standard", axConfig.GetConfigValue("DefaultIclFormat", "Default"));
            // A relative directory comes back joined to the application's base directory instead
            // of the default.
            Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config"), axConfig.GetConfigValueAsAbsolutePath("ConfigDir", "/tmp"));
        }

        [Fact]
        public void MissingOrEmptyKeysGiveTheDefault()
        {
            Assert.Equal(10, axConfig.GetConfigValueAsInt("NoSuchKey", 10));
            Assert.True(axConfig.GetConfigValueAsBool("NoSuchKey", true));
            Assert.Equal("DALSANO", axConfig.GetConfigValue("SystemShortName", "DALSANO"));
            // Without a default, the getter gives an empty string.
            Assert.Equal(string.Empty, axConfig.GetConfigValue("NoSuchKey"));
            // An empty default stays empty instead of being joined to the base directory.
            Assert.Equal("", axConfig.GetConfigValueAsAbsolutePath("NoSuchKey", ""));
        }
    }
}
