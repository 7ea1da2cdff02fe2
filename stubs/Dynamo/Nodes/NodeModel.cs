// Stand-in for Dynamo's UI-node model (Dynamo.Graph.Nodes, CoreNodeModels, Dynamo.Utilities,
// Dynamo.Logging, Dynamo.Graph.Workspaces, Dynamo.Models): a node with its ports and the output
// AST it builds, the drop-down node with its items and selected index, and the selection node
// that asks its selection helper for objects and keeps their identifiers. Written from the UI
// nodes that call it; the host program's graphs make these nodes, pick and evaluate their output.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using CoreNodeModels;
using ProtoCore.AST.AssociativeAST;

namespace Dynamo.Graph.Nodes
{
    [AttributeUsage(AttributeTargets.Class)] public sealed class NodeNameAttribute : Attribute { public NodeNameAttribute(string name) { Name = name; } public string Name { get; } }
    [AttributeUsage(AttributeTargets.Class)] public sealed class NodeCategoryAttribute : Attribute { public NodeCategoryAttribute(string category) { Category = category; } public string Category { get; } }
    [AttributeUsage(AttributeTargets.Class)] public sealed class NodeDescriptionAttribute : Attribute { public NodeDescriptionAttribute(string description) { Description = description; } public string Description { get; } }
    [AttributeUsage(AttributeTargets.Class)] public sealed class IsDesignScriptCompatibleAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Class)] public sealed class InPortNamesAttribute : Attribute { public InPortNamesAttribute(params string[] names) { Names = names; } public string[] Names { get; } }
    [AttributeUsage(AttributeTargets.Class)] public sealed class OutPortNamesAttribute : Attribute { public OutPortNamesAttribute(params string[] names) { Names = names; } public string[] Names { get; } }
    [AttributeUsage(AttributeTargets.Class)] public sealed class OutPortTypesAttribute : Attribute { public OutPortTypesAttribute(params string[] types) { Types = types; } public string[] Types { get; } }
    [AttributeUsage(AttributeTargets.Class)] public sealed class OutPortDescriptionsAttribute : Attribute { public OutPortDescriptionsAttribute(params string[] descriptions) { Descriptions = descriptions; } public string[] Descriptions { get; } }

    public class PortModel
    {
        public PortModel(string name) { Name = name; }
        public string Name { get; }
        public override string ToString() => "Port(" + Name + ")";
    }

    /// <summary>A node of the graph: its ports and the AST that assigns its outputs.</summary>
    public abstract class NodeModel : INotifyPropertyChanged, IDisposable
    {
        protected NodeModel() { }

        protected NodeModel(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
        {
            foreach (PortModel p in inPorts ?? Enumerable.Empty<PortModel>()) InPorts.Add(p);
            foreach (PortModel p in outPorts ?? Enumerable.Empty<PortModel>()) OutPorts.Add(p);
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public Guid GUID { get; } = Guid.NewGuid();
        public ObservableCollection<PortModel> InPorts { get; } = new ObservableCollection<PortModel>();
        public ObservableCollection<PortModel> OutPorts { get; } = new ObservableCollection<PortModel>();

        /// <summary>Ports the node has not added itself come from its port-name attributes.</summary>
        public void RegisterAllPorts()
        {
            if (InPorts.Count == 0)
                foreach (string name in GetType().GetCustomAttribute<InPortNamesAttribute>()?.Names ?? new string[0]) InPorts.Add(new PortModel(name));
            if (OutPorts.Count == 0)
                foreach (string name in GetType().GetCustomAttribute<OutPortNamesAttribute>()?.Names ?? new string[0]) OutPorts.Add(new PortModel(name));
        }

        /// <summary>The variable the AST assigns the output of that index to.</summary>
        public IdentifierNode GetAstIdentifierForOutputIndex(int outputIndex) => new IdentifierNode("var_" + GUID.ToString("N") + "_" + outputIndex);

        public virtual IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes) => new[] { AstFactory.BuildNullNode() };

        public void RaisePropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        public virtual void Dispose() { }
    }
}

namespace Dynamo.Utilities
{
    public static class CollectionExtensions
    {
        public static ObservableCollection<T> ToObservableCollection<T>(this IEnumerable<T> items) => new ObservableCollection<T>(items);

        public static void AddRange<T>(this ObservableCollection<T> collection, IEnumerable<T> items)
        {
            foreach (T item in items) collection.Add(item);
        }
    }
}

namespace Dynamo.Logging
{
    /// <summary>
    /// Empty in this stub: there is nothing to log through. Dynamo's LogSourceBase provides the
    /// logging methods and the MessageLogged event that nodes derived from it use.
    /// </summary>
    public class LogSourceBase { }
}

namespace Dynamo.Models
{
    public class DynamoModel
    {
        public Graph.Workspaces.WorkspaceModel CurrentWorkspace { get; set; }
    }
}

namespace Dynamo.Graph.Workspaces
{
    public class WorkspaceModel { }

    public class HomeWorkspaceModel : WorkspaceModel
    {
        public RunSettings RunSettings { get; } = new RunSettings();
    }

    public class RunSettings : INotifyPropertyChanged
    {
        private bool runEnabled = true;
        public event PropertyChangedEventHandler PropertyChanged;
        public bool RunEnabled
        {
            get => runEnabled;
            set { runEnabled = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(RunEnabled))); }
        }
    }
}

namespace Dynamo.Engine { internal static class NamespaceMarker { } }

namespace CoreNodeModels
{
    public class DynamoDropDownItem
    {
        public DynamoDropDownItem(string name, object item) { Name = name; Item = item; }
        public string Name { get; }
        public object Item { get; }
        public override string ToString() => Name;
    }

    /// <summary>
    /// A drop-down node: its items (a name shown, a value given on), and the index of the one
    /// picked; an index past the last item becomes -1. Populating keeps the name picked before
    /// when the node asks to restore it (-1 when no item has it).
    /// </summary>
    public abstract class DSDropDownBase : Dynamo.Graph.Nodes.NodeModel
    {
        public enum SelectionState { Done, Restore }

        private int selectedIndex = -1;

        protected DSDropDownBase(string outputName)
        {
            OutPorts.Add(new Dynamo.Graph.Nodes.PortModel(outputName));
            RegisterAllPorts();
            PopulateItems();
        }

        protected DSDropDownBase(string outputName, IEnumerable<Dynamo.Graph.Nodes.PortModel> inPorts, IEnumerable<Dynamo.Graph.Nodes.PortModel> outPorts)
            : base(inPorts, outPorts)
        {
            PopulateItems();
        }

        public ObservableCollection<DynamoDropDownItem> Items { get; set; } = new ObservableCollection<DynamoDropDownItem>();

        public int SelectedIndex
        {
            get => selectedIndex;
            set { selectedIndex = value > Items.Count - 1 ? -1 : value; RaisePropertyChanged(nameof(SelectedIndex)); }
        }

        public void PopulateItems()
        {
            string current = SelectedIndex >= 0 ? Items[SelectedIndex].Name : "";
            if (PopulateItemsCore(current) == SelectionState.Restore)
                SelectedIndex = Items.ToList().FindIndex(i => i.Name == current);
        }

        protected abstract SelectionState PopulateItemsCore(string currentSelection);
    }

    public enum SelectionType { One, Many }

    public enum SelectionObjectType { None, Element, Face, Edge, PointOnFace, Entire }

    public interface IModelSelectionHelper<T>
    {
        IEnumerable<T> RequestSelectionOfType(string selectionMessage, SelectionType selectionType, SelectionObjectType objectType);
    }

    /// <summary>
    /// A node that outputs what the user selected: Select asks the selection helper, the results
    /// (and the identifiers that a saved graph keeps) are updated from what it gives.
    /// </summary>
    public abstract class SelectionBase<TSelection, TResult> : Dynamo.Graph.Nodes.NodeModel
    {
        private readonly SelectionType selectionType;
        private readonly SelectionObjectType selectionObjectType;
        private readonly string message;
        private bool canSelect = true;

        protected SelectionBase(SelectionType selectionType, SelectionObjectType selectionObjectType, string message, string prefix)
        {
            this.selectionType = selectionType;
            this.selectionObjectType = selectionObjectType;
            this.message = message;
            Prefix = prefix;
            OutPorts.Add(new Dynamo.Graph.Nodes.PortModel(GetOutputPortName()));
            RegisterAllPorts();
        }

        protected SelectionBase(SelectionType selectionType, SelectionObjectType selectionObjectType, string message, string prefix,
            IEnumerable<string> selectionIdentifier, IEnumerable<Dynamo.Graph.Nodes.PortModel> inPorts, IEnumerable<Dynamo.Graph.Nodes.PortModel> outPorts)
            : base(inPorts, outPorts)
        {
            this.selectionType = selectionType;
            this.selectionObjectType = selectionObjectType;
            this.message = message;
            Prefix = prefix;
            SelectionIdentifier = (selectionIdentifier ?? Enumerable.Empty<string>()).ToList();
            SelectionResults = SelectionIdentifier.Select(GetModelObjectFromIdentifer).ToList();
        }

        public string Prefix { get; }
        public string Text { get; private set; } = "";
        public IEnumerable<string> SelectionIdentifier { get; private set; } = new List<string>();
        public IEnumerable<TResult> SelectionResults { get; private set; } = new List<TResult>();

        public virtual bool CanSelect { get => canSelect; set { canSelect = value; RaisePropertyChanged(nameof(CanSelect)); } }
        public virtual string SelectionSuggestion => message;
        public abstract IModelSelectionHelper<TSelection> SelectionHelper { get; }

        /// <summary>Asks the selection helper for the objects and keeps what it gives.</summary>
        public void Select() => UpdateSelection(SelectionHelper.RequestSelectionOfType(message, selectionType, selectionObjectType).SelectMany(ExtractSelectionResults).ToList());

        public virtual void UpdateSelection(IEnumerable<TResult> newSelection)
        {
            SelectionResults = newSelection.ToList();
            SelectionIdentifier = SelectionResults.Select(GetIdentifierFromModelObject).ToList();
            Text = FormatSelectionText(SelectionResults);
        }

        public void ClearSelections() => UpdateSelection(new List<TResult>());

        protected abstract string GetOutputPortName();
        protected abstract IEnumerable<TResult> ExtractSelectionResults(TSelection selections);
        protected abstract string GetIdentifierFromModelObject(TResult modelObject);
        protected abstract TResult GetModelObjectFromIdentifer(string id);
        protected abstract string FormatSelectionText<T>(IEnumerable<T> elements);
    }
}
