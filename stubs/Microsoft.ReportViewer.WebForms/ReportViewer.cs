// Stand-in for the report viewer web control (Microsoft.Reporting.WebForms.ReportViewer) in local processing
// mode. It does not lay out report definitions (.rdlc): it shows the report's name and each data source
// it was given as a plain HTML table (DataTable rows, or the public properties of a list's items).
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Microsoft.Reporting.WebForms
{
    public enum ProcessingMode
    {
        Local,
        Remote
    }

    public enum ContentDisposition
    {
        AlwaysAttachment,
        AlwaysInline,
        OnlyHtmlInline
    }

    public class ReportDataSource
    {
        public ReportDataSource(string name, object dataSourceValue)
        {
            Name = name;
            Value = dataSourceValue;
        }

        public string Name { get; set; }

        public object Value { get; set; }
    }

    public class ReportDataSourceCollection : Collection<ReportDataSource>
    {
    }

    public class LocalReport
    {
        private readonly ReportDataSourceCollection dataSources = new ReportDataSourceCollection();

        public string DisplayName { get; set; }

        /// <summary>
        /// Never read by this stub; the library loads the report definition from this path.
        /// </summary>
        public string ReportPath { get; set; }

        /// <summary>The report definition loaded by LoadReportDefinition (kept, not laid out).</summary>
        public string ReportDefinition { get; private set; }

        public ReportDataSourceCollection DataSources
        {
            get { return dataSources; }
        }

        public void LoadReportDefinition(TextReader reportDefinition)
        {
            ReportDefinition = reportDefinition.ReadToEnd();
        }

        /// <summary>The data sources are read when the viewer renders.</summary>
        public void Refresh()
        {
        }
    }

    public class ReportViewer : WebControl
    {
        private LocalReport localReport = new LocalReport();

        public ReportViewer() : base(HtmlTextWriterTag.Div)
        {
            ShowToolBar = true;
        }

        public ProcessingMode ProcessingMode { get; set; }

        public bool ShowToolBar { get; set; }

        public bool ShowZoomControl { get; set; }

        /// <summary>How exported reports are sent; this stand-in has no export.</summary>
        public ContentDisposition ExportContentDisposition { get; set; }

        public LocalReport LocalReport
        {
            get { return localReport; }
        }

        public void Reset()
        {
            localReport = new LocalReport();
        }

        /// <summary>
        /// This stub needs no ScriptManager on the page; the library's viewer throws when the page
        /// has none.
        /// </summary>
        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (!string.IsNullOrEmpty(localReport.DisplayName))
            {
                writer.Write("<h3>" + HttpUtility.HtmlEncode(localReport.DisplayName) + "</h3>");
            }

            foreach (ReportDataSource source in localReport.DataSources.Where(s => s != null && s.Value != null))
            {
                writer.Write("<table class=\"report\" data-source=\"" + HttpUtility.HtmlAttributeEncode(source.Name) + "\">");
                var table = source.Value as DataTable;
                if (table != null)
                {
                    WriteRow(writer, "th", table.Columns.Cast<DataColumn>().Select(c => (object)c.ColumnName));
                    foreach (DataRow row in table.Rows)
                    {
                        WriteRow(writer, "td", row.ItemArray);
                    }
                }
                else if (source.Value is IEnumerable)
                {
                    PropertyInfo[] properties = null;
                    foreach (object item in (IEnumerable)source.Value)
                    {
                        if (properties == null)
                        {
                            properties = item.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.GetIndexParameters().Length == 0).ToArray();
                            WriteRow(writer, "th", properties.Select(p => (object)p.Name));
                        }

                        WriteRow(writer, "td", properties.Select(p => p.GetValue(item, null)));
                    }
                }

                writer.Write("</table>");
            }
        }

        private static void WriteRow(HtmlTextWriter writer, string cell, System.Collections.Generic.IEnumerable<object> values)
        {
            writer.Write("<tr>");
            foreach (object value in values)
            {
                writer.Write("<" + cell + ">" + HttpUtility.HtmlEncode(Convert.ToString(value)) + "</" + cell + ">");
            }

            writer.Write("</tr>");
        }
    }
}
