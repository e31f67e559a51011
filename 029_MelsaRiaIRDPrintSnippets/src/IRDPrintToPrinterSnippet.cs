/*
 * Prints an IRD read from the X9.37 file named in application settings directly to a named
 * printer. The printer device is created and named first. The IRD then takes its work directory
 * from settings, while tray, routing number, creation date, paper type, void flag and separator
 * pages are fixed values. The x9Result from Print decides the message box shown.
 */
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System;
using System.Windows.Forms;

namespace MelsaRia.IRDPrint.Snippets
{
    public class IRDPrintToPrinterSnippet
    {
        public static void Print()
        {
            // Output Device
            x9Direct_Printer DirectPrinter = new x9Direct_Printer();
            DirectPrinter.PrinterName = "HP OfficeJet Pro 8730";

            // Read the X9.37 file as an IRD
            x9IRD ird = new x9IRD(global::Snippets.Settings1.Default.IclFilename);
            ird.WorkDirectory = global::Snippets.Settings1.Default.WorkDirectory;
            ird.MainTrayDescription = "Tray 1";
            ird.CreatorRoutingNumber = "123456780";
            ird.CreationDate = new DateTime(2020, 1, 1);
            ird.PaperType = PaperType.BlankLegalRight;
            ird.Void = false;
            ird.GenerateSeparatorPages = false;

            // Print it and save the result
            x9Result Result = DirectPrinter.Print(ird);

            // Check the result
            if (Result.Success)
            {
                MessageBox.Show("Successfully printed IRD to printer");
            }
            else
            {
                // Result.Message is appended to explain a failed print.
                MessageBox.Show("Error printing IRD to printer. " + Result.Message);
            }
        }
    }
}
