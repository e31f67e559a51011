/*
 * Holds the print settings that the command-line parser fills through reflection. Each public
 * property carries a switch attribute giving its switch name, help text and limits. The parser's
 * attribute-reading constructor binds each such property's getter and setter, so a parsed value is
 * written straight into this object. The constructor supplies the values used when a switch is
 * absent, and Dump echoes the resulting settings to the console. A separate Commands class only
 * declares public string fields.
 */
using MelsaRia.IRDPrint;
using MelsaRia.IRDPrint.Formatters;
using System;
using System.IO;

namespace IRDCMD
{
	public class CommandOptions
	{
		/// <summary>
		/// The DefaultValue here is text shown in the usage output; the value the property actually
		/// starts with is set in the constructor.
		/// </summary>
		[NummericSwitchAttribute("routeNumber", "The creator's route number", DefaultValue = "123456780", Optional = true)]
		public string RouteNumber { get; set; }

		[DateSwitchAttribute("creationDate", "The creation date (yyyymmdd)", Optional = true)]
		public DateTime CreationDate { get; set; }

		/// <summary>
		/// Minimum and Maximum are printed as "(1 to 4)" in the verbose usage line; because the
		/// property is an int, a value given on the command line goes through int.Parse.
		/// </summary>
		[BoundedSwitchAttribute("nUp", "The number of checks per page", Minimum = 1, Maximum = 4, DefaultValue = "3", Optional = true)]
		public int nUp { get; set; }

		/// <summary>
		/// AllowedValues becomes the switch's enumeration list, so a value other than these six,
		/// compared as text ignoring case, is rejected before int.Parse; for example "300" is
		/// accepted and stored as 300.
		/// </summary>
		[NummericSwitchAttribute("dpi", "The image resolution in dots per inch", AllowedValues = "75;100;150;200;300;600", DefaultValue = "200", Optional = true)]
		public int DPI { get; set; }

		[BoolSwitchAttribute("reverse", "Reverse front and back", DefaultValue = "false", Optional = true)]
		public bool ReverseFrontAndBack { get; set; }

		[BoundedSwitchAttribute("printDensity", "Print density", Minimum = 0, Maximum = 5, DefaultValue = "0", Optional = true)]
		public int PrintDensity { get; set; }

		[BoolSwitchAttribute("qualifiedReturn", "Print the checks as qualified returns", DefaultValue = "false", Optional = true)]
		public bool QualifiedReturn { get; set; }

		[BoolSwitchAttribute("generateSeparators", "Generate separator pages between IRDs", DefaultValue = "false", Optional = true)]
		public bool GenerateSeparatorPages { get; set; }

		[StringSwitchAttribute("file", "The name of the output file", Optional = true)]
		public string File { get; set; }

		/// <summary>
		/// No DefaultValue is given, so usage shows no default for this switch; like every bool
		/// switch, naming it sets it to true and it takes no value.
		/// </summary>
		[BoolSwitchAttribute("void", "Prints a watermark VOID over the check image.", Optional = true)]
		public bool Void { get; set; }

		[StringSwitchAttribute("printerName", "The full name of the printer", Optional = true)]
		public string PrinterName { get; set; }

        /// <summary>
        /// Although declared with a string attribute, the switch record takes its type from the
        /// property, so the value is parsed as an int while usage shows the placeholder
        /// &lt;string&gt;.
        /// </summary>
        [StringSwitchAttribute("paperType", "Paper type that determines PaperSize, QualifiedReturn and nUp. Supersedes other settings.", Optional = true)]
        public int PaperType { get; set; }

        /// <summary>
        /// These are the values a run uses for any switch not given; a PaperType of -1 marks that
        /// no paper type was requested, and Main checks for it before applying one.
        /// </summary>
        public CommandOptions()
		{
			RouteNumber = "123456789";
			CreationDate = DateTime.Now;
			nUp = 3;
			QualifiedReturn = false;
			GenerateSeparatorPages = false;
			DPI = 200;
			ReverseFrontAndBack = false;
			PrintDensity = 0;
			File = "";
			Void = false;
			PrinterName = "";
            PaperType = -1;
        }

		/// <summary>
		/// Writes each setting on its own line, with the date in the current culture's short
		/// format; Main calls it after parsing so the run's settings appear in the console output.
		/// </summary>
		internal void Dump()
		{
			Console.WriteLine("File: " + this.File);
			Console.WriteLine("RouteNumber: " + this.RouteNumber);
			Console.WriteLine("CreationDate: " + this.CreationDate.ToShortDateString());
			Console.WriteLine("nUp: " + this.nUp.ToString());
			Console.WriteLine("QualifiedReturn: " + this.QualifiedReturn.ToString());
			Console.WriteLine("GenSeps: " + this.GenerateSeparatorPages.ToString());
			Console.WriteLine("DPI: " + this.DPI.ToString());
			Console.WriteLine("Reverse: " + this.ReverseFrontAndBack.ToString());
			Console.WriteLine("PrintDensity: " + this.PrintDensity.ToString());
			Console.WriteLine("Void: " + this.Void.ToString());
			Console.WriteLine("PrinterName: " + this.PrinterName);
            Console.WriteLine("PaperType: " + this.PaperType.ToString());
        }
    }

	public class Commands
	{
		public string Help;
		public string ird;
        public string images;
        public string rnl;
        public string crd;
        public string outputDevice;
    }
}
