namespace MelsaRia.IRDPrint
{
    /// <summary>
    /// A length on paper, kept in inches and given in hundredths of an inch or in points.
    /// </summary>
    public class x9Size
    {
        /// <summary>
        /// IRD heights: qualified returns 4.29 inches, the others 3.66 inches.
        /// </summary>
        public static x9Size QualifiedHeight
        {
            get { return new x9Size(429); }
        }

        public static x9Size NonQualifiedHeight
        {
            get { return new x9Size(366); }
        }

        public x9Size(float inches100)
        {
            Inches = inches100 / 100f;
        }

        public float Inches { get; set; }

        public float Inches100
        {
            get { return Inches * 100f; }
        }

        public float Points
        {
            get { return Inches * 72f; }
        }
    }
}
