// Stand-in for Microsoft.Office.Interop.Access and its DAO types: an Access with one current
// database of tables. A database file is a SectionFile: one "[table]" section each, a tab-separated
// header line of field names, then one tab-separated line per record.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Access
{
    public enum AcView { acViewNormal = 0, acViewDesign = 1, acViewPreview = 2, acViewPivotTable = 3, acViewPivotChart = 4, acViewReport = 5, acViewLayout = 6 }

    public enum AcQuitOption { acQuitPrompt = 0, acQuitSaveAll = 1, acQuitSaveNone = 2 }

    public interface _Application
    {
        void Quit(AcQuitOption Option = AcQuitOption.acQuitSaveAll);
    }

    [ComVisible(true), ProgId("Access.Application.16")]
    public class Application : _Application
    {
        private readonly OfficeProcess _process = new OfficeProcess("MSACCESS");
        private Dao.Database _database;

        public Application() { DoCmd = new DoCmd(this); }

        public bool Visible { get; set; }
        public MsoAutomationSecurity AutomationSecurity { get; set; } = MsoAutomationSecurity.msoAutomationSecurityLow;
        public Assistant Assistant { get; } = new Assistant();
        public CommandBars CommandBars { get; } = new CommandBars();
        public DoCmd DoCmd { get; }
        public Forms Forms { get; } = new Forms();
        public CurrentProject CurrentProject => new CurrentProject(_database?.Name ?? "");
        public Dictionary<string, object> Options { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public Dao.Database CurrentDb() => _database;

        public void SetOption(string OptionName, object Setting) => Options[OptionName] = Setting;

        /// <summary>
        /// Exclusive and bstrPassword are ignored here, where Access uses them to lock the file and
        /// to open a password-protected database.
        /// </summary>
        public void OpenCurrentDatabase(string filepath, bool Exclusive = false, string bstrPassword = "")
        {
            if (_database != null) throw new COMException("You already have the database open.", unchecked((int)0x800A1D4D));
            _database = new Dao.Database(Path.GetFullPath(filepath));
        }

        /// <summary>Access keeps edited records, so closing writes the database back.</summary>
        public void CloseCurrentDatabase()
        {
            _database?.Save();
            _database = null;
        }

        public void Quit(AcQuitOption Option = AcQuitOption.acQuitSaveAll)
        {
            if (Option == AcQuitOption.acQuitSaveAll) _database?.Save();
            _database = null;
            _process.Quit();
        }
    }

    public class DoCmd
    {
        private readonly Application _application;
        internal DoCmd(Application application) { _application = application; }

        public bool Warnings { get; private set; } = true;
        public void SetWarnings(object WarningsOn) => Warnings = Convert.ToBoolean(WarningsOn);
        /// <summary>
        /// MoveSize does nothing here; Access moves and resizes the active window.
        /// </summary>
        public void MoveSize(object Right = null, object Down = null, object Width = null, object Height = null) { }
        public void Quit(AcQuitOption Options = AcQuitOption.acQuitSaveAll) => _application.Quit(Options);
    }

    public class CurrentProject
    {
        internal CurrentProject(string fullName) { FullName = fullName; }
        public string FullName { get; }
        public string Name => Path.GetFileName(FullName);
    }

    /// <summary>The open forms: the stand-in opens none.</summary>
    public class Forms : IEnumerable
    {
        private readonly List<Form> _items = new List<Form>();
        public int Count => _items.Count;
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public class Form
    {
        public bool Dirty { get; set; }
        public int Hwnd { get; set; }
    }
}

namespace Microsoft.Office.Interop.Access.Dao
{
    public class Database
    {
        internal Database(string name)
        {
            Name = name;
            foreach (var section in SectionFile.Load(name).Sections)
            {
                var table = new TableDef(section.Key, section.Value.Count > 0 ? section.Value[0].Split('\t') : new string[0]);
                for (int i = 1; i < section.Value.Count; i++) table.Rows.Add(section.Value[i].Split('\t'));
                TableDefs.Items.Add(table);
            }
        }

        public string Name { get; }
        public TableDefs TableDefs { get; } = new TableDefs();

        public Recordset OpenRecordset(string Name, object Type = null) => new Recordset(SectionFile.Find(TableDefs.Items, Name, t => t.Name));

        public void Close() { }

        internal void Save()
        {
            var file = new SectionFile();
            foreach (TableDef table in TableDefs.Items)
            {
                var lines = new List<string> { string.Join("\t", table.FieldNames) };
                foreach (string[] row in table.Rows) lines.Add(string.Join("\t", row));
                file.Sections.Add(new KeyValuePair<string, List<string>>(table.Name, lines));
            }
            file.Save(Name);
        }
    }

    public class TableDefs : IEnumerable
    {
        internal readonly List<TableDef> Items = new List<TableDef>();
        public int Count => Items.Count;
        public TableDef this[object Item] => SectionFile.Find(Items, Item, t => t.Name);
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class TableDef
    {
        internal readonly List<string[]> Rows = new List<string[]>();
        internal TableDef(string name, string[] fieldNames) { Name = name; FieldNames = fieldNames; }
        internal string[] FieldNames { get; }
        public string Name { get; }
        public int RecordCount => Rows.Count;
    }

    /// <summary>Walks a table's records; a field's Value set changes the record in place.</summary>
    public class Recordset
    {
        private readonly TableDef _table;
        private int _position;

        internal Recordset(TableDef table) { _table = table; }

        public int RecordCount => _table.Rows.Count;
        public bool EOF => _position >= _table.Rows.Count;
        public void MoveNext() => _position++;
        public void MoveFirst() => _position = 0;
        public void Close() { }
        /// <summary>
        /// Edit and Update do nothing here, since a field's Value set changes the row at once; DAO
        /// needs Edit before the set and keeps the change only on Update.
        /// </summary>
        public void Edit() { }
        public void Update() { }

        public Field Fields(object Item)
        {
            if (EOF) throw new COMException("No current record.", unchecked((int)0x800A0BCD));
            int index = Item is string name ? Array.FindIndex(_table.FieldNames, f => string.Equals(f, name, StringComparison.OrdinalIgnoreCase)) : Convert.ToInt32(Item);
            if (index < 0 || index >= _table.FieldNames.Length) throw new COMException("Item not found in this collection.", unchecked((int)0x800A0CC1));
            return new Field(_table.Rows[_position], index, _table.FieldNames[index]);
        }
    }

    public class Field
    {
        private readonly string[] _row;
        private readonly int _index;
        internal Field(string[] row, int index, string name) { _row = row; _index = index; Name = name; }
        public string Name { get; }

        public object Value
        {
            // Values come back as strings here, and as null past a short row, where DAO gives each
            // field its own data type.
            get => _index < _row.Length ? _row[_index] : null;
            set { if (_index < _row.Length) _row[_index] = Convert.ToString(value) ?? ""; }
        }
    }
}
