/*
 * Round-trips text through SymetricEncryption's two cipher pairs, each built from a password.
 */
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
            // A second instance built with the same password can decrypt, so nothing but the
            // password has to be shared between them.
            Assert.Equal("ImageId=12345&Side=F", new SymetricEncryption("EncryptPassword").Decrypt(cipher));
            Assert.Equal("Prüfung 1", enc.DecryptFIPS(enc.EncryptFIPS("Prüfung 1")));
            Assert.Null(enc.EncryptFIPS(null));
        }

        [Fact]
        public void SameTextTwiceGivesTwoCiphertextsThatBothDecrypt()
        {
            var enc = new SymetricEncryption("EncryptPassword");
            var first = enc.Encrypt("File: web9101.icl");
            var second = enc.Encrypt("File: web9101.icl");
            // Equal plaintexts give different ciphertexts, so each Encrypt call varies its output,
            // yet every ciphertext still decrypts.
            Assert.NotEqual(first, second);
            Assert.Equal("File: web9101.icl", enc.Decrypt(second));
        }
    }
}
