// Stand-in for Autodesk.AutoCAD.ApplicationServices (and its Core.Application): the open
// documents, modal dialogs shown as real windows answered from the host's input, system
// variables, and the application object that answers LocaleId.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using CadHost;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class Application
    {
        private static readonly Dictionary<string, object> variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();

        /// <summary>The host's main window: none, the host program runs in a console.</summary>
        public static Windows.Window MainWindow => null;

        /// <summary>The application's automation object; its locale is the host's user interface culture.</summary>
        public static object AcadApplication { get; } = new AutomationApplication();

        public static DialogResult ShowModalDialog(Form formToShow) => ShowModalDialog(null, formToShow, true);
        public static DialogResult ShowModalDialog(IWin32Window owner, Form formToShow) => ShowModalDialog(owner, formToShow, true);

        public static DialogResult ShowModalDialog(IWin32Window owner, Form formToShow, bool persist)
        {
            HostInput.WatchDialogs();
            return formToShow.ShowDialog(owner);
        }

        /// <summary>SCREENSIZE is the primary screen's size; other variables hold what was set.</summary>
        public static object GetSystemVariable(string name)
        {
            if (string.Equals(name, "SCREENSIZE", StringComparison.OrdinalIgnoreCase))
                return new Point2d(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
            return variables.TryGetValue(name, out object value) ? value : throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "eInvalidInput: " + name);
        }

        public static void SetSystemVariable(string name, object value) => variables[name] = value;
    }

    public partial class DocumentCollection : IEnumerable<Document>
    {
        private readonly List<Document> documents = new List<Document>();

        public Document MdiActiveDocument { get; set; }
        public int Count => documents.Count;

        /// <summary>Opens a database as the active document (the host program does this for its drawing).</summary>
        public Document Add(Database database, string name)
        {
            var document = new Document(database, name);
            documents.Add(document);
            MdiActiveDocument = document;
            return document;
        }

        public IEnumerator<Document> GetEnumerator() => documents.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Document
    {
        internal Document(Database database, string name)
        {
            Database = database;
            Name = name;
            Editor = new Editor(this);
        }

        public Database Database { get; }
        public Editor Editor { get; }
        public string Name { get; }

        public DocumentLock LockDocument() => new DocumentLock();
    }

    public sealed class DocumentLock : IDisposable
    {
        public void Dispose() { }
    }
}

namespace CadHost
{
    /// <summary>What Application.AcadApplication answers through late binding.</summary>
    public class AutomationApplication
    {
        public int LocaleId => CultureInfo.CurrentUICulture.LCID;
    }
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        public static DocumentCollection DocumentManager => ApplicationServices.Application.DocumentManager;
        public static DialogResult ShowModalDialog(Form formToShow) => ApplicationServices.Application.ShowModalDialog(formToShow);
        public static DialogResult ShowModalDialog(IWin32Window owner, Form formToShow) => ApplicationServices.Application.ShowModalDialog(owner, formToShow);
        public static DialogResult ShowModalDialog(IWin32Window owner, Form formToShow, bool persist) => ApplicationServices.Application.ShowModalDialog(owner, formToShow, persist);
        public static object GetSystemVariable(string name) => ApplicationServices.Application.GetSystemVariable(name);
        public static void SetSystemVariable(string name, object value) => ApplicationServices.Application.SetSystemVariable(name, value);
    }
}
