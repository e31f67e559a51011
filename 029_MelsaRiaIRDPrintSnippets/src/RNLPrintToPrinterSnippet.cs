/*
 * Prints an X9.37 file, read as an RNL, directly to a printer selected by name. The printer device
 * is named first. The RNL then gets its work directory, tray, routing number, creation date, void
 * flag and separator-page setting. Print's x9Result picks the message shown to the user.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class RNLPrintToPrinterSnippet
    {
        public static void Print()
        {
            // Output Device
            x9Direct_Printer DirectPrinter = new x9Direct_Printer();
            DirectPrinter.PrinterName = "HP OfficeJet Pro 8730";

            // Read the X9.37 file as an RNL
            x9RNL RNL = new x9RNL(@"c:\temp\1Item.937");
            RNL.WorkDirectory = @"c:\work";
            // No paper type is set here, whereas the CRD and IRD printer snippets set
            // PaperType.BlankLegalRight.
            RNL.MainTrayDescription = "Tray 1";
            RNL.CreatorRoutingNumber = "123456780";
            RNL.CreationDate = new DateTime(2020, 1, 1);
            RNL.Void = false;
            RNL.GenerateSeparatorPages = false;

            // Print it and save the result
            x9Result Result = DirectPrinter.Print(RNL);

            // Check the result
            if (Result.Success)
            {
                MessageBox.Show("Successfully printed RNL to printer");
            }
            else
            {
                // Result.Message carries the failure reason into the dialog.
                MessageBox.Show("Error printing RNL to printer. " + Result.Message);
            }
        }
    }
}
