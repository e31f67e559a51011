/*
 * Reads an X9.37 file as a CRD, sets its work directory, routing number, fixed creation date and
 * void flag, and prints it through a TIF file output device. Success or failure is reported
 * through a message box built from the returned x9Result.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class CRDPrintToTIFSnippet
    {
        public static void Print()
        {
            // Output Device
            x9TIF_File TIF_Output = new x9TIF_File();

            // Read the X9.37 file as an CRD
            x9CRD crd = new x9CRD(@"c:\temp\1Item.937");
            crd.WorkDirectory = @"c:\work";
            crd.CreatorRoutingNumber = "123456780";
            crd.CreationDate = new DateTime(2020, 1, 1);
            crd.Void = false;

            // Print it and save the result
            x9Result Result = TIF_Output.Print(crd);

            // Check the result
            if (Result.Success)
            {
                MessageBox.Show("Successfully printed CRD to TIF");
            }
            else
            {
                // The failure branch shows Result.Message after a fixed prefix naming the
                // CRD-to-TIF path.
                MessageBox.Show("Error printing CRD to TIF. " + Result.Message);
            }
        }
    }
}
