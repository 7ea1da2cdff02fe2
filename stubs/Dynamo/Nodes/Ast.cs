// Stand-in for Dynamo's associative AST (ProtoCore.AST.AssociativeAST, ProtoCore.DSASM) as the UI
// nodes build it: literals, null, lists, assignments and calls of a node library's function,
// named by the full name of its type and the function's name.
using System;
using System.Collections.Generic;

namespace ProtoCore.DSASM
{
    /// <summary>
    /// This stub's Operator has only assign, unlike ProtoCore's Operator, which also has
    /// arithmetic, comparison and logical operators.
    /// </summary>
    public enum Operator { assign }
}

namespace ProtoCore.AST.AssociativeAST
{
    public abstract class AssociativeNode { }

    public class IdentifierNode : AssociativeNode
    {
        public IdentifierNode(string name) { Name = name; }
        public string Name { get; }
        public override string ToString() => Name;
    }

    public class StringNode : AssociativeNode { public string Value { get; set; } public override string ToString() => "\"" + Value + "\""; }
    public class IntNode : AssociativeNode { public long Value { get; set; } public override string ToString() => Value.ToString(); }
    public class DoubleNode : AssociativeNode { public double Value { get; set; } public override string ToString() => Value.ToString("R", System.Globalization.CultureInfo.InvariantCulture); }
    public class NullNode : AssociativeNode { public override string ToString() => "null"; }

    public class ExprListNode : AssociativeNode
    {
        public List<AssociativeNode> Exprs { get; set; } = new List<AssociativeNode>();
        public override string ToString() => "[" + string.Join(", ", Exprs) + "]";
    }

    public class FunctionCallNode : AssociativeNode
    {
        public AssociativeNode Function { get; set; }
        public List<AssociativeNode> FormalArguments { get; set; } = new List<AssociativeNode>();
        public override string ToString() => Function + "(" + string.Join(", ", FormalArguments) + ")";
    }

    public class BinaryExpressionNode : AssociativeNode
    {
        public BinaryExpressionNode(AssociativeNode left, AssociativeNode right, DSASM.Operator optr) { LeftNode = left; RightNode = right; Optr = optr; }
        public AssociativeNode LeftNode { get; }
        public AssociativeNode RightNode { get; }
        public DSASM.Operator Optr { get; }
        public override string ToString() => LeftNode + " = " + RightNode;
    }

    public static class AstFactory
    {
        public static StringNode BuildStringNode(string str) => new StringNode { Value = str };
        public static IntNode BuildIntNode(long value) => new IntNode { Value = value };
        public static DoubleNode BuildDoubleNode(double value) => new DoubleNode { Value = value };
        public static NullNode BuildNullNode() => new NullNode();
        public static ExprListNode BuildExprList(List<AssociativeNode> nodes) => new ExprListNode { Exprs = nodes };
        public static BinaryExpressionNode BuildAssignment(AssociativeNode lhs, AssociativeNode rhs) => new BinaryExpressionNode(lhs, rhs, DSASM.Operator.assign);

        public static AssociativeNode BuildFunctionCall<T1, TReturn>(Func<T1, TReturn> func, List<AssociativeNode> arguments) => Call(func, arguments);
        public static AssociativeNode BuildFunctionCall<T1, T2, TReturn>(Func<T1, T2, TReturn> func, List<AssociativeNode> arguments) => Call(func, arguments);
        public static AssociativeNode BuildFunctionCall<T1, T2, T3, TReturn>(Func<T1, T2, T3, TReturn> func, List<AssociativeNode> arguments) => Call(func, arguments);

        /// <summary>A call of the delegate's method, named Full.Type.Name.Method.</summary>
        private static FunctionCallNode Call(Delegate func, List<AssociativeNode> arguments) =>
            new FunctionCallNode { Function = new IdentifierNode(func.Method.DeclaringType.FullName + "." + func.Method.Name), FormalArguments = arguments };
    }
}
