// Stand-in for Microsoft.Office.Interop.Outlook: an Outlook whose session opens mail items from
// files and shows each in an inspector. A mail file is a SectionFile: "#Subject=", "#To=" and a
// "[Body]" section with one line per body line.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public enum OlInspectorClose { olSave = 0, olDiscard = 1, olPromptForSave = 2 }

    [ComVisible(true), ProgId("Outlook.Application.16")]
    public class Application
    {
        private readonly Microsoft.Office.Core.OfficeProcess _process = new Microsoft.Office.Core.OfficeProcess("OUTLOOK");

        public Application() { Session = new NameSpace(this); }

        public NameSpace Session { get; }
        public NameSpace GetNamespace(string Type) => Session;
        public Inspectors Inspectors { get; } = new Inspectors();

        public void Quit()
        {
            Inspectors.Items.Clear();
            _process.Quit();
        }
    }

    public class NameSpace
    {
        private readonly Application _application;
        internal NameSpace(Application application) { _application = application; }

        public MailItem OpenSharedItem(string Path) => new MailItem(_application, System.IO.Path.GetFullPath(Path));
    }

    public class Inspectors : IEnumerable
    {
        internal readonly List<Inspector> Items = new List<Inspector>();
        public int Count => Items.Count;
        public Inspector this[int Index] => Microsoft.Office.Core.SectionFile.Find(Items, Index, i => "");
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class Inspector
    {
        internal Inspector(MailItem item) { CurrentItem = item; }
        public MailItem CurrentItem { get; }
        public void Close(OlInspectorClose SaveMode) => CurrentItem.Close(SaveMode);
    }

    public class MailItem
    {
        private readonly Application _application;
        private string _subject, _to, _body;

        internal MailItem(Application application, string fullName)
        {
            _application = application;
            FullName = fullName;
            var file = Microsoft.Office.Core.SectionFile.Load(fullName);
            file.Properties.TryGetValue("Subject", out _subject);
            file.Properties.TryGetValue("To", out _to);
            _body = file.Sections.Count > 0 ? string.Join("\n", file.Sections[0].Value) : "";
            _subject = _subject ?? "";
            _to = _to ?? "";
            Saved = true;
        }

        public string FullName { get; }
        public bool Saved { get; private set; }
        public string Subject { get => _subject; set { _subject = value ?? ""; Saved = false; } }
        public string To { get => _to; set { _to = value ?? ""; Saved = false; } }
        public string Body { get => _body; set { _body = value ?? ""; Saved = false; } }

        /// <summary>
        /// Modal is ignored and no window opens here; the item is only listed once among the
        /// inspectors.
        /// </summary>
        public void Display(object Modal = null)
        {
            foreach (Inspector shown in _application.Inspectors.Items) if (shown.CurrentItem == this) return;
            _application.Inspectors.Items.Add(new Inspector(this));
        }

        public void Save()
        {
            var file = new Microsoft.Office.Core.SectionFile();
            file.Properties["Subject"] = _subject;
            file.Properties["To"] = _to;
            file.Sections.Add(new KeyValuePair<string, List<string>>("Body", new List<string>(_body.Split('\n'))));
            file.Save(FullName);
            Saved = true;
        }

        public void Close(OlInspectorClose SaveMode)
        {
            // olPromptForSave discards changes here without asking, where Outlook asks before
            // closing an unsaved item.
            if (SaveMode == OlInspectorClose.olSave) Save();
            _application.Inspectors.Items.RemoveAll(i => i.CurrentItem == this);
        }
    }
}
