// Stand-in for Microsoft.Office.Interop.Excel: an Excel of workbooks whose sheets hold cells. A
// workbook file is a SectionFile: "#password=" and one "[sheet]" section each, with "A1=value" lines.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlWindowView { xlNormalView = 1, xlPageBreakPreview = 2, xlPageLayoutView = 3 }

    public enum XlWindowState { xlMaximized = -4137, xlMinimized = -4140, xlNormal = -4143 }

    public delegate void AppEvents_NewWorkbookEventHandler(Workbook Wb);
    public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);

    [ComVisible(true), ProgId("Excel.Application.16")]
    public class Application
    {
        private readonly OfficeProcess _process = new OfficeProcess("EXCEL");
        private readonly Window _window = new Window();

        public event AppEvents_NewWorkbookEventHandler NewWorkbook;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;

        public Application() { Workbooks = new Workbooks(this); }

        public Workbooks Workbooks { get; }
        public Window ActiveWindow => Workbooks.Count > 0 ? _window : null;
        public Workbook ActiveWorkbook => Workbooks.Count > 0 ? Workbooks[Workbooks.Count] : null;
        public AutoRecover AutoRecover { get; } = new AutoRecover();
        public MsoAutomationSecurity AutomationSecurity { get; set; } = MsoAutomationSecurity.msoAutomationSecurityLow;
        public CommandBars CommandBars { get; } = new CommandBars();
        public int CutCopyMode { get; set; }
        public bool DisplayAlerts { get; set; } = true;
        public bool ShowWindowsInTaskbar { get; set; } = true;
        public string TemplatesPath { get; } = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "OfficeStandIn", "Templates")).FullName;
        public bool Visible { get; set; }
        public XlWindowState WindowState { get; set; } = XlWindowState.xlNormal;

        public void Quit()
        {
            // Quit drops every workbook without raising WorkbookBeforeClose, which Excel raises
            // for each open workbook as it quits.
            Workbooks.Clear();
            _process.Quit();
        }

        internal void OnNewWorkbook(Workbook wb) => NewWorkbook?.Invoke(wb);

        internal bool OnBeforeClose(Workbook wb)
        {
            bool cancel = false;
            WorkbookBeforeClose?.Invoke(wb, ref cancel);
            return cancel;
        }
    }

    public class AutoRecover
    {
        public bool Enabled { get; set; } = true;
    }

    public class Window
    {
        public XlWindowView View { get; set; } = XlWindowView.xlNormalView;
        public XlWindowState WindowState { get; set; } = XlWindowState.xlNormal;
    }

    public class Workbooks : IEnumerable
    {
        private readonly Application _application;
        private readonly List<Workbook> _items = new List<Workbook>();

        internal Workbooks(Application application) { _application = application; }

        public int Count => _items.Count;
        public Workbook this[object Index] => SectionFile.Find(_items, Index, w => w.Name);
        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        /// <summary>
        /// Only Filename, ReadOnly and Password are used; the other arguments are ignored here,
        /// where Excel honours them.
        /// </summary>
        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null, object Password = null,
            object WriteResPassword = null, object IgnoreReadOnlyRecommended = null, object Origin = null, object Delimiter = null,
            object Editable = null, object Notify = null, object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null)
        {
            var workbook = new Workbook(_application, Path.GetFullPath(Filename), ReadOnly != null && Convert.ToBoolean(ReadOnly));
            string password = Convert.ToString(Password) ?? "";
            if (workbook.HasPassword && workbook.StoredPassword != password)
                throw new COMException("The password you supplied is not correct.", unchecked((int)0x800A03EC));
            _items.Add(workbook);
            return workbook;
        }

        public Workbook Add(object Template = null)
        {
            var workbook = new Workbook(_application, null, false);
            _items.Add(workbook);
            _application.OnNewWorkbook(workbook);
            return workbook;
        }

        internal void Remove(Workbook workbook) => _items.Remove(workbook);
        internal void Clear() => _items.Clear();
    }

    public class Workbook
    {
        private readonly Application _application;
        private readonly bool _readOnly;
        private static int _newCount;

        internal Workbook(Application application, string fullName, bool readOnly)
        {
            _application = application;
            _readOnly = readOnly;
            FullName = fullName ?? $"Book{++_newCount}";
            Worksheets = new Sheets(this);
            if (fullName == null) { Worksheets.Add("Sheet1"); return; }
            SectionFile file = SectionFile.Load(fullName);
            file.Properties.TryGetValue("password", out string password);
            StoredPassword = password ?? "";
            foreach (var section in file.Sections)
            {
                Worksheet sheet = Worksheets.Add(section.Key);
                foreach (string line in section.Value)
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0) sheet.Cells_[line.Substring(0, eq).ToUpperInvariant()] = line.Substring(eq + 1);
                }
            }
            if (Worksheets.Count == 0) Worksheets.Add("Sheet1");
            Saved = true;
        }

        internal string StoredPassword { get; private set; } = "";
        public string Name => Path.GetFileName(FullName);
        public string FullName { get; }
        public Sheets Worksheets { get; }
        public Sheets Sheets => Worksheets;
        public bool Saved { get; set; }
        public bool HasPassword => StoredPassword.Length > 0;
        public bool ReadOnly => _readOnly;
        public Application Application => _application;

        /// <summary>Takes effect in the file at the next Save.</summary>
        public string Password
        {
            set { StoredPassword = value ?? ""; Saved = false; }
        }

        public void Save()
        {
            if (_readOnly || !File.Exists(FullName) && !Path.IsPathRooted(FullName))
                throw new COMException("The document is read-only or has never been saved.", unchecked((int)0x800A03EC));
            var file = new SectionFile();
            if (HasPassword) file.Properties["password"] = StoredPassword;
            foreach (Worksheet sheet in Worksheets)
            {
                var lines = new List<string>();
                foreach (var cell in sheet.Cells_) lines.Add(cell.Key + "=" + cell.Value);
                file.Sections.Add(new KeyValuePair<string, List<string>>(sheet.Name, lines));
            }
            file.Save(FullName);
            Saved = true;
        }

        /// <summary>
        /// An omitted SaveChanges discards unsaved changes here, where Excel asks the user when
        /// DisplayAlerts is on.
        /// </summary>
        public void Close(object SaveChanges = null)
        {
            if (_application.OnBeforeClose(this)) return;
            if (SaveChanges != null && Convert.ToBoolean(SaveChanges)) Save();
            _application.Workbooks.Remove(this);
        }
    }

    public class Sheets : IEnumerable
    {
        private readonly Workbook _workbook;
        private readonly List<Worksheet> _items = new List<Worksheet>();

        internal Sheets(Workbook workbook) { _workbook = workbook; }

        public int Count => _items.Count;
        public Worksheet this[object Index] => SectionFile.Find(_items, Index, s => s.Name);
        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        internal Worksheet Add(string name)
        {
            var sheet = new Worksheet(_workbook, name);
            _items.Add(sheet);
            return sheet;
        }
    }

    public class Worksheet
    {
        internal readonly SortedDictionary<string, string> Cells_ = new SortedDictionary<string, string>(StringComparer.Ordinal);

        internal Worksheet(Workbook workbook, string name) { Parent = workbook; Name = name; }

        public Workbook Parent { get; }
        public string Name { get; set; }
        public OLEObjects OLEObjects { get; } = new OLEObjects();
        public Range Range(string Cell1) => new Range(this, Cell1.Replace("$", "").ToUpperInvariant());
        public Range Cells(int RowIndex, int ColumnIndex) => new Range(this, ColumnName(ColumnIndex) + RowIndex.ToString(CultureInfo.InvariantCulture));

        private static string ColumnName(int column)
        {
            string name = "";
            for (; column > 0; column = (column - 1) / 26) name = (char)('A' + (column - 1) % 26) + name;
            return name;
        }
    }

    /// <summary>Embedded objects: the stand-in sheets embed none.</summary>
    public class OLEObjects
    {
        /// <summary>
        /// Count is always 0 and Delete does nothing, where Excel counts and removes the sheet's
        /// embedded objects.
        /// </summary>
        public int Count => 0;
        public void Delete() { }
    }

    public class Range
    {
        private static readonly Regex Address = new Regex("^[A-Z]+[0-9]+$");
        private readonly Worksheet _sheet;

        internal Range(Worksheet sheet, string address)
        {
            // Only a single-cell address such as B7 is accepted here; Excel also takes ranges such
            // as A1:C3 and defined names.
            if (!Address.IsMatch(address)) throw new COMException("Exception from HRESULT: 0x800A03EC", unchecked((int)0x800A03EC));
            _sheet = sheet;
            Address_ = address;
        }

        internal string Address_ { get; }

        /// <summary>A number when the cell's text reads as one, else the text; Nothing for an empty cell.</summary>
        public object Value
        {
            get
            {
                if (!_sheet.Cells_.TryGetValue(Address_, out string text)) return null;
                if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double number)) return number;
                return text;
            }
            set
            {
                string text = Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
                if (text.Length == 0) _sheet.Cells_.Remove(Address_); else _sheet.Cells_[Address_] = text;
                _sheet.Parent.Saved = false;
            }
        }

        public string Text => _sheet.Cells_.TryGetValue(Address_, out string text) ? text : "";
    }
}
