/*
 * Reads an X9.37 file as an RNL, sets its work directory, creator routing number, fixed creation
 * date and void flag, and prints it through a PDF file output device. The returned x9Result
 * decides whether a success or an error message box appears.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class RNLPrintToPDFSnippet
    {
        public static void Print()
        {
            // Output Device
            x9PDF_File PDF_Output = new x9PDF_File();

            // Read the X9.37 file as an RNL
            x9RNL RNL = new x9RNL(@"c:\temp\1Item.937");
            RNL.WorkDirectory = @"c:\work";
            RNL.CreatorRoutingNumber = "123456780";
            RNL.CreationDate = new DateTime(2020, 1, 1);
            RNL.Void = false;

            // Print it and save the result
            x9Result Result = PDF_Output.Print(RNL);

            // Check the result
            if (Result.Success)
            {
                MessageBox.Show("Successfully printed RNL to PDF");
            }
            else
            {
                // The error message appends Result.Message to a prefix naming the RNL-to-PDF path.
                MessageBox.Show("Error printing RNL to PDF. " + Result.Message);
            }
        }
    }
}
