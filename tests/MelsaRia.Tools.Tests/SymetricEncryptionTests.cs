using MelsaRia.Tools;
using Xunit;

namespace ToolsTests
{
    public class SymetricEncryptionTests
    {
        [Fact]
        public void EncryptThenDecryptGivesTheTextBack()
        {
            var enc = new SymetricEncryption("EncryptPassword");
            var cipher = enc.Encrypt("ImageId=12345&Side=F");
            Assert.NotEqual("ImageId=12345&Side=F", cipher);
            Assert.Equal("ImageId=12345&Side=F", new SymetricEncryption("EncryptPassword").Decrypt(cipher));
            Assert.Equal("Prüfung 1", enc.DecryptFIPS(enc.EncryptFIPS("Prüfung 1")));
            Assert.Null(enc.EncryptFIPS(null));
        }
    }
}
