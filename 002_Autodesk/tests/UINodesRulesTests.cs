/*
 * Tests the UI drop-down and pick nodes in-process by reading the AST each node emits instead of
 * running a graph. The Output helper turns a node into its single output expression. The tests
 * cast that expression down to literal nodes, then compare it with the enum names, target options
 * or coordinates the node should carry.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil3D.DynamoNodes;
using NUnit.Framework;
using ProtoCore.AST.AssociativeAST;
using AcadApp = Autodesk.AutoCAD.ApplicationServices.Application;
using Superelevation = Autodesk.Civil.DynamoNodes.AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData;
using TargetInfo = Autodesk.Civil.DynamoNodes.CorridorExtensions.SubassemblyTargetInfo;

namespace Civil3DToolkit.UI.Tests
{
    /// <summary>The UI nodes in-process: the target option job, and the rules and error paths the jobs rest on.</summary>
    public class UINodesRulesTests
    {
        /// <summary>
        /// Builds the node's output AST with no inputs, and Single fails the test unless exactly
        /// one expression comes back.
        /// </summary>
        private static AssociativeNode Output(Dynamo.Graph.Nodes.NodeModel node) => node.BuildOutputAst(new List<AssociativeNode>()).Single();

        [Test]
        public void TargetOptions_FeedSubassemblyTargetInfo()
        {
            // A document over a fresh empty database is added before the target info is created.
            AcadApp.DocumentManager.Add(new Database(), "targets");
            var options = new TargetOptionsDropDown { SelectedIndex = 2 };
            // The output is an assignment whose right side is an integer literal, so the chosen
            // index (2 here) is read straight from it.
            long option = ((IntNode)((BinaryExpressionNode)Output(options)).RightNode).Value;
            // The target has Elevation type and two null ids, just enough for the wrapper's
            // constructor.
            var target = new Autodesk.Civil.DatabaseServices.SubassemblyTargetInfo { TargetType = SubassemblyLogicalNameType.Elevation, TargetIds = new ObjectIdCollection(new[] { ObjectId.Null, ObjectId.Null }) };
            // Nothing in the node library makes one from the host's target: made here as the library does.
            var info = (TargetInfo)Activator.CreateInstance(typeof(TargetInfo), BindingFlags.Instance | BindingFlags.NonPublic, null, new object[] { target }, null);

            // Passing the drop-down's integer through unchanged shows that the index and the
            // option name line up, and both must read Flattest.
            info.SetTargetsOption((int)option);

            Assert.AreEqual("Flattest", options.Items[2].Name);
            Assert.AreEqual("Flattest", info.TargetToOption);
        }

        [Test]
        public void SuperelevationDropDowns_EmitTheNamesTheNodesReadOnThePortTheyDeclare()
        {
            var types = new AlignmentCriticalStationTypesDropDown();
            var regions = new AlignmentAttainmentRegionTypesDropDown();

            // EquivalentTo ignores order, so the items must match the enum names as a set, with no
            // extra or missing entries.
            Assert.That(types.Items.Select(i => (string)i.Item), Is.EquivalentTo(Enum.GetNames(typeof(Superelevation.AlignmentSuperelevationType))));
            Assert.That(regions.Items.Select(i => (string)i.Item), Is.EquivalentTo(Enum.GetNames(typeof(Superelevation.SuperelevationAttainmentRegion))));
            // The single output port's name is checked as well as the items.
            Assert.AreEqual("CriticalStationType", types.OutPorts.Single().Name);
        }

        [Test]
        public void NoValidPick_EnumDropDownsAndPickPointOutputABareNull()
        {
            // Index 8 is out of range for this drop-down, and the assert below shows it is reset
            // to -1.
            var segments = new AlignmentSegmentTypesDropDown { SelectedIndex = 8 };

            Assert.AreEqual(-1, segments.SelectedIndex);
            // With no valid pick the output is a bare NullNode rather than an assignment.
            Assert.IsInstanceOf<NullNode>(Output(segments));
            // A PickPoint that has never picked anything behaves the same way.
            Assert.IsInstanceOf<NullNode>(Output(new PickPoint()));
        }

        [Test]
        public void PickPoint_SavedIdentifierReadBackOnACommaDecimalCulture()
        {
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            try
            {
                // Italian formatting writes 1.5 as "1,5", so a culture-bound save or parse would
                // split or misread the coordinates.
                Thread.CurrentThread.CurrentCulture = new CultureInfo("it-IT");
                var picked = new PickPoint();
                picked.UpdateSelection(new[] { new Point3d(1.5, 2.25, -3) });

                // The saved identifier alone rebuilds the node, and the other two arguments are
                // null.
                var reopened = new PickPoint(picked.SelectionIdentifier, null, null);

                var call = (FunctionCallNode)((BinaryExpressionNode)Output(reopened)).RightNode;
                Assert.AreEqual("Autodesk.DesignScript.Geometry.Point.ByCoordinates", call.Function.ToString());
                // The arguments must be three doubles in X, Y, Z order with their exact values.
                Assert.That(call.FormalArguments.Cast<DoubleNode>().Select(d => d.Value), Is.EqualTo(new[] { 1.5, 2.25, -3 }));
            }
            finally
            {
                // The thread's culture is restored so later tests on the same thread are not
                // affected.
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
