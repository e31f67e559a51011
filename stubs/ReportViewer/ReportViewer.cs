// Stand-in for Microsoft.Reporting.WebForms (ReportViewer, LocalReport, ReportDataSource, ReportParameter):
// the members the library's reports and the web pages call, rendering local RDLC definitions through RdlcRenderer.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Microsoft.Reporting.WebForms
{
    public enum ProcessingMode { Local, Remote }

    public enum Severity { Warning, Error }

    public sealed class Warning
    {
        public string Code { get; internal set; }
        public string Message { get; internal set; }
        public string ObjectName { get; internal set; }
        public string ObjectType { get; internal set; }
        public Severity Severity { get; internal set; }
    }

    public sealed class ReportParameter
    {
        public ReportParameter() { Values = new List<string>(); }
        public ReportParameter(string name) : this() { Name = name; }
        public ReportParameter(string name, string value) : this(name) { Values.Add(value); }
        public ReportParameter(string name, string[] values) : this(name) { Values.AddRange(values); }
        public string Name { get; set; }
        public List<string> Values { get; private set; }
    }

    public sealed class ReportDataSource
    {
        public ReportDataSource() { }
        public ReportDataSource(string name) { Name = name; }
        public ReportDataSource(string name, object dataSourceValue) { Name = name; Value = dataSourceValue; }
        public string Name { get; set; }
        /// <summary>The ID of a data source control on the page (markup); the viewer selects its data at render.</summary>
        public string DataSourceId { get; set; }
        /// <summary>A DataTable, DataView or enumerable of objects whose properties are the fields.</summary>
        public object Value { get; set; }
    }

    public sealed class ReportDataSourceCollection : Collection<ReportDataSource>
    {
        public ReportDataSource this[string name] => this.FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>A report processed and rendered in this process from an RDLC file.</summary>
    public sealed class LocalReport
    {
        private readonly Dictionary<string, ReportParameter> _parameters = new Dictionary<string, ReportParameter>(StringComparer.OrdinalIgnoreCase);

        public string ReportPath { get; set; }
        public bool EnableHyperlinks { get; set; }
        [PersistenceMode(PersistenceMode.InnerProperty)]
        public ReportDataSourceCollection DataSources { get; } = new ReportDataSourceCollection();

        private RdlcReport LoadDefinition()
        {
            if (string.IsNullOrEmpty(ReportPath)) throw new InvalidOperationException("The report definition for report 'main' has not been specified");
            var path = ReportPath;
            if (!Path.IsPathRooted(path) && HttpContext.Current != null) path = HttpContext.Current.Server.MapPath(path);
            return RdlcReport.Load(path);
        }

        /// <summary>Each parameter must be declared in the report definition.</summary>
        public void SetParameters(IEnumerable<ReportParameter> parameters)
        {
            var definition = LoadDefinition();
            foreach (var p in parameters)
            {
                if (!definition.Parameters.ContainsKey(p.Name))
                    throw new ArgumentException($"An attempt was made to set a report parameter '{p.Name}' that is not defined in this report.");
                _parameters[p.Name] = p;
            }
        }

        public void SetParameters(ReportParameter parameter) { SetParameters(new[] { parameter }); }

        /// <summary>The parameters set, each as its name followed by its values (kept by the viewer across postbacks).</summary>
        internal ArrayList SavedParameters() => new ArrayList(_parameters.Values.Select(p => new[] { p.Name }.Concat(p.Values).ToArray()).ToArray());

        internal void LoadParameters(ArrayList saved)
        {
            foreach (string[] p in saved) _parameters[p[0]] = new ReportParameter(p[0], p.Skip(1).ToArray());
        }

        /// <summary>Renders "PDF" or "IMAGE" (TIFF; DeviceInfo DpiX/DpiY, StartPage/EndPage).</summary>
        public byte[] Render(string format, string deviceInfo, out string mimeType, out string encoding, out string fileNameExtension, out string[] streams, out Warning[] warnings)
        {
            var definition = LoadDefinition();
            var values = _parameters.ToDictionary(p => p.Key, p => p.Value.Values.FirstOrDefault(), StringComparer.OrdinalIgnoreCase);
            var data = DataSources.Where(d => d.Name != null).GroupBy(d => d.Name, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.Last().Value, StringComparer.OrdinalIgnoreCase);
            var warningList = new List<Warning>();
            byte[] result = RdlcRenderer.Render(definition, values, data, format, deviceInfo, warningList, out mimeType, out fileNameExtension);
            encoding = null;
            streams = new string[0];
            warnings = warningList.ToArray();
            return result;
        }

        public byte[] Render(string format) { return Render(format, null, out _, out _, out _, out _, out _); }

        /// <summary>Processing is done at each render; nothing is cached.</summary>
        public void Refresh() { }

        /// <summary>No sandbox domain is used.</summary>
        public void ReleaseSandboxAppDomain() { }
    }

    /// <summary>The web control: shows the local report as an embedded PDF.</summary>
    public class ReportViewer : WebControl
    {
        public ReportViewer() { LocalReport = new LocalReport(); }

        public ProcessingMode ProcessingMode { get; set; }

        [PersistenceMode(PersistenceMode.InnerProperty)]
        public LocalReport LocalReport { get; set; }

        // As the report viewer does, the report's parameters are kept in the view state: a page sets them
        // on its first load and they still hold on its postbacks.
        protected override object SaveViewState() => new Pair(base.SaveViewState(), LocalReport.SavedParameters());

        protected override void LoadViewState(object savedState)
        {
            var state = (Pair)savedState;
            base.LoadViewState(state.First);
            LocalReport.LoadParameters((ArrayList)state.Second);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            // As the report viewer does, a processing error is shown in the viewer's area, not thrown to the page.
            try { RenderReport(writer); }
            catch (Exception ex) { writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID); writer.RenderBeginTag(HtmlTextWriterTag.Div); writer.WriteEncodedText(ex.GetBaseException().Message); writer.RenderEndTag(); }
        }

        private void RenderReport(HtmlTextWriter writer)
        {
            // Data sources named by DataSourceId in markup are selected from the page's data source controls.
            foreach (var ds in LocalReport.DataSources.Where(d => !string.IsNullOrEmpty(d.DataSourceId)))
            {
                var source = (NamingContainer?.FindControl(ds.DataSourceId) ?? Page?.FindControl(ds.DataSourceId)) as IDataSource;
                if (source == null) throw new InvalidOperationException($"The data source '{ds.DataSourceId}' was not found");
                source.GetView(string.Empty).Select(DataSourceSelectArguments.Empty, data => ds.Value = data);
            }
            var pdf = LocalReport.Render("PDF");
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute("type", "application/pdf");
            writer.AddAttribute("data", "data:application/pdf;base64," + Convert.ToBase64String(pdf));
            writer.AddStyleAttribute(HtmlTextWriterStyle.Width, Width.IsEmpty ? "100%" : Width.ToString());
            writer.AddStyleAttribute(HtmlTextWriterStyle.Height, Height.IsEmpty ? "800px" : Height.ToString());
            writer.RenderBeginTag(HtmlTextWriterTag.Object);
            writer.RenderEndTag();
        }
    }
}
