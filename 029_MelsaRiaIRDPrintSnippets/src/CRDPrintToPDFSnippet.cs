/*
 * Reads an X9.37 file as a CRD, sets its work directory, creator routing number, creation date and
 * void flag, and then prints it through a PDF file output device. The x9Result returned by Print
 * decides which message box the user sees. All properties are assigned before Print is called, so
 * the print uses them.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class CRDPrintToPDFSnippet
    {
        public static void Print()
        {
            // Output Device
            x9PDF_File PDF_Output = new x9PDF_File();

            // Read the X9.37 file as an CRD
            x9CRD crd = new x9CRD(@"c:\temp\1Item.937");
            crd.WorkDirectory = @"c:\work";
            crd.CreatorRoutingNumber = "123456780";
            crd.CreationDate = new DateTime(2020, 1, 1);
            crd.Void = false;

            // Print it and save the result
            x9Result Result = PDF_Output.Print(crd);

            // Check the result
            if (Result.Success)
            {
                MessageBox.Show("Successfully printed CRD to PDF");
            }
            else
            {
                // The error text is built from Result.ToString() rather than Result.Message, so
                // what it shows depends on how x9Result formats itself.
                MessageBox.Show("Error printing CRD to PDF. " + Result.ToString());
            }
        }
    }
}
