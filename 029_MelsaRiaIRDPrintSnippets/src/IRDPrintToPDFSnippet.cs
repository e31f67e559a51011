/*
 * Prints an IRD to a PDF file. The input file, work directory and output destination all come from
 * Snippets.Settings1.Default instead of literal paths. It stamps the current time as the creation
 * date and turns on AutoCleanUp before handing the IRD to the PDF device.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class IRDPrintToPDFSnippet
    {
        public static void Print()
        {
            x9PDF_File PDF_Output = new x9PDF_File();

            x9IRD ird = new x9IRD(global::Snippets.Settings1.Default.IclFilename);
            ird.WorkDirectory = global::Snippets.Settings1.Default.WorkDirectory;
            ird.CreatorRoutingNumber = "123456780";
            ird.Void = false;
            ird.PaperType = PaperType.BlankLegalRight;
            // The PDF destination is given to the IRD itself, not to the x9PDF_File device.
            ird.OutputToFileDestination = global::Snippets.Settings1.Default.OutputFilename;

            // Taken from the clock at call time, so each run carries a different creation date.
            ird.CreationDate = DateTime.Now;
            ird.AutoCleanUp = true;

            // Print runs only after every property above is assigned, including AutoCleanUp.
            x9Result result = PDF_Output.Print(ird);

            if (result.Success)
            {
                MessageBox.Show("Successfully printed IRD to PDF");
            }
            else
            {
                MessageBox.Show("Error printing IRD to PDF. " + result.Message);
            }
        }
    }
}
