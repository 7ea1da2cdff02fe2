using System;
using System.Collections.Generic;
using System.ComponentModel;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using CoreNodeModels;
using Dynamo.Engine;
using Dynamo.Graph.Nodes;
using Dynamo.Graph.Workspaces;
using Dynamo.Logging;
using Newtonsoft.Json;
using ProtoCore.AST.AssociativeAST;
using ProtoCore.DSASM;
using System.Linq;
using Autodesk.AutoCAD.EditorInput;

#if ADT

namespace Autodesk.AutoCAD.DynamoNodes
{
    internal class AcPointSelectionHelper<T> : LogSourceBase, IModelSelectionHelper<T>
    {
        public static AcPointSelectionHelper<T> Instance { get; } =
            new AcPointSelectionHelper<T>();

        IEnumerable<T> IModelSelectionHelper<T>.RequestSelectionOfType(string selectionMessage,
            SelectionType selectionType, SelectionObjectType objectType)
        {
            Point3d p = new Point3d();
            List<Point3d> list = new List<Point3d>();

            var o = DocumentContext.StartupDocument;
            if (o != null)
            {
                if (selectionType == SelectionType.One)
                {
                    try
                    {
                        using (new DocumentContext(o))
                        {
                            Application.MainWindow?.Focus();
                            PromptPointResult item = o.Editor.GetPoint(new PromptPointOptions("\r\n" + selectionMessage)
                            {
                                AllowNone = false
                            });
                            if (item.Status == PromptStatus.OK)
                            {
                                p = item.Value;
                                list.Add(p);
                            }
                        }
                    }
                    catch
                    {
                    }
                }
            }
            return list.Cast<T>();
        }
    }


    [IsVisibleInDynamoLibrary(false)]
    public class AcPointSelectionBase<T, TNodeType> : SelectionBase<T, T>
    {
        private AcDynamoModel dynamoModel;

        /// <summary>
        /// AutoCAD's active document on the moment when the objects were selected
        /// </summary>
        protected Autodesk.AutoCAD.ApplicationServices.Document SelectionOwner { get; private set; }

        [JsonIgnore]
        public AcDynamoModel DynamoModel
        {
            get { return dynamoModel; }
            set
            {
                if (dynamoModel != null)
                {
                    dynamoModel.DocumentEvent -= DynamoModel_DocumentEvent;
                    var oldWorkspace = dynamoModel.CurrentWorkspace as HomeWorkspaceModel;
                    if (oldWorkspace != null)
                        oldWorkspace.RunSettings.PropertyChanged -= DynamoModelRunSettings_PropertyChanged;
                }

                dynamoModel = value;

                if (dynamoModel != null)
                {
                    dynamoModel.DocumentEvent += DynamoModel_DocumentEvent;
                    var newWorkspace = dynamoModel.CurrentWorkspace as HomeWorkspaceModel;
                    if (newWorkspace != null)
                        newWorkspace.RunSettings.PropertyChanged += DynamoModelRunSettings_PropertyChanged;
                }
            }
        }


        public override bool CanSelect
        {
            get
            {
                if (dynamoModel != null)
                {
                    var doc = DocumentContext.StartupDocument;
                    if (doc == null)
                    {
                        return false;
                    }
                    else if (!doc.Equals(DocumentContext.MdiActiveDocument))
                    {
                        return false;
                    }
                    else
                    {
                        var workspace = dynamoModel.CurrentWorkspace as HomeWorkspaceModel;
                        return workspace != null ? base.CanSelect && workspace.RunSettings.RunEnabled : false;
                    }
                }

                return base.CanSelect;
            }
            set { base.CanSelect = value; }
        }

        public override string SelectionSuggestion
        {
            get
            {
                if (dynamoModel != null)
                {
                    var notAllowedMessage = "Selection is disabled";
                    var workspace = dynamoModel.CurrentWorkspace as HomeWorkspaceModel;
                    return workspace != null ? workspace.RunSettings.RunEnabled == true ? base.SelectionSuggestion : notAllowedMessage : notAllowedMessage;
                }
                else
                {
                    return base.SelectionSuggestion;
                }
            }
        }


        protected AcPointSelectionBase(SelectionType selectionType, SelectionObjectType selectionObjectType, string message, string prefix) :
        base(selectionType, selectionObjectType, message, prefix)
        {
            DrawingReactors.Instance.ObjectUpdated += Drawing_ObjectUpdated;
        }


        [JsonConstructor]
        public AcPointSelectionBase(SelectionType selectionType, SelectionObjectType selectionObjectType, string message, string prefix,
            IEnumerable<string> selectionIdentifier, IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts) : base(selectionType, selectionObjectType, message, prefix, selectionIdentifier, inPorts, outPorts)
        {
            DrawingReactors.Instance.ObjectUpdated += Drawing_ObjectUpdated;
        }

        protected override string GetOutputPortName()
        {
            return typeof(TNodeType).Name;
        }

        public override void Dispose()
        {
            base.Dispose();
            DrawingReactors.Instance.ObjectUpdated -= Drawing_ObjectUpdated;

            if (dynamoModel != null)
            {
                dynamoModel.DocumentEvent -= DynamoModel_DocumentEvent;
                var workspace = dynamoModel.CurrentWorkspace as HomeWorkspaceModel;
                if (workspace != null)
                    workspace.RunSettings.PropertyChanged -= DynamoModelRunSettings_PropertyChanged;
            }
        }

        public override void UpdateSelection(IEnumerable<T> newSelection)
        {
            base.UpdateSelection(newSelection);
            this.SelectionOwner = DocumentContext.StartupDocument;
        }

        public override IModelSelectionHelper<T> SelectionHelper
        {
            get
            {
                return AcPointSelectionHelper<T>.Instance;
            }
        }

        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {

            AssociativeNode output = null;

            var identifiers = SelectionResults.Where(x => x != null).ToList();

            // Return null if there were no objects selected
            if (identifiers == null || !identifiers.Any<T>())
            {
                output = AstFactory.BuildNullNode();
                Log.Instance.Info("Selection Results is null");
            }
            else if (identifiers.Count == 1)
            {
                var pt = identifiers.Cast<Point3d>().First();

                output = AstFactory.BuildFunctionCall(
                    new Func<double, double, double, Point>(Point.ByCoordinates),
                    new List<AssociativeNode>
                    {
                        AstFactory.BuildDoubleNode(pt.X),
                        AstFactory.BuildDoubleNode(pt.Y),
                        AstFactory.BuildDoubleNode(pt.Z),
                    });
            }
            else
            {
                // Return null if more than one point was selected
                Log.Instance.Info("Multiple points selected");
                output = AstFactory.BuildNullNode();
            }

            return new[] { AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), output) };
        }

        /// <summary>
        /// Formats the elements of type T into a string.  This string will be assigned to the Selection Text property of the base node.
        /// </summary>
        /// <param name="elements"></param>
        /// <returns></returns>
        protected override string FormatSelectionText<TT>(IEnumerable<TT> elements)
        {
            if (typeof(TT) != typeof(T))
                return "";

            var identifers = (from x in elements.Cast<Point3d>() where true select string.Join(";", new double[] { x.X, x.Y, x.Z }.Select(d => d.ToString(System.Globalization.CultureInfo.InvariantCulture))));

            return identifers.Any() ? string.Join(" ", identifers) : "";
        }

        protected override IEnumerable<T> ExtractSelectionResults(T selections)
        {
            yield return selections;
        }

        protected override string GetIdentifierFromModelObject(T modelObject)
        {
            try
            {
                if (modelObject == null)
                {
                    Log.Instance.Info("Model Object is null");
                    return null;
                }

                return FormatSelectionText(new[] { modelObject });
            }
            catch (Exception e)
            {
                Log.Instance.Exception(e);
                return null;
            }
        }

        protected override T GetModelObjectFromIdentifer(string id)
        {
            double[] point = id.Split(new string[] { ";" }, StringSplitOptions.None).Select(x => Convert.ToDouble(x, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
            var result = new List<Point3d> { new Point3d(point) };

            return result.Cast<T>().First();
        }

        void DynamoModel_DocumentEvent(AcDynamoModel.DocumentEventType eventType)
        {
            if (eventType == AcDynamoModel.DocumentEventType.BeginClose)
                this.ClearSelections();
        }

        void Drawing_ObjectUpdated(ObjectUpdateType type, DBObject obj)
        {
            if (DynamicUpdateLogic.Instance.Available)
            {
                if (type == ObjectUpdateType.Modified)
                    OnEntityModified(obj);
                else if (type == ObjectUpdateType.Erased)
                    OnEntityErased(obj);
            }
        }

        protected void OnEntityModified(DBObject obj)
        {
            if (this.SelectionResults.Any(x => x != null))
            {
                DynamicUpdateLogic.Instance.MarkNodeAsModified(this);
            }
        }

        protected void OnEntityErased(DBObject obj)
        {
            // If SelectionResults is empty or not from the current selection owner
            // there is no need to notify. 
            if (!SelectionResults.Any() ||
                !DocumentContext.StartupDocument.Equals(this.SelectionOwner)) return;

            var selection = this.SelectionResults.Where(x => x != null);
            // If all objects are still valid, do not notify because 
            // the selection has not changed.
            if (selection.Count() != this.SelectionResults.Count())
                DynamicUpdateLogic.Instance.MarkNodeAsModified(this);
        }

        private void DynamoModelRunSettings_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "RunEnabled")
            {
                RaisePropertyChanged("CanSelect");
                RaisePropertyChanged("SelectionSuggestion");
            }
        }

    }
}
#endif
