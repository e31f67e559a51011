/*
 * Reads an X9.37 file as an RNL, sets its work directory, routing number, fixed creation date and
 * void flag, and prints it through a TIF file output device. A message box reports the outcome
 * taken from the returned x9Result.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class RNLPrintToTIFSnippet
    {
        public static void Print()
        {
            // Output Device
            x9TIF_File TIF_Output = new x9TIF_File();

            // Read the X9.37 file as an RNL
            x9RNL RNL = new x9RNL(@"c:\temp\1Item.937");
            RNL.WorkDirectory = @"c:\work";
            RNL.CreatorRoutingNumber = "123456780";
            RNL.CreationDate = new DateTime(2020, 1, 1);
            RNL.Void = false;

            // Print it and save the result
            x9Result Result = TIF_Output.Print(RNL);

            // Check the result
            if (Result.Success)
            {
                MessageBox.Show("Successfully printed RNL to TIF");
            }
            else
            {
                // On failure, Result.Message follows a prefix naming the RNL-to-TIF path.
                MessageBox.Show("Error printing RNL to TIF. " + Result.Message);
            }
        }
    }
}
