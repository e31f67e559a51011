/*
 * Pins the FIPS_SHA1 output for a fixed input and checks that CheckHash rejects a different input
 * against that digest.
 */
using MelsaRia.Internal;
using Xunit;

namespace ToolsTests
{
    public class HashTests
    {
        [Fact]
        public void FipsSha1GivesAKeyedSha1Digest()
        {
            Assert.Equal("c03b3920d2333c0a4ee40a0f137c2a9ef19f0c2c", Hash.GetHash("File 1", Hash.HashType.FIPS_SHA1));
            Assert.False(Hash.CheckHash("File 2", Hash.GetHash("File 1", Hash.HashType.FIPS_SHA1), Hash.HashType.FIPS_SHA1));
        }
    }
}
