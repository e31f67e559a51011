/*
 * Runs a print job from the command line. Main loads the distributed settings and, when
 * distributed mode is enabled, calls RefreshLicense with the two configured folders. It then lists
 * the installed output devices, registers them as the allowed values of an outputDevice switch,
 * registers the four commands and parses the arguments into a CommandOptions object. Unless help
 * was requested, it picks the device, builds the IRD object for the command from the input file,
 * copies the options onto it, gives it a fresh temporary work directory and hands it to the device
 * to print. Any exception is reported as an ERROR line followed by the usage text.
 */
using MelsaRia.IRDPrint;
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using AmpLibNetClasses;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing.Printing;
using System.IO;

namespace IRDCMD
{
	class Program
	{
		static void Main(string[] args)
		{
			CommandOptions commandOptions = new CommandOptions();
			// The parser reads the switch attributes of CommandOptions here and binds them to this
			// instance, so Parse later writes values into commandOptions directly.
			CommandLineParser cl = new CommandLineParser(Environment.CommandLine, commandOptions);

			try
			{
                MelsaRia.Tools.Forms.DistributedSettings distSettings = new MelsaRia.Tools.Forms.DistributedSettings();
                distSettings.Load();
                if (distSettings.DistributedEnabled)
                {
                    var x = new AmpLibNet();
                    x.RefreshLicense(distSettings.PrimaryFolder, distSettings.SecondaryFolder);
                }

                // devices[0] throws if no device is installed; the catch below then reports it,
                // before Parse has run.
                List<x9Device> devices = x9Device.Installed;
				PrinterSettings defaultPrinterSettings = new PrinterSettings();
				x9Device defPrinter = devices[0];
				List<string> deviceNames = new List<string>();
				// The device whose description equals the system default printer's name becomes
				// the default, and if none matches the first device is kept; for example devices A
				// and B with default printer named B give defPrinter B.
				foreach (x9Device device in devices)
				{
					if (device.Description == defaultPrinterSettings.PrinterName)
						defPrinter = device;
					deviceNames.Add(device.Description);
				}
				// Because Enumerations holds every device description, the parser rejects any
				// outputDevice value that is not one of them, ignoring case.
				SwitchRecord sr = new SwitchRecord("outputDevice", "The output device", typeof(string))
				{
					DefaultValue = defPrinter.Description,
					Enumerations = deviceNames,
					IsOptional = true,
				};
				cl.AddSwitch(sr);
				cl.AddCommand("ird", "Print IRDs");
                cl.AddCommand("images", "Print check images");
                cl.AddCommand("rnl", "Print return notification letters");
                cl.AddCommand("crd", "Print Canadian IRDs");

				// Parse(true) requires the command as the first argument and an existing file
				// among the rest, so even a lone --help throws "Command not specified." and
				// reaches the catch, which prints usage.
				cl.Parse(true);

				object helpObject = cl["help"];
				string command = cl.Command;
				string file = cl.File;

				// When help was given, HandleSwitches has already printed the usage, so nothing
				// else runs.
				if (helpObject == null || ((bool)helpObject == false))
				{

					if (!string.IsNullOrWhiteSpace(command))
					{
						x9Device outputDevice = defPrinter;
						object outputDeviceName = cl["outputDevice"];
						// The lookup repeats the parser's case-insensitive comparison; with no
						// match the default device stays selected.
						if (outputDeviceName != null)
						{
							foreach (x9Device device in devices)
							{
								if (string.Compare((string)outputDeviceName, device.Description, true) == 0)
								{
									outputDevice = device;
									break;
								}
							}
						}

						Console.WriteLine();
						Console.WriteLine("OutputDevice: " + outputDevice.Description);

						commandOptions.Dump();

                        x9IRD ird = null;
                        // Only the four commands registered above reach this switch, so ird is
                        // never left null by the switch.
                        switch (command)
                        {
                            case "crd":
                                ird = new x9CRD(file);
                                break;
                            case "images":
                                ird = new x9Images(file);
                                break;
                            case "ird":
                                ird = new x9IRD(file);
                                break;
                            case "rnl":
                                ird = new x9RNL(file);
                                break;
                        }

                        // These checks are separate ifs rather than else-ifs, so a device that is
                        // more than one of these types gets each matching block's settings.
                        if (outputDevice is x9Printer)
						{
							ird.BackSideOffsets = new System.Drawing.PointF(0f, 0f);
							ird.FrontSideOffsets = new System.Drawing.PointF(0f, 0f);
							ird.MainTray = x9Tray.Default;
							ird.SeparatorTray = x9Tray.Default;
							// For a printer the file is optional; when given, it becomes the
							// output destination.
							if (!string.IsNullOrWhiteSpace(commandOptions.File))
                            {
								ird.OutputToFileDestination = commandOptions.File;
                            }
						}
						if (outputDevice is x9Direct_Printer)
						{
							ird.PrinterName = commandOptions.PrinterName;
						}
						if (outputDevice is x9File)
						{
							// A file device cannot run without a destination, so a missing --file
							// ends the run through the catch with this message.
							if (string.IsNullOrWhiteSpace(commandOptions.File))
							{
								throw new ArgumentException("Output device requires a file.");
							}
							ird.OutputToFileDestination = commandOptions.File;
						}

                        ird.CreationDate = commandOptions.CreationDate;
                        ird.CreatorRoutingNumber = commandOptions.RouteNumber;
                        ird.DPI = commandOptions.DPI;
                        ird.GenerateSeparatorPages = commandOptions.GenerateSeparatorPages;
                        ird.IsQualifiedReturn = commandOptions.QualifiedReturn;
                        ird.nUp = commandOptions.nUp;
                        ird.ReverseFrontAndBack = commandOptions.ReverseFrontAndBack;
                        ird.Void = commandOptions.Void;
                        // -1 is the constructor's marker for no --paperType; the catch reports any
                        // exception from the PaperType setter and carries on with the other
                        // settings.
                        if (commandOptions.PaperType != -1) {
                            try {
                                ird.PaperType = (PaperType)commandOptions.PaperType;
                            }
                            catch {
                                Console.WriteLine(string.Format("PaperType of {0} is invalid", commandOptions.PaperType));
                            }
                        }
                        // Ranges from zero to int.MaxValue select every cash letter, bundle and item.
                        ird.CashLetterRange = new System.Range(0, int.MaxValue);
                        ird.BundleRange = new System.Range(0, int.MaxValue);
                        ird.ItemRange = new System.Range(0, int.MaxValue);

                        // Each run gets its own directory, named by a new GUID plus the process id
                        // (for example <temp>\<guid>.4120), and it is created before Print so it
                        // already exists when the IRD is given it.
                        string path = System.IO.Path.GetTempPath();
                        path = System.IO.Path.Combine(path, System.Guid.NewGuid().ToString() + "." + Process.GetCurrentProcess().Id.ToString());
                        Directory.CreateDirectory(path);

                        ird.WorkDirectory = path;
                        outputDevice.Print(ird);
                    }
                }
			}
			catch (Exception e)
			{
				// Every failure, whether from parsing, device selection or printing, ends here
				// with its message followed by the usage text.
				Console.WriteLine("ERROR: " + e.Message);
				cl.ShowUsage();
			}
		}
	}
}
