// Stand-in for Microsoft.Office.Interop.Word: a Word of documents whose paragraphs hold text. A
// document file is a SectionFile: "#password=" and a "[Body]" section with one line per paragraph.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public enum WdWindowState { wdWindowStateNormal = 0, wdWindowStateMaximize = 1, wdWindowStateMinimize = 2 }

    public enum WdAlertLevel { wdAlertsNone = 0, wdAlertsMessageBox = -2, wdAlertsAll = -1 }

    public enum WdSaveOptions { wdDoNotSaveChanges = 0, wdPromptToSaveChanges = -2, wdSaveChanges = -1 }

    public delegate void ApplicationEvents4_NewDocumentEventHandler(Document Doc);
    public delegate void ApplicationEvents4_DocumentBeforeCloseEventHandler(Document Doc, ref bool Cancel);

    [ComVisible(true), ProgId("Word.Application.16")]
    public class Application
    {
        private readonly OfficeProcess _process = new OfficeProcess("WINWORD");

        public event ApplicationEvents4_NewDocumentEventHandler NewDocument;
        public event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;

        public Application() { Documents = new Documents(this); }

        public Documents Documents { get; }
        /// <summary>
        /// With no document open this stub gives null, where Word raises an error that no document
        /// is open.
        /// </summary>
        public Document ActiveDocument => Documents.Count > 0 ? Documents[Documents.Count] : null;
        public MsoAutomationSecurity AutomationSecurity { get; set; } = MsoAutomationSecurity.msoAutomationSecurityLow;
        public CommandBars CommandBars { get; } = new CommandBars();
        public WdAlertLevel DisplayAlerts { get; set; } = WdAlertLevel.wdAlertsAll;
        public bool Visible { get; set; }
        public WdWindowState WindowState { get; set; } = WdWindowState.wdWindowStateNormal;

        public float InchesToPoints(float Inches) => Inches * 72f;
        public float CentimetersToPoints(float Centimeters) => Centimeters * 72f / 2.54f;
        public float MillimetersToPoints(float Millimeters) => Millimeters * 72f / 25.4f;

        /// <summary>
        /// SaveChanges is ignored, so every document is dropped unsaved. Word saves changed
        /// documents, or prompts for them, as the argument asks.
        /// </summary>
        public void Quit(object SaveChanges = null)
        {
            Documents.Clear();
            _process.Quit();
        }

        internal void OnNew(Document doc) => NewDocument?.Invoke(doc);

        internal bool OnBeforeClose(Document doc)
        {
            bool cancel = false;
            DocumentBeforeClose?.Invoke(doc, ref cancel);
            return cancel;
        }
    }

    public class Documents : IEnumerable
    {
        private readonly Application _application;
        private readonly List<Document> _items = new List<Document>();

        internal Documents(Application application) { _application = application; }

        public int Count => _items.Count;
        public Document this[object Index] => SectionFile.Find(_items, Index, d => d.Name);
        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        public Document Open(string FileName, object ConfirmConversions = null, object ReadOnly = null, object AddToRecentFiles = null, object PasswordDocument = null)
        {
            var document = new Document(_application, Path.GetFullPath(FileName), ReadOnly != null && Convert.ToBoolean(ReadOnly));
            if (document.HasPassword && document.StoredPassword != (Convert.ToString(PasswordDocument) ?? ""))
                throw new COMException("The password is incorrect.", unchecked((int)0x800A1520));
            _items.Add(document);
            return document;
        }

        public Document Add()
        {
            // A new document in this stub has no paragraphs, while a new Word document starts with
            // one empty paragraph.
            var document = new Document(_application, null, false);
            _items.Add(document);
            _application.OnNew(document);
            return document;
        }

        internal void Remove(Document document) => _items.Remove(document);
        internal void Clear() => _items.Clear();
    }

    public class Document
    {
        private readonly Application _application;
        private readonly bool _readOnly;
        private static int _newCount;

        internal Document(Application application, string fullName, bool readOnly)
        {
            _application = application;
            _readOnly = readOnly;
            FullName = fullName ?? $"Document{++_newCount}";
            Paragraphs = new Paragraphs(this);
            if (fullName != null)
            {
                SectionFile file = SectionFile.Load(fullName);
                file.Properties.TryGetValue("password", out string password);
                StoredPassword = password ?? "";
                foreach (var section in file.Sections)
                    foreach (string text in section.Value) Paragraphs.Add(text);
            }
            Saved = true;
        }

        internal string StoredPassword { get; private set; } = "";
        public string Name => Path.GetFileName(FullName);
        public string FullName { get; }
        public Paragraphs Paragraphs { get; }
        public bool Saved { get; set; }
        public bool HasPassword => StoredPassword.Length > 0;
        public bool ReadOnly => _readOnly;
        public Application Application => _application;

        public string Password
        {
            set { StoredPassword = value ?? ""; Saved = false; }
        }

        public void Save()
        {
            if (_readOnly || !Path.IsPathRooted(FullName))
                throw new COMException("The document is read-only or has never been saved.", unchecked((int)0x800A11FD));
            var file = new SectionFile();
            if (HasPassword) file.Properties["password"] = StoredPassword;
            var lines = new List<string>();
            foreach (Paragraph paragraph in Paragraphs) lines.Add(paragraph.Range.Text);
            file.Sections.Add(new KeyValuePair<string, List<string>>("Body", lines));
            file.Save(FullName);
            Saved = true;
        }

        /// <summary>
        /// Only wdSaveChanges saves here. The default and wdPromptToSaveChanges discard changes,
        /// where Word would prompt the user.
        /// </summary>
        public void Close(object SaveChanges = null)
        {
            if (_application.OnBeforeClose(this)) return;
            if (SaveChanges != null && Convert.ToInt32(SaveChanges) == (int)WdSaveOptions.wdSaveChanges) Save();
            _application.Documents.Remove(this);
        }
    }

    public class Paragraphs : IEnumerable
    {
        private readonly Document _document;
        private readonly List<Paragraph> _items = new List<Paragraph>();

        internal Paragraphs(Document document) { _document = document; }

        public int Count => _items.Count;
        public Paragraph this[int Index] => SectionFile.Find(_items, Index, p => "");
        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        public Paragraph Add(object Range = null)
        {
            // The argument becomes the new paragraph's text here. In Word it is the range that the
            // new, empty paragraph is placed before.
            var paragraph = new Paragraph(_document, Convert.ToString(Range) ?? "");
            _items.Add(paragraph);
            _document.Saved = false;
            return paragraph;
        }
    }

    public class Paragraph
    {
        internal Paragraph(Document document, string text) { Range = new Range(document, text); }
        public Range Range { get; }
    }

    public class Range
    {
        private readonly Document _document;
        private string _text;
        internal Range(Document document, string text) { _document = document; _text = text; }

        public string Text
        {
            get => _text;
            // Text here carries no paragraph mark, while a paragraph's range text in Word ends
            // with one.
            set { _text = value ?? ""; _document.Saved = false; }
        }
    }
}
