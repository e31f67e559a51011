/*
 * Sends an X9.37 file, read as a CRD, straight to a printer chosen by name. The direct printer
 * device gets its printer name first. The CRD then gets its work directory, tray, routing number,
 * date, paper type, void flag and separator-page setting. Print returns an x9Result, and its
 * Success flag picks the message shown.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class CRDPrintToPrinterSnippet
    {
        public static void Print()
        {
            // Output Device
            x9Direct_Printer DirectPrinter = new x9Direct_Printer();
            DirectPrinter.PrinterName = "HP OfficeJet Pro 8730";

            // Read the X9.37 file as an CRD
            x9CRD crd = new x9CRD(@"c:\temp\1Item.937");
            crd.WorkDirectory = @"c:\work";
            // Tray, paper type and separator-page settings are set only in the printer snippets
            // among these files, where output goes to a physical device.
            crd.MainTrayDescription = "Tray 1";
            crd.CreatorRoutingNumber = "123456780";
            crd.CreationDate = new DateTime(2020, 1, 1);
            crd.PaperType = PaperType.BlankLegalRight;
            crd.Void = false;
            crd.GenerateSeparatorPages = false;

            // Print it and save the result
            x9Result Result = DirectPrinter.Print(crd);

            // Check the result
            if (Result.Success)
            {
                MessageBox.Show("Successfully printed CRD to printer");
            }
            else
            {
                // On failure, the result's Message is appended so the user sees why printing
                // stopped.
                MessageBox.Show("Error printing CRD to printer. " + Result.Message);
            }
        }
    }
}
