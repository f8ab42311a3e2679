// Stand-in for the CAD host's application, documents and user interface (namespace Inventor).
// Plain data; the host program (stubs/InventorHost) shows it. Not the real host.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Inventor
{
    public enum DocumentTypeEnum { kPartDocumentObject = 12290, kAssemblyDocumentObject = 12291 }
    public enum CommandTypesEnum { kShapeEditCmdType = 1 }

    public class Application
    {
        public const string SheetMetalSubType = "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}";
        public Documents Documents { get; }
        public Document ActiveDocument { get; internal set; }
        public MeasureTools MeasureTools { get; } = new MeasureTools();
        public TransientGeometry TransientGeometry { get; } = new TransientGeometry();
        public TransientObjects TransientObjects { get; } = new TransientObjects();
        public TransientBRep TransientBRep { get; } = new TransientBRep();
        public View ActiveView { get; } = new View();
        public CommandManager CommandManager { get; } = new CommandManager();
        public UserInterfaceManager UserInterfaceManager { get; } = new UserInterfaceManager();
        public ApplicationAddIns ApplicationAddIns { get; } = new ApplicationAddIns();
        public DesignProjectManager DesignProjectManager { get; } = new DesignProjectManager();
        /// <summary>Raised with each progress bar the application creates.</summary>
        public event Action<ProgressBar> ProgressBarCreated;

        [DllImport("ole32.dll", CharSet = CharSet.Unicode)]
        static extern int CLSIDFromProgIDEx(string progId, out Guid clsid);
        [DllImport("oleaut32.dll")]
        static extern int RegisterActiveObject([MarshalAs(UnmanagedType.IUnknown)] object obj, ref Guid clsid, int flags, out int token);

        /// <summary>Starts the host and registers it as the running "Inventor.Application".</summary>
        public Application()
        {
            Documents = new Documents(this);
            CLSIDFromProgIDEx("Inventor.Application", out var clsid);
            RegisterActiveObject(this, ref clsid, 0, out _);
        }

        /// <summary>
        /// Ignores displayInStatusBar, allowCancel and hwnd and draws nothing itself, whereas
        /// Inventor shows the bar in its status bar or a window.
        /// </summary>
        public ProgressBar CreateProgressBar(bool displayInStatusBar, int numberOfSteps, string title, bool allowCancel = false, int hwnd = 0)
        {
            var bar = new ProgressBar { Title = title, Steps = numberOfSteps };
            ProgressBarCreated?.Invoke(bar);
            return bar;
        }
    }

    public class ProgressBar
    {
        public string Title { get; internal set; }
        public int Steps { get; internal set; }
        public int Step { get; private set; }
        public string Message { get; set; }
        public bool Closed { get; private set; }
        public event Action OnCancel;
        public event Action Updated;
        public void UpdateProgress() { Step++; Updated?.Invoke(); }
        public void Close() { Closed = true; Updated?.Invoke(); }
        /// <summary>What the host's Cancel button does.</summary>
        public void Cancel() => OnCancel?.Invoke();
    }

    public class Documents : Coll<Document>
    {
        readonly Application app;
        internal Documents(Application a) { app = a; }
        public event Action Changed;

        public Document Add(DocumentTypeEnum type, string template = "", bool visible = true)
        {
            Document d = type == DocumentTypeEnum.kAssemblyDocumentObject ? new AssemblyDocument(app) : (Document)new PartDocument(app, template.Contains("Sheet Metal"));
            return Open(d);
        }

        /// <summary>
        /// Opens a part file: "Thickness cm", "SheetMetal", and one "Face x,y,z x,y,z ..." line per
        /// planar face (corners in cm, in order).
        /// </summary>
        public Document Open(string fullFileName, bool visible = true)
        {
            var sheetMetal = false;
            double thickness = 0.1;
            var faces = new List<IList<Point>>();
            foreach (var line in File.ReadAllLines(fullFileName).Select(l => l.Trim()).Where(l => l.Length > 0))
            {
                var w = line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                if (w[0] == "Thickness") thickness = double.Parse(w[1], CultureInfo.InvariantCulture);
                else if (w[0] == "SheetMetal") sheetMetal = true;
                else if (w[0] == "Face") faces.Add(w.Skip(1).Select(c => c.Split(',').Select(x => double.Parse(x, CultureInfo.InvariantCulture)).ToArray())
                    .Select(c => new Point(c[0], c[1], c[2])).ToList());
                else throw new FormatException("unknown line: " + line);
            }
            var d = new PartDocument(app, sheetMetal) { FullFileName = Path.GetFullPath(fullFileName) };
            d.ComponentDefinition.Parameters["Thickness"].Value = thickness;
            d.ComponentDefinition.SurfaceBodies.List[0] = SurfaceBody.FromPolygons(faces);
            return Open(d);
        }

        Document Open(Document d)
        {
            List.Add(d);
            app.ActiveDocument = d;
            Changed?.Invoke();
            return d;
        }

        internal void Close(Document d)
        {
            List.Remove(d);
            if (app.ActiveDocument == d) app.ActiveDocument = List.LastOrDefault();
            Changed?.Invoke();
        }
    }

    public class DocumentSubType { public string DocumentSubTypeID { get; internal set; } }

    public class Document
    {
        protected readonly Application App;
        internal Document(Application app, DocumentTypeEnum type, string subType)
        {
            App = app; DocumentType = type; DocumentSubType = new DocumentSubType { DocumentSubTypeID = subType };
            AttributeManager = new AttributeManager(this);
        }
        public DocumentTypeEnum DocumentType { get; }
        public DocumentSubType DocumentSubType { get; }
        /// <summary>Empty until the document is saved or opened from a file.</summary>
        public string FullFileName { get; set; } = "";
        public ComponentDefinition ComponentDefinition { get; protected set; }
        public SelectSet SelectSet { get; } = new SelectSet();
        public AttributeSets AttributeSets { get; } = new AttributeSets();
        public AttributeManager AttributeManager { get; }
        /// <summary>
        /// Always true in this stub, whereas Inventor reports false for a document that cannot be
        /// edited.
        /// </summary>
        public bool IsModifiable => true;
        /// <summary>Makes this the active document; the host redraws.</summary>
        public void Activate() { App.ActiveDocument = this; App.ActiveView.Update(); }
        public void Close(bool skipSave = false) => App.Documents.Close(this);
        /// <summary>
        /// Rebuild2, Update and Update2 recompute nothing here and report success, whereas Inventor
        /// rebuilds or updates the document.
        /// </summary>
        public bool Rebuild2(bool acceptErrors = false) => true;
        public void Update() { }
        public bool Update2(bool acceptErrors = false) => true;
    }

    public class PartDocument : Document
    {
        internal PartDocument(Application app, bool sheetMetal)
            : base(app, DocumentTypeEnum.kPartDocumentObject, sheetMetal ? Application.SheetMetalSubType : "{Part}")
        {
            ComponentDefinition = new SheetMetalComponentDefinition(app, this);
        }
        internal PartDocument(Application app, DocumentTypeEnum type, string subType) : base(app, type, subType) { }
    }

    /// <summary>
    /// The host's document objects answer to each document interface, so an assembly may be held
    /// where a part is expected; DocumentType tells them apart.
    /// </summary>
    public class AssemblyDocument : PartDocument
    {
        internal AssemblyDocument(Application app) : base(app, DocumentTypeEnum.kAssemblyDocumentObject, "{Assembly}")
        {
            ComponentDefinition = new ComponentDefinition(app, this);
        }
    }

    public class AttributeManager
    {
        readonly Document doc;
        internal AttributeManager(Document d) { doc = d; }
        /// <summary>Attributes of that set and name on the document and its faces and edges.</summary>
        public AttributesEnumerator FindAttributes(string setName = "", string attributeName = "", object value = null)
        {
            var owners = new List<AttributeSets> { doc.AttributeSets };
            foreach (SurfaceBody b in doc.ComponentDefinition.SurfaceBodies)
                owners.AddRange(b.Faces.List.Select(f => f.AttributeSets).Concat(b.Edges.List.Select(e => e.AttributeSets)));
            return new AttributesEnumerator(owners.Where(o => o.NameIsUsed(setName)).Select(o => o[setName])
                .Where(s => s.NameIsUsed(attributeName)).Select(s => s[attributeName]));
        }
    }

    public class Parameter
    {
        public string Name { get; internal set; }
        public event Action<double> Changed;
        double value;
        public double Value { get => value; set { this.value = value; Changed?.Invoke(value); } }
    }

    public class Parameters : Coll<Parameter>
    {
        public Parameter this[string name] => List.FirstOrDefault(p => p.Name == name) ?? throw new ArgumentException("no parameter " + name);
    }

    public class SelectSet : Coll<object>
    {
        public event Action Changed;
        public void Select(object entity) { if (!List.Contains(entity)) List.Add(entity); Changed?.Invoke(); }
        public void Remove(int index) { List.RemoveAt(index - 1); Changed?.Invoke(); }
        public void Clear() { List.Clear(); Changed?.Invoke(); }
    }

    public enum HorizontalTextAlignmentEnum { kAlignTextLeft = 25089, kAlignTextCenter, kAlignTextRight }
    public enum VerticalTextAlignmentEnum { kAlignTextUpper = 25600, kAlignTextMiddle, kAlignTextLower }

    public class ClientGraphicsCollection : Coll<ClientGraphics>
    {
        internal View View;
        public ClientGraphics Add(string clientId)
        {
            if (List.Any(x => x.ClientId == clientId)) throw new ArgumentException("client graphics exist: " + clientId);
            var g = new ClientGraphics { ClientId = clientId, Owner = this };
            List.Add(g);
            return g;
        }
        public ClientGraphics this[string clientId] => List.FirstOrDefault(g => g.ClientId == clientId) ?? throw new ArgumentException("no client graphics " + clientId);
    }

    public class ClientGraphics : Coll<GraphicsNode>
    {
        internal ClientGraphicsCollection Owner;
        public string ClientId { get; internal set; }
        /// <summary>
        /// The id argument is ignored, unlike Inventor, which gives the node that id.
        /// </summary>
        public GraphicsNode AddNode(int id) { var n = new GraphicsNode(); List.Add(n); return n; }
        /// <summary>Removes these graphics; the host redraws.</summary>
        public void Delete() { Owner.List.Remove(this); Owner.View.Update(); }
    }

    public class GraphicsNode : Coll<TextGraphics>
    {
        public TextGraphics AddTextGraphics() { var t = new TextGraphics(); List.Add(t); return t; }
    }

    public class TextGraphics
    {
        public string Text { get; set; }
        public Point Anchor { get; set; }
        public HorizontalTextAlignmentEnum HorizontalAlignment { get; set; }
        public VerticalTextAlignmentEnum VerticalAlignment { get; set; }
        public bool Bold { get; set; }
        public double FontSize { get; set; }
        public bool BurnThrough { get; set; }
        public int DepthPriority { get; set; }
        public System.Drawing.Color Color { get; private set; }
        public void PutTextColor(int red, int green, int blue) => Color = System.Drawing.Color.FromArgb(red, green, blue);
    }

    public class View
    {
        public event Action Updated;
        public void Update() => Updated?.Invoke();
        /// <summary>
        /// Only raises Updated; no camera moves, whereas Inventor fits the model into the view.
        /// </summary>
        public void Fit(bool transition = true) => Updated?.Invoke();
    }

    public class NameValueMap { }
    public delegate void ButtonDefinitionSink_OnExecuteEventHandler(NameValueMap Context);

    public class ControlDefinition
    {
        public string DisplayName { get; internal set; }
        public string InternalName { get; internal set; }
        public string ClientId { get; internal set; }
        public event ButtonDefinitionSink_OnExecuteEventHandler OnExecute;
        public void Execute() => OnExecute?.Invoke(new NameValueMap());
    }

    public class ButtonDefinition : ControlDefinition { }

    public class ControlDefinitions : Coll<ControlDefinition>
    {
        /// <summary>
        /// Only this one built-in definition exists here, whereas Inventor provides many built-in
        /// commands.
        /// </summary>
        internal ControlDefinitions() { List.Add(new ControlDefinition { InternalName = "AppViewCubeHomeCmd", DisplayName = "Home View" }); }
        public ControlDefinition this[string internalName] => List.FirstOrDefault(c => c.InternalName == internalName) ?? throw new ArgumentException("no control " + internalName);
        /// <summary>
        /// Classification, description, tooltip and icons are ignored, and a repeated internal name
        /// is accepted, whereas Inventor stores these and rejects a duplicate internal name.
        /// </summary>
        public ButtonDefinition AddButtonDefinition(string displayName, string internalName, CommandTypesEnum classification, object clientId = null,
            string description = "", string tooltip = "", object standardIcon = null, object largeIcon = null)
        {
            var b = new ButtonDefinition { DisplayName = displayName, InternalName = internalName, ClientId = clientId as string };
            List.Add(b);
            return b;
        }
    }

    public class CommandManager { public ControlDefinitions ControlDefinitions { get; } = new ControlDefinitions(); }

    /// <summary>Host collections found by name; the host makes a named item on first use.</summary>
    public class Named<T> : Coll<T> where T : Named, new()
    {
        /// <summary>
        /// An unknown name makes a new item here, whereas Inventor's collections fail on a name
        /// they do not hold.
        /// </summary>
        public T this[string name] => List.FirstOrDefault(x => x.Name == name) ?? Add(name);
        T Add(string name) { var x = new T { Name = name }; List.Add(x); return x; }
    }

    public class Named { public string Name { get; internal set; } }
    public class Ribbon : Named { public Named<RibbonTab> RibbonTabs { get; } = new Named<RibbonTab>(); }
    public class RibbonTab : Named { public RibbonPanels RibbonPanels { get; } = new RibbonPanels(); }

    public class RibbonPanels : Coll<RibbonPanel>
    {
        public event Action Changed;
        /// <summary>
        /// targetPanel and insertBefore are ignored and the panel is always appended, whereas
        /// Inventor places it beside the target panel.
        /// </summary>
        public RibbonPanel Add(string displayName, string internalName, string clientId, string targetPanel = "", bool insertBefore = false)
        {
            var p = new RibbonPanel { DisplayName = displayName, InternalName = internalName, ClientId = clientId, Owner = this };
            List.Add(p);
            Changed?.Invoke();
            return p;
        }
        internal void Remove(RibbonPanel p) { List.Remove(p); Changed?.Invoke(); }
    }

    public class RibbonPanel
    {
        internal RibbonPanels Owner;
        public string DisplayName { get; internal set; }
        public string InternalName { get; internal set; }
        public string ClientId { get; internal set; }
        public CommandControls CommandControls { get; } = new CommandControls();
        public void Delete() => Owner.Remove(this);
    }

    public class CommandControl { public ControlDefinition ControlDefinition { get; internal set; } }

    public class CommandControls : Coll<CommandControl>
    {
        public CommandControl AddButton(ControlDefinition definition, bool useLargeIcon = false)
        {
            var c = new CommandControl { ControlDefinition = definition };
            List.Add(c);
            return c;
        }
    }

    public class DockableWindow
    {
        public string InternalName { get; internal set; }
        public bool Visible { get; set; } = true;
    }

    public class UserInterfaceManager
    {
        public Named<Ribbon> Ribbons { get; } = new Named<Ribbon>();
        public Coll<DockableWindow> DockableWindows { get; } = new Coll<DockableWindow>(new[] { new DockableWindow { InternalName = "ilogic.treeeditor" } });
    }

    public class ApplicationAddIn
    {
        public string ClassIdString { get; internal set; }
        public bool Activated { get; private set; }
        public object Automation { get; internal set; }
        public void Activate() => Activated = true;
    }

    public class ApplicationAddIns : Coll<ApplicationAddIn>
    {
        public const string ILogicId = "{3bdd8d79-2179-4b11-8a5a-257b1c0263ac}";
        internal ApplicationAddIns() { List.Add(new ApplicationAddIn { ClassIdString = ILogicId, Automation = new ILogicAutomation() }); }
        public ApplicationAddIn ItemById(string classIdString) =>
            List.FirstOrDefault(a => string.Equals(a.ClassIdString, classIdString, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("no add-in " + classIdString);
        /// <summary>Takes an add-in out of the host, as on a machine where it is not installed.</summary>
        public void Remove(string classIdString) => List.Remove(ItemById(classIdString));
    }

    public class ILogicRule { public string Name { get; internal set; } public string Text { get; set; } }

    /// <summary>The rules add-in's automation object: keeps rules by name and records each run; it does not interpret rules.</summary>
    public class ILogicAutomation
    {
        readonly List<(Document doc, ILogicRule rule)> rules = new List<(Document, ILogicRule)>();
        public List<(string rule, string text, object[] selection)> Runs { get; } = new List<(string, string, object[])>();
        public ILogicRule GetRule(Document doc, string name) => rules.FirstOrDefault(r => r.doc == doc && r.rule.Name == name).rule;
        public void AddRule(Document doc, string name, string text) => rules.Add((doc, new ILogicRule { Name = name, Text = text }));
        public void DeleteRule(Document doc, string name) => rules.RemoveAll(r => r.doc == doc && r.rule.Name == name);
        public void RunRule(Document doc, string name)
        {
            var r = GetRule(doc, name) ?? throw new ArgumentException("no rule " + name);
            Runs.Add((name, r.Text, doc.SelectSet.List.ToArray()));
        }
        public int RuleCount(Document doc) => rules.Count(r => r.doc == doc);
    }

    /// <summary>
    /// A fixed relative path, whereas Inventor gives the templates folder set in the active
    /// project.
    /// </summary>
    public class DesignProject { public string TemplatesPath { get; } = "Templates"; }
    public class DesignProjectManager { public DesignProject ActiveDesignProject { get; } = new DesignProject(); }

    public class ApplicationAddInSite { public Application Application { get; } public ApplicationAddInSite(Application app) { Application = app; } }

    /// <summary>What an add-in's start class implements; the host calls it.</summary>
    public interface ApplicationAddInServer
    {
        void Activate(ApplicationAddInSite addInSiteObject, bool firstTime);
        void Deactivate();
    }

    public class ApplicationEvents { }
}
