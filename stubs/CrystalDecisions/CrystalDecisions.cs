// Stand-in for the Crystal Reports engine and viewer (CrystalDecisions.CrystalReports.Engine and
// CrystalDecisions.Windows.Forms), which no package registry serves: only the members BioCommandReports calls.
// A report is a named set of text objects, formula fields, data tables and subreports, laid out by the report's
// own class (AddTextObject, AddFormulaField, AddTable, AddSubreport stand for the designed .rpt layout).
// The viewer lays no pages out: it shows plainly, as text in the window, each report and subreport with its text
// objects, its formula values and the rows of its data source.
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace CrystalDecisions.CrystalReports.Engine
{
    /// <summary>A report or a subreport.</summary>
    public class ReportDocument : IDisposable
    {
        private readonly ReportObjects objects = new ReportObjects();
        private readonly FormulaFieldDefinitions formulas = new FormulaFieldDefinitions();
        private readonly Tables tables = new Tables();
        internal readonly List<ReportDocument> Subreports = new List<ReportDocument>();
        internal ReportDocument Parent;

        public string Name { get; set; }
        public ReportDefinition ReportDefinition { get { return new ReportDefinition(objects); } }
        public DataDefinition DataDefinition { get { return new DataDefinition(formulas); } }
        public Database Database { get { return new Database(tables); } }

        /// <summary>Layout: a text object with its designed text.</summary>
        public void AddTextObject(string name, string text)
        {
            objects.Add(new TextObject { Name = name, Text = text });
        }

        /// <summary>Layout: a formula field; "{Table.Column}" shows that column for each row of the table.</summary>
        public void AddFormulaField(string name, string text)
        {
            formulas.Add(new FormulaFieldDefinition { Name = name, Text = text });
        }

        /// <summary>Layout: a data table the report reads.</summary>
        public void AddTable(string name)
        {
            tables.Add(new Table { Name = name });
        }

        /// <summary>Layout: a subreport, found by its name with OpenSubreport.</summary>
        public void AddSubreport(string name, ReportDocument subreport)
        {
            subreport.Name = name;
            subreport.Parent = this;
            Subreports.Add(subreport);
        }

        public ReportDocument OpenSubreport(string subreportName)
        {
            ReportDocument found = Subreports.FirstOrDefault(s => s.Name == subreportName);
            if (found == null) throw new ArgumentException("No subreport named " + subreportName);
            return found;
        }

        /// <summary>Binds the data to the report's first table.</summary>
        public void SetDataSource(DataTable dataSet)
        {
            Database.Tables[0].SetDataSource(dataSet);
        }

        public void Dispose()
        {
            foreach (Table t in tables) t.DataSource = null;
            foreach (ReportDocument s in Subreports) s.Dispose();
        }

        /// <summary>The table of that name, here or in a report that holds this one.</summary>
        internal Table FindTable(string name)
        {
            for (ReportDocument r = this; r != null; r = r.Parent)
            {
                Table t = r.tables.FirstOrDefault(x => x.Name == name);
                if (t != null) return t;
            }
            return null;
        }

        private static readonly Regex FieldReference = new Regex(@"^\{([^.}]+)\.([^}]+)\}$");

        /// <summary>The report as plain text: its text objects, formula values and rows, then its subreports.
        /// A report that holds subreports shows them in place of rows of its own.</summary>
        internal void Render(StringBuilder sb)
        {
            sb.AppendLine("=== " + (Name ?? GetType().Name) + " ===");
            foreach (TextObject t in objects.OfType<TextObject>())
                if (!string.IsNullOrEmpty(t.Text)) sb.AppendLine(t.Name + ": " + t.Text);
            var fields = new List<KeyValuePair<Table, string>>();
            var headers = new List<string>();
            foreach (FormulaFieldDefinition f in formulas)
            {
                if (string.IsNullOrEmpty(f.Text)) continue;
                Match m = FieldReference.Match(f.Text);
                Table t = m.Success ? FindTable(m.Groups[1].Value) : null;
                if (t != null && t.DataSource != null && t.DataSource.Columns.Contains(m.Groups[2].Value))
                {
                    fields.Add(new KeyValuePair<Table, string>(t, m.Groups[2].Value));
                    headers.Add(m.Groups[2].Value);
                }
                else if (!m.Success) sb.AppendLine(f.Name + " = " + f.Text);
            }
            if (Subreports.Count == 0)
            {
                DataTable rows = fields.Count > 0 ? fields[0].Key.DataSource
                    : tables.Count > 0 ? tables[0].DataSource : null;
                if (rows != null)
                {
                    if (fields.Count == 0)
                        foreach (DataColumn c in rows.Columns)
                        {
                            fields.Add(new KeyValuePair<Table, string>(tables[0], c.ColumnName));
                            headers.Add(c.ColumnName);
                        }
                    var lines = new List<string[]> { headers.ToArray() };
                    foreach (DataRow row in rows.Rows)
                        lines.Add(fields.Select(f => Convert.ToString(row[f.Value])).ToArray());
                    int[] widths = headers.Select((h, i) => lines.Max(l => l[i].Length)).ToArray();
                    foreach (string[] l in lines)
                        sb.AppendLine(string.Join("  ", l.Select((v, i) => v.PadRight(widths[i]))).TrimEnd());
                    sb.AppendLine("(" + rows.Rows.Count + " rows)");
                }
            }
            sb.AppendLine();
            foreach (ReportDocument s in Subreports) s.Render(sb);
        }
    }

    public class ReportDefinition
    {
        internal ReportDefinition(ReportObjects objects) { ReportObjects = objects; }
        public ReportObjects ReportObjects { get; private set; }
    }

    public class ReportObject
    {
        public string Name { get; set; }
    }

    public class TextObject : ReportObject
    {
        public string Text { get; set; }
    }

    /// <summary>The report's objects; an unknown name gives null.</summary>
    public class ReportObjects : List<ReportObject>
    {
        public ReportObject this[string name] { get { return this.FirstOrDefault(o => o.Name == name); } }
    }

    public class DataDefinition
    {
        internal DataDefinition(FormulaFieldDefinitions formulas) { FormulaFields = formulas; }
        public FormulaFieldDefinitions FormulaFields { get; private set; }
    }

    public class FormulaFieldDefinition
    {
        public string Name { get; set; }
        public string Text { get; set; }
    }

    /// <summary>The report's formula fields; an unknown name gives null.</summary>
    public class FormulaFieldDefinitions : List<FormulaFieldDefinition>
    {
        public FormulaFieldDefinition this[string name] { get { return this.FirstOrDefault(f => f.Name == name); } }
    }

    public class Database
    {
        internal Database(Tables tables) { Tables = tables; }
        public Tables Tables { get; private set; }
    }

    public class Tables : List<Table> { }

    public class Table
    {
        public string Name { get; set; }
        internal DataTable DataSource;

        public void SetDataSource(DataTable dataSet) { DataSource = dataSet; }
    }
}

namespace CrystalDecisions.Windows.Forms
{
    using CrystalDecisions.CrystalReports.Engine;

    public enum ToolPanelViewType { None }

    public class ViewerEventArgs : EventArgs { }

    public delegate void RefreshEventHandler(object source, ViewerEventArgs e);

    /// <summary>Shows its ReportSource as plain text; its Refresh button raises ReportRefresh.</summary>
    public class CrystalReportViewer : UserControl
    {
        private readonly TextBox page = new TextBox
        {
            Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, WordWrap = false,
            Dock = DockStyle.Fill, Font = new Font(FontFamily.GenericMonospace, 9f), BackColor = Color.White
        };
        private object reportSource;

        public event RefreshEventHandler ReportRefresh;

        public CrystalReportViewer()
        {
            var bar = new ToolStrip();
            bar.Items.Add("Refresh", null, (s, e) => { if (ReportRefresh != null) ReportRefresh(this, new ViewerEventArgs()); });
            Controls.Add(page);
            Controls.Add(bar);
        }

        public int ActiveViewIndex { get; set; }
        public string SelectionFormula { get; set; }
        public string ViewTimeSelectionFormula { get; set; }
        public bool ShowGroupTreeButton { get; set; }
        public bool ShowLogo { get; set; }
        public bool ShowParameterPanelButton { get; set; }
        public ToolPanelViewType ToolPanelView { get; set; }
        public int ToolPanelWidth { get; set; }

        public object ReportSource
        {
            get { return reportSource; }
            set
            {
                reportSource = value;
                var sb = new StringBuilder();
                var report = value as ReportDocument;
                if (report != null) report.Render(sb);
                page.Text = sb.ToString();
            }
        }
    }
}
