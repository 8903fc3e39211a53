// Stand-in for Microsoft.Office.Interop.PowerPoint: a PowerPoint of presentations whose slides hold
// text shapes. A presentation file is a SectionFile: one "[slide name]" section each, one line per shape.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public enum PpViewType { ppViewSlide = 1, ppViewSlideMaster = 2, ppViewNotesPage = 3, ppViewOutline = 6, ppViewSlideSorter = 7, ppViewNormal = 9, ppViewReadingView = 50 }

    public enum PpWindowState { ppWindowNormal = 1, ppWindowMinimized = 2, ppWindowMaximized = 3 }

    public enum PpAlertLevel { ppAlertsNone = 1, ppAlertsAll = 2 }

    public delegate void EApplication_AfterNewPresentationEventHandler(Presentation Pres);
    public delegate void EApplication_PresentationBeforeCloseEventHandler(Presentation Pres, ref bool Cancel);

    [ComVisible(true), ProgId("PowerPoint.Application.16")]
    public class Application
    {
        private readonly OfficeProcess _process = new OfficeProcess("POWERPNT");
        private readonly DocumentWindow _window = new DocumentWindow();

        public event EApplication_AfterNewPresentationEventHandler AfterNewPresentation;
        public event EApplication_PresentationBeforeCloseEventHandler PresentationBeforeClose;

        public Application() { Presentations = new Presentations(this); }

        public Presentations Presentations { get; }
        /// <summary>
        /// With no presentation open this stub gives null here, where PowerPoint raises an error
        /// that there is no active document window.
        /// </summary>
        public DocumentWindow ActiveWindow => Presentations.Count > 0 ? _window : null;
        /// <summary>
        /// This stub gives the most recently added presentation, or null when none is open.
        /// PowerPoint gives the presentation of the active window and raises an error when there is
        /// none.
        /// </summary>
        public Presentation ActivePresentation => Presentations.Count > 0 ? Presentations[Presentations.Count] : null;
        public MsoAutomationSecurity AutomationSecurity { get; set; } = MsoAutomationSecurity.msoAutomationSecurityLow;
        public CommandBars CommandBars { get; } = new CommandBars();
        public PpAlertLevel DisplayAlerts { get; set; } = PpAlertLevel.ppAlertsAll;
        public SlideShowWindows SlideShowWindows { get; } = new SlideShowWindows();
        public MsoTriState Visible { get; set; } = MsoTriState.msoFalse;
        public PpWindowState WindowState { get; set; } = PpWindowState.ppWindowNormal;

        public void Quit()
        {
            Presentations.Clear();
            SlideShowWindows.Items.Clear();
            _process.Quit();
        }

        internal void OnAfterNew(Presentation pres) => AfterNewPresentation?.Invoke(pres);

        internal bool OnBeforeClose(Presentation pres)
        {
            bool cancel = false;
            PresentationBeforeClose?.Invoke(pres, ref cancel);
            return cancel;
        }
    }

    public class DocumentWindow
    {
        public PpViewType ViewType { get; set; } = PpViewType.ppViewNormal;
        public PpWindowState WindowState { get; set; } = PpWindowState.ppWindowNormal;
    }

    public class SlideShowWindows : IEnumerable
    {
        internal readonly List<SlideShowWindow> Items = new List<SlideShowWindow>();
        public int Count => Items.Count;
        public SlideShowWindow this[int Index] => SectionFile.Find(Items, Index, w => "");
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class SlideShowWindow
    {
        internal SlideShowWindow(SlideShowWindows owner) { View = new SlideShowView(owner, this); }
        public SlideShowView View { get; }
    }

    public class SlideShowView
    {
        private readonly SlideShowWindows _owner;
        private readonly SlideShowWindow _window;
        internal SlideShowView(SlideShowWindows owner, SlideShowWindow window) { _owner = owner; _window = window; }
        public void Exit() => _owner.Items.Remove(_window);
    }

    public class Presentations : IEnumerable
    {
        private readonly Application _application;
        private readonly List<Presentation> _items = new List<Presentation>();

        internal Presentations(Application application) { _application = application; }

        public int Count => _items.Count;
        public Presentation this[object Index] => SectionFile.Find(_items, Index, p => p.Name);
        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        /// <summary>
        /// Untitled and WithWindow are ignored in this stub. PowerPoint opens an untitled copy for
        /// Untitled msoTrue and opens no window for WithWindow msoFalse.
        /// </summary>
        public Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse, MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            var presentation = new Presentation(_application, Path.GetFullPath(FileName), ReadOnly == MsoTriState.msoTrue);
            _items.Add(presentation);
            return presentation;
        }

        public Presentation Add(MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            var presentation = new Presentation(_application, null, false);
            _items.Add(presentation);
            _application.OnAfterNew(presentation);
            return presentation;
        }

        internal void Remove(Presentation presentation) => _items.Remove(presentation);
        internal void Clear() => _items.Clear();
    }

    public class Presentation
    {
        private readonly Application _application;
        private readonly bool _readOnly;
        /// <summary>
        /// The counter is static, so new presentations go on numbering across Application instances
        /// in one process. A new PowerPoint instance starts again at Presentation1.
        /// </summary>
        private static int _newCount;

        internal Presentation(Application application, string fullName, bool readOnly)
        {
            _application = application;
            _readOnly = readOnly;
            FullName = fullName ?? $"Presentation{++_newCount}";
            Slides = new Slides(this);
            if (fullName != null)
                foreach (var section in SectionFile.Load(fullName).Sections)
                {
                    Slide slide = Slides.Add(section.Key);
                    foreach (string text in section.Value) slide.Shapes.AddText(text);
                }
            Saved = MsoTriState.msoTrue;
        }

        public string Name => Path.GetFileName(FullName);
        public string FullName { get; }
        public Slides Slides { get; }
        public MsoTriState Saved { get; set; }
        public Application Application => _application;

        public void Save()
        {
            if (_readOnly || !Path.IsPathRooted(FullName))
                throw new COMException("The presentation is read-only or has never been saved.", unchecked((int)0x80048240));
            var file = new SectionFile();
            foreach (Slide slide in Slides)
            {
                var lines = new List<string>();
                foreach (Shape shape in slide.Shapes) lines.Add(shape.TextFrame.TextRange.Text);
                file.Sections.Add(new KeyValuePair<string, List<string>>(slide.Name, lines));
            }
            file.Save(FullName);
            Saved = MsoTriState.msoTrue;
        }

        public void Close()
        {
            if (_application.OnBeforeClose(this)) return;
            _application.Presentations.Remove(this);
        }

        /// <summary>Starts a slide show window, which SlideShowWindows lists until its View.Exit.</summary>
        public SlideShowSettings SlideShowSettings => new SlideShowSettings(_application);
    }

    public class SlideShowSettings
    {
        private readonly Application _application;
        internal SlideShowSettings(Application application) { _application = application; }
        /// <summary>
        /// Run only lists a window in SlideShowWindows and shows no slides, unlike PowerPoint,
        /// which starts the slide show.
        /// </summary>
        public SlideShowWindow Run()
        {
            var window = new SlideShowWindow(_application.SlideShowWindows);
            _application.SlideShowWindows.Items.Add(window);
            return window;
        }
    }

    public class Slides : IEnumerable
    {
        private readonly Presentation _presentation;
        private readonly List<Slide> _items = new List<Slide>();

        internal Slides(Presentation presentation) { _presentation = presentation; }

        public int Count => _items.Count;
        public Slide this[object Index] => SectionFile.Find(_items, Index, s => s.Name);
        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        internal Slide Add(string name)
        {
            var slide = new Slide(_presentation, name);
            _items.Add(slide);
            return slide;
        }
    }

    public class Slide
    {
        internal Slide(Presentation presentation, string name) { Parent = presentation; Name = name; Shapes = new Shapes(this); }
        public Presentation Parent { get; }
        public string Name { get; set; }
        public Shapes Shapes { get; }
    }

    public class Shapes : IEnumerable
    {
        private readonly Slide _slide;
        private readonly List<Shape> _items = new List<Shape>();

        internal Shapes(Slide slide) { _slide = slide; }

        public int Count => _items.Count;
        public Shape this[object Index] => SectionFile.Find(_items, Index, s => s.Name);
        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        internal void AddText(string text)
        {
            var shape = new Shape(_slide, $"TextBox {_items.Count + 1}");
            shape.TextFrame.TextRange.SetText(text);
            _items.Add(shape);
        }
    }

    public class Shape
    {
        internal Shape(Slide slide, string name) { Name = name; TextFrame = new TextFrame(slide); }
        public string Name { get; set; }
        public MsoTriState HasTextFrame => MsoTriState.msoTrue;
        public TextFrame TextFrame { get; }
    }

    public class TextFrame
    {
        internal TextFrame(Slide slide) { TextRange = new TextRange(slide); }
        public TextRange TextRange { get; }
    }

    public class TextRange
    {
        private readonly Slide _slide;
        private string _text = "";
        internal TextRange(Slide slide) { _slide = slide; }
        internal void SetText(string text) => _text = text;

        public string Text
        {
            get => _text;
            set { _text = value ?? ""; _slide.Parent.Saved = MsoTriState.msoFalse; }
        }
    }
}
