// Stand-in for Dynamo's node attributes (Autodesk.DesignScript.Runtime, DynamoServices) and the
// small value types the nodes take or give (DSCore.Color, DesignScript.Builtin.Dictionary).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.DesignScript.Runtime
{
    [AttributeUsage(AttributeTargets.All)]
    public sealed class IsVisibleInDynamoLibraryAttribute : Attribute
    {
        public IsVisibleInDynamoLibraryAttribute(bool visible) { Visible = visible; }
        public bool Visible { get; }
    }

    [AttributeUsage(AttributeTargets.All)]
    public sealed class SupressImportIntoVMAttribute : Attribute { }

    [AttributeUsage(AttributeTargets.Method | AttributeTargets.ReturnValue, AllowMultiple = true)]
    public sealed class MultiReturnAttribute : Attribute
    {
        public MultiReturnAttribute(params string[] keys) { Keys = keys; }
        public string[] Keys { get; }
    }

    [AttributeUsage(AttributeTargets.Parameter)]
    public sealed class DefaultArgumentAttribute : Attribute
    {
        public DefaultArgumentAttribute(string argument) { Argument = argument; }
        public string Argument { get; }
    }
}

namespace DynamoServices
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method)]
    public sealed class RegisterForTraceAttribute : Attribute { }
}

namespace DSCore
{
    public class Color
    {
        private Color(byte a, byte r, byte g, byte b) { Alpha = a; Red = r; Green = g; Blue = b; }
        public byte Alpha { get; }
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }
        public static Color ByARGB(int a = 255, int r = 0, int g = 0, int b = 0) => new Color((byte)a, (byte)r, (byte)g, (byte)b);
        public override string ToString() => $"Color(Red = {Red}, Green = {Green}, Blue = {Blue}, Alpha = {Alpha})";
    }
}

namespace DesignScript.Builtin
{
    public class Dictionary
    {
        private readonly Dictionary<string, object> items = new Dictionary<string, object>();
        public static Dictionary ByKeysValues(IList<string> keys, IList<object> values)
        {
            var d = new Dictionary();
            for (int i = 0; i < Math.Min(keys.Count, values.Count); i++)
                d.items[keys[i]] = values[i];
            return d;
        }
        public IEnumerable<string> Keys => items.Keys;
        public IEnumerable<object> Values => items.Values;
        public int Count => items.Count;
        public object ValueAtKey(string key) => items.TryGetValue(key, out object v) ? v : null;
        public override string ToString() => "{" + string.Join(", ", items.Select(kv => kv.Key + ": " + kv.Value)) + "}";
    }
}
