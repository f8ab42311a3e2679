// Stand-in for the CAD host program: starts the host API stand-in (which registers itself as the
// running application), opens the part file named on the command line, loads the add-ins whose
// .addin manifests lie beside it through their start classes, and shows a plain main window.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using Inventor;

namespace InventorHost
{
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            var app = new Inventor.Application();
            if (args.Length > 0) app.Documents.Open(args[0]);
            var addIns = LoadAddIns(app, AppDomain.CurrentDomain.BaseDirectory);
            System.Windows.Forms.Application.Run(new HostWindow(app));
            addIns.ForEach(a => a.Deactivate());
        }

        /// <summary>Creates and activates the start class named by each manifest's ClassId in its Assembly.</summary>
        public static List<ApplicationAddInServer> LoadAddIns(Inventor.Application app, string folder)
        {
            var servers = new List<ApplicationAddInServer>();
            foreach (var manifest in Directory.GetFiles(folder, "*.addin"))
            {
                // Only ClassId and Assembly are read from each manifest, so every add-in found
                // beside the program is activated at start-up, whatever other load settings its
                // manifest holds.
                var x = XDocument.Load(manifest).Root;
                var classId = Guid.Parse(x.Element("ClassId").Value);
                var assembly = Assembly.LoadFrom(Path.Combine(folder, x.Element("Assembly").Value));
                var server = (ApplicationAddInServer)Activator.CreateInstance(assembly.GetTypes().First(t => t.GUID == classId));
                // FirstTime is always true here, whereas Inventor passes true only the first time
                // an add-in is loaded.
                server.Activate(new ApplicationAddInSite(app), true);
                servers.Add(server);
            }
            return servers;
        }
    }

    /// <summary>Ribbon buttons, the active document's faces and edges with their labels, and the open documents with their features.</summary>
    public class HostWindow : Form
    {
        readonly Inventor.Application app;
        readonly FlowLayoutPanel ribbon = new FlowLayoutPanel { Dock = DockStyle.Top, Height = 40 };
        readonly ListBox entities = new ListBox { Dock = DockStyle.Left, Width = 380, SelectionMode = SelectionMode.MultiExtended };
        readonly TreeView documents = new TreeView { Dock = DockStyle.Fill };
        Document shown;
        bool updating;

        public HostWindow(Inventor.Application app)
        {
            this.app = app;
            Text = "CAD host (stand-in)";
            Size = new System.Drawing.Size(1000, 650);
            Controls.Add(documents); Controls.Add(entities); Controls.Add(ribbon);
            foreach (Ribbon r in app.UserInterfaceManager.Ribbons)
                foreach (RibbonTab t in r.RibbonTabs)
                    foreach (RibbonPanel p in t.RibbonPanels)
                        foreach (CommandControl c in p.CommandControls)
                        {
                            var def = c.ControlDefinition;
                            var b = new Button { Text = def.DisplayName, AutoSize = true };
                            b.Click += (s, e) => def.Execute();
                            ribbon.Controls.Add(b);
                        }
            entities.SelectedIndexChanged += (s, e) => SelectFromList();
            documents.NodeMouseDoubleClick += (s, e) => (e.Node.Tag as Document)?.Activate();
            app.ActiveView.Updated += RefreshAll;
            app.Documents.Changed += RefreshAll;
            app.ProgressBarCreated += ShowProgress;
            RefreshAll();
        }

        void SelectFromList()
        {
            if (updating || shown == null) return;
            updating = true;
            shown.SelectSet.Clear();
            foreach (Entry x in entities.SelectedItems) shown.SelectSet.Select(x.Entity);
            updating = false;
        }

        void RefreshAll()
        {
            if (updating) return;
            updating = true;
            if (shown != app.ActiveDocument)
            {
                if (shown != null) shown.SelectSet.Changed -= RefreshAll;
                shown = app.ActiveDocument;
                if (shown != null) shown.SelectSet.Changed += RefreshAll;
            }
            entities.BeginUpdate();
            entities.Items.Clear();
            if (shown?.DocumentType == DocumentTypeEnum.kPartDocumentObject)
            {
                var labels = shown.ComponentDefinition.ClientGraphicsCollection.Cast<ClientGraphics>().SelectMany(g => g.Cast<GraphicsNode>()).SelectMany(n => n.Cast<TextGraphics>()).ToList();
                var body = shown.ComponentDefinition.SurfaceBodies[1];
                var all = body.Faces.Cast<Face>().Select((f, i) => new Entry(f, "Face " + (i + 1), f.PointOnFace))
                    .Concat(body.Edges.Cast<Edge>().Select((e, i) => new Entry(e, "Edge " + (i + 1), e.PointOnEdge)));
                foreach (var x in all)
                {
                    x.Label = string.Join(" ", labels.Where(l => l.Anchor != null && l.Anchor.DistanceTo(x.At) < 1e-6).Select(l => l.Text));
                    entities.Items.Add(x);
                    if (shown.SelectSet.Cast<object>().Contains(x.Entity)) entities.SetSelected(entities.Items.Count - 1, true);
                }
            }
            entities.EndUpdate();
            documents.BeginUpdate();
            documents.Nodes.Clear();
            foreach (Document d in app.Documents)
            {
                var node = documents.Nodes.Add((d == app.ActiveDocument ? "* " : "") + d.DocumentType.ToString().Substring(1).Replace("DocumentObject", "") + " " + d.FullFileName);
                node.Tag = d;
                foreach (PartFeature f in d.ComponentDefinition.Features) node.Nodes.Add(f.Name + ": " + f.Values);
                foreach (ComponentOccurrence o in d.ComponentDefinition.Occurrences)
                {
                    var part = node.Nodes.Add("Occurrence " + (node.Nodes.Count + 1));
                    foreach (PartFeature f in o.Definition.Features) part.Nodes.Add(f.Name + ": " + f.Values);
                }
                node.ExpandAll();
            }
            documents.EndUpdate();
            updating = false;
        }

        void ShowProgress(Inventor.ProgressBar bar)
        {
            var form = new Form { Text = bar.Title, Size = new System.Drawing.Size(360, 120), TopMost = true };
            var label = new Label { Dock = DockStyle.Top, Height = 40 };
            var cancel = new Button { Text = "Cancel", Dock = DockStyle.Bottom };
            cancel.Click += (s, e) => bar.Cancel();
            form.Controls.Add(label); form.Controls.Add(cancel);
            bar.Updated += () =>
            {
                label.Text = $"{bar.Message} ({bar.Step}/{bar.Steps})";
                if (bar.Closed) form.Close(); else if (!form.Visible) form.Show(this);
                System.Windows.Forms.Application.DoEvents();
            };
        }

        class Entry
        {
            public readonly object Entity; readonly string name; public readonly Point At; public string Label;
            public Entry(object entity, string name, Point at) { Entity = entity; this.name = name; At = at; }
            public override string ToString() => string.IsNullOrEmpty(Label) ? name : name + "   [" + Label + "]";
        }
    }
}
