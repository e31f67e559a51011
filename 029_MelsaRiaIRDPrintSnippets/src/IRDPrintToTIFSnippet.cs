/*
 * Reads an IRD from the X9.37 file named in application settings and prints it to a TIF file. The
 * work directory also comes from settings, while routing number, creation date and void flag are
 * fixed. The returned x9Result's Success flag selects the message box shown.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class IRDPrintToTIFSnippet
    {
        public static void Print()
        {
            // Output Device
            x9TIF_File TIF_Output = new x9TIF_File();

            // Read the X9.37 file as an IRD
            x9IRD ird = new x9IRD(global::Snippets.Settings1.Default.IclFilename);
            ird.WorkDirectory = global::Snippets.Settings1.Default.WorkDirectory;
            ird.CreatorRoutingNumber = "123456780";
            ird.CreationDate = new DateTime(2020, 1, 1);
            ird.Void = false;

            // Print it and save the result
            x9Result Result = TIF_Output.Print(ird);

            // Check the result
            if (Result.Success)
            {
                MessageBox.Show("Successfully printed IRD to TIF");
            }
            else
            {
                // On failure, the prefix names the IRD-to-TIF path and Result.Message supplies the
                // reason.
                MessageBox.Show("Error printing IRD to TIF. " + Result.Message);
            }
        }
    }
}
