using System.Drawing;

namespace MelsaRia.IRDPrint
{
    /// <summary>
    /// A paper form: an IRD stock of the renderer (ampPAPER) or a printer's own paper (gdiPAPER).
    /// Sizes are in inches.
    /// </summary>
    public class x9Form_Implementation : x9Form
    {
        public x9Form_Implementation(ampPAPER amp)
        {
            AMP = amp;
            PCL = pclPAPER.Letter;
            GDI = gdiPAPER.DMPAPER_LETTER;
            Name = amp.ToString().Replace('_', ' ');
            Width = 8.5f;
            // The half-letter stocks are 5.5 inches tall; all others are letter sheets.
            Height = amp.ToString().StartsWith("Halfletter") ? 5.5f : 11f;
        }

        public x9Form_Implementation(gdiPAPER gdi, string name, SizeF size)
        {
            AMP = ampPAPER.Laser_Letter_3up_SkipControl;
            PCL = pclPAPER.Letter;
            GDI = gdi;
            Name = name;
            Width = size.Width;
            Height = size.Height;
        }

        public ampPAPER AMP { get; private set; }

        public pclPAPER PCL { get; private set; }

        public gdiPAPER GDI { get; private set; }

        public string Name { get; private set; }

        public float Width { get; private set; }

        public float Height { get; private set; }
    }
}
