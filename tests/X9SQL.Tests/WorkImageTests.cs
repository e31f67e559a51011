using MelsaRia.X9SQL.Images;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Xunit;

namespace X9SQL.Tests
{
    /// <summary>Check images fitted to the viewer's box, as the image pages ask for them.</summary>
    public class WorkImageTests
    {
        [Fact]
        public void ModifiedImageIsScaledToFitTheBox()
        {
            var ms = new MemoryStream();
            using (var b = new Bitmap(800, 400)) b.Save(ms, ImageFormat.Png);
            float w, h;
            var png = WorkImage.GetModifiedImage(ms.ToArray(), ImageFormat.Png, "", 400, 400, out w, out h);
            using (var fitted = new Bitmap(new MemoryStream(png)))
                Assert.Equal(new Size(416, 208), fitted.Size); // the width is taken up to 416, a multiple of 32
            Assert.Equal(800f, w);
        }
    }
}
