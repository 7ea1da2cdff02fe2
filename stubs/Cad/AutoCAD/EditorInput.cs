// Stand-in for Autodesk.AutoCAD.EditorInput: the command line. Messages go to standard output;
// prompts print their message and take the answer from the host's input (an entity by its name
// or hex handle, a point as x,y[,z], a string, a keyword); an empty answer or the end of the input
// cancels. The current view keeps what is set.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using CadHost;

namespace Autodesk.AutoCAD.EditorInput
{
    /// <summary>
    /// Command-line prompts that print to standard output and read typed answers. Entities are
    /// found by a property named Name or by handle text. GetEntity and GetKeywords ask again after
    /// an answer they cannot match.
    /// </summary>
    public enum PromptStatus { None, OK, Cancel, Error, Keyword }

    public abstract class PromptOptions
    {
        protected PromptOptions(string message) { Message = message; }
        public string Message { get; set; }
        public bool AllowNone { get; set; }
    }

    public class PromptEntityOptions : PromptOptions
    {
        internal readonly List<Type> Allowed = new List<Type>();
        internal string RejectMessage = "";
        public PromptEntityOptions(string message) : base(message) { }
        public void SetRejectMessage(string message) => RejectMessage = message;
        /// <summary>
        /// The match flag is ignored, so subclasses of an allowed type are always accepted;
        /// AutoCAD, with match true, accepts only the exact class.
        /// </summary>
        public void AddAllowedClass(Type type, bool match) => Allowed.Add(type);
    }

    public class PromptCornerOptions : PromptOptions
    {
        public PromptCornerOptions(string message) : base(message) { }
    }

    public class PromptPointOptions : PromptCornerOptions
    {
        public PromptPointOptions(string message) : base(message) { }
    }

    public class PromptStringOptions : PromptOptions
    {
        public PromptStringOptions(string message) : base(message) { }
        /// <summary>
        /// Ignored in this stub, which takes the whole line with its spaces; AutoCAD ends the
        /// answer at a space when this is false.
        /// </summary>
        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; }
    }

    public class PromptKeywordOptions : PromptOptions
    {
        internal readonly List<string> Keywords = new List<string>();
        public PromptKeywordOptions(string message) : base(message) { }
        public PromptKeywordOptions(string messageAndKeywords, string globalKeywords) : base(messageAndKeywords)
        {
            Keywords.AddRange(globalKeywords.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
        }
        public void AddKeyword(string keyword) => Keywords.Add(keyword);
    }

    public class PromptResult
    {
        internal PromptResult(PromptStatus status, string text) { Status = status; StringResult = text; }
        public PromptStatus Status { get; }
        public string StringResult { get; }
    }

    public class PromptEntityResult : PromptResult
    {
        internal PromptEntityResult(PromptStatus status, ObjectId id) : base(status, null) { ObjectId = id; }
        public ObjectId ObjectId { get; }
        /// <summary>
        /// This is never set in this stub, so it stays the default point; AutoCAD gives the point
        /// where the entity was picked.
        /// </summary>
        public Point3d PickedPoint { get; }
    }

    public class PromptPointResult : PromptResult
    {
        internal PromptPointResult(PromptStatus status, Point3d value) : base(status, null) { Value = value; }
        public Point3d Value { get; }
    }

    public class SelectionSet
    {
        private readonly ObjectId[] ids;
        internal SelectionSet(ObjectId[] ids) { this.ids = ids; }
        public int Count => ids.Length;
        public ObjectId[] GetObjectIds() => ids;
    }

    public class PromptSelectionResult : PromptResult
    {
        internal PromptSelectionResult(PromptStatus status, SelectionSet value) : base(status, null) { Value = value; }
        public SelectionSet Value { get; }
    }

    public class Editor
    {
        private readonly Document document;
        private ViewTableRecord view = new ViewTableRecord { Width = 1, Height = 1 };

        internal Editor(Document document) { this.document = document; }

        public Document Document => document;

        public void WriteMessage(string message) => HostInput.Write(message);
        public void WriteMessage(string format, params object[] args) => HostInput.Write(string.Format(format, args));
        /// <summary>
        /// Regen and UpdateScreen do nothing here, whereas AutoCAD regenerates and redraws the
        /// display.
        /// </summary>
        public void Regen() { }
        public void UpdateScreen() { }

        public ViewTableRecord GetCurrentView() => Copy(view);
        public void SetCurrentView(ViewTableRecord value) => view = Copy(value);
        private static ViewTableRecord Copy(ViewTableRecord v) => new ViewTableRecord { Target = v.Target, CenterPoint = v.CenterPoint, Width = v.Width, Height = v.Height };

        /// <summary>Prints the prompt and reads its answer; Nothing when the input has ended.</summary>
        private static string Ask(string message)
        {
            HostInput.NewLine();
            Console.Write(message.TrimStart('\n'));
            string answer = HostInput.ReadLine();
            HostInput.Write((answer ?? "*Cancel*") + "\n");
            return answer;
        }

        public PromptEntityResult GetEntity(string message) => GetEntity(new PromptEntityOptions(message));

        public PromptEntityResult GetEntity(PromptEntityOptions options)
        {
            while (true)
            {
                string answer = Ask(options.Message);
                if (string.IsNullOrEmpty(answer) || answer.Equals("CANCEL", StringComparison.OrdinalIgnoreCase))
                    return new PromptEntityResult(PromptStatus.Cancel, ObjectId.Null);
                DBObject picked = document.Database.Objects.OfType<Entity>().FirstOrDefault(o => Name(o) == answer)
                    ?? document.Database.Objects.OfType<Entity>().FirstOrDefault(o => o.Handle.ToString().Equals(answer, StringComparison.OrdinalIgnoreCase));
                if (picked == null)
                    Console.WriteLine("No object " + answer + ".");
                else if (options.Allowed.Count > 0 && !options.Allowed.Any(t => t.IsInstanceOfType(picked)))
                    Console.Write(options.RejectMessage.TrimStart('\n'));
                else
                    return new PromptEntityResult(PromptStatus.OK, picked.ObjectId);
            }
        }

        private static string Name(DBObject o) => o.GetType().GetProperty("Name")?.GetValue(o) as string;

        public PromptPointResult GetPoint(string message) => GetPoint(new PromptPointOptions(message));

        public PromptPointResult GetPoint(PromptPointOptions options)
        {
            string answer = Ask(options.Message);
            double[] xyz = (answer ?? "").Split(',').Select(s => double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out double v) ? v : double.NaN).ToArray();
            // AllowNone is not consulted, so an empty answer gives Cancel here; AutoCAD gives None
            // when AllowNone is set.
            if (xyz.Length < 2 || xyz.Any(double.IsNaN))
                return new PromptPointResult(PromptStatus.Cancel, default(Point3d));
            return new PromptPointResult(PromptStatus.OK, new Point3d(xyz[0], xyz[1], xyz.Length > 2 ? xyz[2] : 0));
        }

        /// <summary>Objects by name or handle, separated by commas.</summary>
        public PromptSelectionResult GetSelection()
        {
            string answer = Ask("Select objects: ");
            var ids = (answer ?? "").Split(',').Select(a => a.Trim()).Where(a => a.Length > 0)
                .Select(a => document.Database.Objects.OfType<Entity>().FirstOrDefault(o => Name(o) == a || o.Handle.ToString().Equals(a, StringComparison.OrdinalIgnoreCase)))
                .Where(o => o != null).Select(o => o.ObjectId).ToArray();
            return new PromptSelectionResult(ids.Length > 0 ? PromptStatus.OK : PromptStatus.Error, new SelectionSet(ids));
        }

        public PromptResult GetString(string message) => GetString(new PromptStringOptions(message));

        public PromptResult GetString(PromptStringOptions options)
        {
            string answer = Ask(options.Message);
            if (answer == null)
                return new PromptResult(PromptStatus.Cancel, null);
            return new PromptResult(PromptStatus.OK, answer.Length == 0 && options.DefaultValue != null ? options.DefaultValue : answer);
        }

        public PromptResult GetKeywords(string message, params string[] globalKeywords) => GetKeywords(new PromptKeywordOptions(message, string.Join(" ", globalKeywords)));

        public PromptResult GetKeywords(PromptKeywordOptions options)
        {
            while (true)
            {
                string answer = Ask(options.Message);
                if (answer == null || (answer.Length == 0 && !options.AllowNone))
                    return new PromptResult(PromptStatus.Cancel, null);
                if (answer.Length == 0)
                    return new PromptResult(PromptStatus.None, "");
                string keyword = options.Keywords.FirstOrDefault(k => k.StartsWith(answer, StringComparison.OrdinalIgnoreCase));
                if (keyword != null)
                    return new PromptResult(PromptStatus.OK, keyword);
                Console.WriteLine("Invalid option keyword.");
            }
        }
    }
}
