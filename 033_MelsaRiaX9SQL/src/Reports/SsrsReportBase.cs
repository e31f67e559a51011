/*
 * Renders RDLC report templates in-process through the ReportViewer control, either to a PDF file
 * on disk or to a one-page bitonal image for a single item. Subclasses supply an id and a title,
 * and call SetReportParameters and SetReportDataSources before generating. Those setters fill the
 * two private arrays that the generate methods read. Each fragile step is tried up to five times
 * with a half-second pause, logs a warning after each failed attempt and wraps the last exception.
 * Rendering, setting parameters, adding data sources and writing the file are all handled this
 * way. After rendering, any warnings of error severity are gathered into one exception.
 */
using MelsaRia.Tools;
using Microsoft.Reporting.WebForms;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL;

namespace MelsaRia.X9SQL.Reports
{
    public abstract class SsrsReportBase : ReportBase
    {
        /// <summary>
        /// Stays null until SetReportParameters runs; while null, both generate methods skip the
        /// parameter step entirely.
        /// </summary>
        private ReportParameter[] _reportParameters = null;
        /// <summary>
        /// Stays null until SetReportDataSources runs; only the PDF path adds these to the viewer.
        /// </summary>
        private ReportDataSource[] _reportDataSources = null;
        /// <summary>
        /// Used only to build output file names, with spaces stripped.
        /// </summary>
        protected abstract string GetReportId();
        /// <summary>
        /// Copied into the logger's TechyInfo at the start of each generation, so the first log
        /// entries carry it.
        /// </summary>
        protected string DataText { get; set; }

        public override string GetReportFilename(ExportOptions exportOptions, string extension)
        {
            // For example, an id of "Daily Totals" with extension "pdf" gives "DailyTotals_" plus
            // the local time as yyyyMMdd.HH.mm.ss, then ".pdf".
            var reportId = GetReportId().Replace(" ", "");
            var dateTime = DateTime.Now.ToString("yyyyMMdd.HH.mm.ss");
            return $"{reportId}_{dateTime}.{extension}";
        }

        /// <summary>
        /// When filename is null or empty, the PDF is written under the export destination with a
        /// name from GetReportFilename.
        /// </summary>
        public override void GenerateReport(ExportOptions exportOptions, string filename = null)
        {
            byte[] pdfBytes = null;
            ReportViewer viewer = null;

            try
            {
                DBLogger dbLog = new DBLogger();
                dbLog.ForceTechyInfo = true;
                dbLog.TechyInfo = DataText;

                Benchmark b = new Benchmark();

                // A run with no specific item logs a general information message; otherwise the
                // message is tied to that item.
                if (exportOptions.SpecificItem == null)
                {
                    dbLog.LogInformationMessage(EAuditType.Export, $"Generating {this.GetReportTitle()}...");
                }
                else
                {
                    dbLog.LogTechyMessage(exportOptions.SpecificItem, EAuditType.Export, $"Generating Report {this.GetReportTitle()}...");
                }


                // Checked before any file name or viewer is built, so a missing folder fails fast.
                if (String.IsNullOrEmpty(exportOptions.ReportTemplatesFolder)) throw new Exception("Report template folder not set");

                var workFolder = exportOptions.WorkFolder;
                // A blank export destination falls back to the work folder.
                var exportDestination = !String.IsNullOrWhiteSpace(exportOptions.ExportDestinationFolder) ? exportOptions.ExportDestinationFolder : workFolder;

                if (String.IsNullOrEmpty(filename)) filename = Path.Combine(exportDestination, GetReportFilename(exportOptions, "pdf"));

                // Replaces DataText, so every later warning and success entry in this run carries
                // the target file name instead.
                dbLog.TechyInfo = $"FileName:{filename}";
                dbLog.ForceTechyInfo = true;

                // Local processing renders the RDLC file at ReportPath in-process, using only the
                // parameters and data sources supplied below.
                viewer = new ReportViewer()
                {
                    ProcessingMode = ProcessingMode.Local
                };
                // The template is looked up by GetReportTemplateFilename, which by default derives
                // it from the report title.
                viewer.LocalReport.ReportPath = Path.Combine(exportOptions.ReportTemplatesFolder, GetReportTemplateFilename());
                viewer.LocalReport.EnableHyperlinks = true;

                if (this._reportParameters != null)
                {
                    // Attempts run for i = 0 to 4; a failure at i = 4 throws, so there are at most
                    // five tries and four 500 ms sleeps.
                    for (var i = 0; i < 5; i++)
                    {
                        try
                        {
                            viewer.LocalReport.SetParameters(_reportParameters);
                            break;
                        }
                        catch (Exception e)
                        {
                            if (i >= 4)
                            {
                                throw new Exception("Report failed after many tries.  Could not set parameters.", e);
                            }
                            else
                            {
                                dbLog.TechyInfo = DBLogger.ExceptionMsg(e);
                                dbLog.LogWarningMessage("Retrying parameters for report...");
                                Thread.Sleep(500);
                            }
                        }
                    }
                }

                viewer.LocalReport.DataSources.Clear();
                if (this._reportDataSources != null)
                {
                    // Each data source gets its own five attempts, so one flaky add does not
                    // restart the others.
                    foreach (var ds in _reportDataSources)
                    {
                        for (var i = 0; i < 5; i++)
                        {
                            try
                            {
                                viewer.LocalReport.DataSources.Add(ds);
                                break;
                            }
                            catch (Exception e)
                            {
                                if (i >= 4)
                                {
                                    throw new Exception("Report failed after many tries.  Could not add datasource.", e);
                                }
                                else
                                {
                                    dbLog.TechyInfo = DBLogger.ExceptionMsg(e);
                                    dbLog.LogWarningMessage("Retrying datasources for report...");
                                    Thread.Sleep(500);
                                }
                            }
                        }
                    }
                }

                string mimeType;
                string encoding;
                string fileNameExtension;
                string[] streams;
                // Initialized so the error check after the loop can read it even though it is
                // otherwise only set through the out argument.
                Warning[] warnings = null;

                pdfBytes = null;
                for (var i = 0; i < 5; i++)
                {
                    try
                    {
                        // A null device-info string leaves the PDF renderer on its defaults.
                        // ReleaseSandboxAppDomain runs only after a successful render.
                        pdfBytes = viewer.LocalReport.Render("PDF", null, out mimeType, out encoding, out fileNameExtension, out streams, out warnings);
                        viewer.LocalReport.ReleaseSandboxAppDomain();
                        break;
                    }
                    catch (Exception e)
                    {
                        if (i >= 4)
                        {
                            throw new Exception("Report failed after many tries. Could not render report.", e);
                        }
                        else
                        {
                            dbLog.TechyInfo = DBLogger.ExceptionMsg(e);
                            dbLog.LogWarningMessage("Retrying report...");
                            Thread.Sleep(500);
                        }
                    }
                }


                // Only error-severity warnings abort the run; lesser ones are ignored. Each error
                // becomes a line "Object: name (type) - message".
                if (warnings != null && warnings.Any(w => w.Severity == Severity.Error))
                {
                    var errors = warnings.Where(w => w.Severity == Severity.Error).Select(w => $"Object: {w.ObjectName} ({w.ObjectType}) - {w.Message}");
                    throw new Exception($"Error generating report '{GetReportTitle()}':\n{String.Join("\n", errors)}");
                }

                for (var i = 0; i < 5; i++)
                {
                    try
                    {
                        // WriteAllBytes replaces any existing file with the same name.
                        System.IO.File.WriteAllBytes(filename, pdfBytes);
                        break;
                    }
                    catch (Exception e)
                    {
                        if (i >= 4)
                        {
                            throw new Exception("Report failed after many tries. Could not write pdf file.", e);
                        }
                        else
                        {
                            dbLog.TechyInfo = DBLogger.ExceptionMsg(e);
                            dbLog.LogWarningMessage("Retrying writing report to pdf...");
                            Thread.Sleep(500);
                        }
                    }
                }


                // Records the elapsed time since b was created, covering logging, setup, rendering
                // and writing.
                dbLog.Benchmark = b.Duration;
                dbLog.LogItemInformationMessage(exportOptions.SpecificItem, EAuditType.Export, null, "Generated pdf for " + GetReportTitle());

                if (exportOptions.SpecificItem == null)
                {
                    dbLog.LogInformationMessage(EAuditType.Export, "Generated pdf for " + GetReportTitle());
                }
                else
                {
                    dbLog.LogTechyMessage(exportOptions.SpecificItem, EAuditType.Export, "Generated pdf for " + GetReportTitle());
                }
            }
            finally
            {
                if (pdfBytes != null)
                {
                    pdfBytes = null;
                }
            }
        }

        /// <summary>
        /// Renders only the first page as a 1-bit image and converts it to bitonal form, returning
        /// it through bitonalImage; no file is written. Only parameters are applied here, not data
        /// sources.
        /// </summary>
        public void GenerateReport(ExportOptions exportOptions, ItemIdentifier iid, out byte[] bitonalImage)
        {
            byte[] pdfBytes = null;
            ReportViewer viewer = null;

            try
            {
                DBLogger dbLog = new DBLogger();
                dbLog.ForceTechyInfo = true;
                dbLog.TechyInfo = DataText;


                Benchmark b = new Benchmark();

                // Logged against the item as letter generation, with the category id taken from
                // the routing-rule settings.
                dbLog.LogItemInformationMessage(iid, EAuditType.LetterGen, X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID, "Generating " + this.GetReportTitle() + "...");

                if (String.IsNullOrEmpty(exportOptions.ReportTemplatesFolder)) throw new Exception("Report template folder not set");

                // Stays null until TiffConverter fills it after a successful render.
                bitonalImage = null;

                viewer = new ReportViewer()
                {
                    ProcessingMode = ProcessingMode.Local
                };
                viewer.LocalReport.ReportPath = Path.Combine(exportOptions.ReportTemplatesFolder, GetReportTemplateFilename());
                viewer.LocalReport.EnableHyperlinks = true;

                if (this._reportParameters != null)
                {
                    for (var i = 0; i < 5; i++)
                    {
                        try
                        {
                            viewer.LocalReport.SetParameters(_reportParameters);
                            break;
                        }
                        catch (Exception e)
                        {
                            if (i >= 4)
                            {
                                throw new Exception("Report failed after many tries.  Could not set parameters.", e);
                            }
                            else
                            {
                                dbLog.TechyInfo = DBLogger.ExceptionMsg(e);
                                // Retries here are logged as warnings against the item, under the
                                // general item audit type.
                                dbLog.LogWarningMessage(iid, EAuditType.GeneralItem, null, "Retrying report...");
                                Thread.Sleep(500);
                            }
                        }
                    }
                }

                string mimeType;
                string encoding;
                string fileNameExtension;
                string[] streams;
                Warning[] warnings = null;

                // Device info asks for 300 dpi on screen and print axes, a color depth of 1, and
                // pages 1 through 1. Only the first page is rendered.
                StringBuilder deviceInfo = new StringBuilder(1024);
                var writer = XmlWriter.Create(deviceInfo);
                writer.WriteStartElement("DeviceInfo");
                // The same dpi value is passed to the converter later, so the render and
                // conversion resolutions match.
                var dpi = 300;
                writer.WriteElementString("DpiX", dpi.ToString());
                writer.WriteElementString("DpiY", dpi.ToString());
                writer.WriteElementString("PrintDpiX", dpi.ToString());
                writer.WriteElementString("PrintDpiY", dpi.ToString());
                writer.WriteElementString("ColorDepth", "1");
                writer.WriteElementString("StartPage", "1");
                writer.WriteElementString("EndPage", "1");
                // Close flushes the XML into the StringBuilder, so it must come before
                // deviceInfo.ToString() is read in the render call.
                writer.Close();

                pdfBytes = null;
                for (var i = 0; i < 5; i++)
                {
                    try
                    {
                        // Despite the variable name, the "IMAGE" format returns image bytes shaped
                        // by the device info above.
                        pdfBytes = viewer.LocalReport.Render("IMAGE", deviceInfo.ToString(), out mimeType, out encoding, out fileNameExtension, out streams, out warnings);
                        viewer.LocalReport.ReleaseSandboxAppDomain();
                        break;
                    }
                    catch (Exception e)
                    {
                        if (i >= 4)
                        {
                            throw new Exception("Report failed after many tries. Could not render report.", e);
                        }
                        else
                        {
                            dbLog.TechyInfo = DBLogger.ExceptionMsg(e);
                            dbLog.LogWarningMessage(iid, EAuditType.GeneralItem, null, "Retrying report...");
                            Thread.Sleep(500);
                        }
                    }
                }


                if (warnings != null && warnings.Any(w => w.Severity == Severity.Error))
                {
                    var errors = warnings.Where(w => w.Severity == Severity.Error).Select(w => $"Object: {w.ObjectName} ({w.ObjectType}) - {w.Message}");
                    throw new Exception($"Error generating report '{GetReportTitle()}':\n{String.Join("\n", errors)}");
                }

                // Converts the rendered page to bitonal form at 300 by 300 dpi, writing the result
                // into the out parameter.
                TiffConverter.ConvertToBitonal(pdfBytes, dpi, dpi, out bitonalImage);

                dbLog.Benchmark = b.Duration;
                // Logs only the byte length of the produced image, not its content.
                dbLog.TechyInfo = $"Gram image (length={bitonalImage.Length})";
                dbLog.LogItemInformationMessage(iid, EAuditType.LetterGen, X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID, "Generated image for " + this.GetReportTitle());
            }
            finally
            {
                if (pdfBytes != null)
                {
                    pdfBytes = null;
                }
            }
        }

        /// <summary>
        /// Replaces any earlier parameter set. Each value is converted with ToString and null
        /// values stay null. For example, {"Count", 5} becomes parameter Count with value "5".
        /// </summary>
        protected void SetReportParameters(Dictionary<string, object> parameters)
        {
            this._reportParameters = parameters
                .Select(p => new ReportParameter(p.Key, p.Value != null ? p.Value.ToString() : null))
                .ToArray();
        }

        /// <summary>
        /// Copies the list into an array, so later changes to the caller's list do not affect the
        /// report.
        /// </summary>
        protected void SetReportDataSources(List<ReportDataSource> sources)
        {
            _reportDataSources = sources.ToArray();
        }

        /// <summary>
        /// The default drops spaces from the title and adds the RDLC extension; for example, "Daily
        /// Totals" becomes "DailyTotals.rdlc". Subclasses can override it.
        /// </summary>
        protected virtual string GetReportTemplateFilename()
        {
            return GetReportTitle().Replace(" ", "") + ".rdlc";
        }

        protected SsrsReportBase() : base()
        {
        }
    }
}
