// Stand-in for Dynamo's node views (Dynamo.Controls, Dynamo.Wpf, Dynamo.ViewModels,
// CoreNodeModelsWpf.Nodes): a node's view and the customization that hands it its model. The
// views are not shown here; they only hold what a customization reads.
using CoreNodeModels;
using Dynamo.Graph.Nodes;

namespace Dynamo.ViewModels
{
    public class DynamoViewModel { public Models.DynamoModel Model { get; set; } }
    public class NodeViewModel { public DynamoViewModel DynamoViewModel { get; set; } }
}

namespace Dynamo.Controls
{
    public class NodeView { public ViewModels.NodeViewModel ViewModel { get; set; } }
}

namespace Dynamo.Wpf
{
    public interface INodeViewCustomization<in T> where T : NodeModel
    {
        void CustomizeView(T model, Controls.NodeView nodeView);
    }
}

namespace CoreNodeModelsWpf.Nodes
{
    public class SelectionBaseNodeViewCustomization<TSelection, TResult> : Dynamo.Wpf.INodeViewCustomization<SelectionBase<TSelection, TResult>>
    {
        public SelectionBase<TSelection, TResult> Model { get; private set; }
        public void CustomizeView(SelectionBase<TSelection, TResult> model, Dynamo.Controls.NodeView nodeView) => Model = model;
    }
}
