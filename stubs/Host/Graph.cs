// Not a host API: the host program's stand-in of Dynamo's graph run. GRAPH <file> reads a short
// text of node calls and evaluates it line by line, by reflection, against the node libraries
// (the loaded plug-ins and the Dynamo stand-in), with the open drawing as Document.Current; each
// result is printed as Dynamo's Watch shows it. A line is
//   [name =] Type.Member(arg, ...)   a static node (a property, or an enum's value, when there are no brackets);
//                                    an instance node may take its object as the first argument
//   [name =] name.Member(arg, ...)   a node on the result of an earlier line
//   [name =] literal                 "text", 1.5, true, false, null, [a, b, ...]
//   [name =] name[i]                 an item of an earlier list
//   [name =] UiNode(item)            a Dynamo UI node made by its class name: a drop-down with the item
//                                    picked by its name or index (none: its own pick), a selection node
//                                    (no item) with what is picked at the editor's prompt; the result is
//                                    what the output AST that the node builds evaluates to
// where each argument is a literal, the name of an earlier result or an item of it; lines starting with # are
// comments. A type is named by its full name, or by its simple name where that is unique.
// Prompts that a node opens take their answers from the host's input after the GRAPH line.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;

namespace Host
{
    internal static class Graph
    {
        public static void Run(IEnumerable<Assembly> plugins, string path)
        {
            var libraries = plugins.Concat(AppDomain.CurrentDomain.GetAssemblies().Where(a => a.GetName().Name == "Dynamo")).Distinct().ToList();
            var values = new Dictionary<string, object>();
            int number = 0;
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                number++;
                if (line.Length == 0 || line.StartsWith("#"))
                    continue;
                Match m = Regex.Match(line, @"^(?:([A-Za-z_]\w*)\s*=(?!=)\s*)?(.+)$");
                string name = m.Groups[1].Success ? m.Groups[1].Value : "line " + number;
                try
                {
                    values[name] = Evaluate(libraries, values, m.Groups[2].Value.Trim());
                    Console.WriteLine(name + " = " + Watch(values[name], ""));
                }
                catch (Exception ex)
                {
                    values[name] = null;
                    Console.WriteLine(name + " = null (Warning: " + Program.Describe(ex) + ")");
                }
            }
        }

        private static object Evaluate(List<Assembly> libraries, Dictionary<string, object> values, string text)
        {
            Match node = Regex.Match(text, @"^([A-Za-z_][\w.]*)\s*\((.*)\)$");
            Type ui = node.Success ? libraries.SelectMany(Types).FirstOrDefault(t => !t.IsAbstract && (t.FullName == node.Groups[1].Value || t.Name == node.Groups[1].Value) && t.GetMethod("BuildOutputAst") != null) : null;
            if (ui != null)
                return UiNode(libraries, values, ui, node.Groups[2].Value);
            Match call = Regex.Match(text, @"^([A-Za-z_][\w.]*)\.(\w+)\s*(?:\((.*)\))?$");
            if (!call.Success || text.StartsWith("\""))
                return Literal(values, text);
            string target = call.Groups[1].Value, member = call.Groups[2].Value;
            List<object> args = call.Groups[3].Success ? Split(call.Groups[3].Value).Select(a => Literal(values, a)).ToList() : null;
            if (values.TryGetValue(target, out object instance))
                return Invoke(instance.GetType(), instance, member, args);
            Type[] types = libraries.SelectMany(Types).Where(t => t.FullName == target || t.Name == target).Distinct().ToArray();
            if (types.Length != 1)
                throw new ArgumentException(types.Length == 0 ? "no node library type " + target : target + " is ambiguous: " + string.Join(", ", types.Select(t => t.FullName)));
            return Invoke(types[0], null, member, args);
        }

        /// <summary>A UI node as Dynamo makes it, its item picked or its selection made; its output.</summary>
        private static object UiNode(List<Assembly> libraries, Dictionary<string, object> values, Type type, string item)
        {
            object node = Activator.CreateInstance(type);
            if (item.Trim().Length > 0)
            {
                object pick = Literal(values, item);
                List<object> names = ((IEnumerable)type.GetProperty("Items").GetValue(node)).Cast<object>().Select(i => i.GetType().GetProperty("Name").GetValue(i)).ToList();
                type.GetProperty("SelectedIndex").SetValue(node, pick is string name ? names.IndexOf(name) : System.Convert.ToInt32(pick));
            }
            else
                type.GetMethod("Select", Type.EmptyTypes)?.Invoke(node, null);
            MethodInfo build = type.GetMethod("BuildOutputAst");
            return Ast(libraries, ((IEnumerable)build.Invoke(node, new[] { Activator.CreateInstance(build.GetParameters()[0].ParameterType) })).Cast<object>().First());
        }

        /// <summary>The value of an output AST: a literal, null, a list, a node library's call by its full name, an assignment's right side.</summary>
        private static object Ast(List<Assembly> libraries, object node)
        {
            Type t = node.GetType();
            IEnumerable<object> Items(string property) => ((IEnumerable)t.GetProperty(property).GetValue(node)).Cast<object>();
            switch (t.Name)
            {
                case "BinaryExpressionNode": return Ast(libraries, t.GetProperty("RightNode").GetValue(node));
                case "ExprListNode": return Items("Exprs").Select(e => Ast(libraries, e)).ToList();
                case "FunctionCallNode":
                    string name = t.GetProperty("Function").GetValue(node).ToString();
                    Type type = libraries.SelectMany(Types).First(c => c.FullName == name.Substring(0, name.LastIndexOf('.')));
                    return Invoke(type, null, name.Substring(name.LastIndexOf('.') + 1), Items("FormalArguments").Select(a => Ast(libraries, a)).ToList());
                default: return t.GetProperty("Value")?.GetValue(node);
            }
        }

        private static IEnumerable<Type> Types(Assembly a)
        {
            try { return a.GetExportedTypes(); }
            catch (ReflectionTypeLoadException ex) { return ex.Types.Where(t => t != null && t.IsPublic); }
        }

        /// <summary>Calls the member that takes the arguments: static, or on the instance (given, or as the first argument).</summary>
        private static object Invoke(Type type, object instance, string member, List<object> args)
        {
            if (args == null)
            {
                if (type.IsEnum)
                    return Enum.Parse(type, member);
                PropertyInfo property = type.GetProperty(member, BindingFlags.Public | BindingFlags.Static | BindingFlags.Instance)
                    ?? throw new ArgumentException(type.Name + " has no property " + member);
                return property.GetValue(instance);
            }
            foreach (MethodInfo method in type.GetMethods(BindingFlags.Public | BindingFlags.Static | BindingFlags.Instance).Where(mi => mi.Name == member))
            {
                object target = instance;
                List<object> given = args;
                if (!method.IsStatic && target == null)
                {
                    if (args.Count == 0 || !type.IsInstanceOfType(args[0]))
                        continue;
                    target = args[0];
                    given = args.Skip(1).ToList();
                }
                else if (method.IsStatic != (target == null))
                    continue;
                object[] converted = Bind(method.GetParameters(), given);
                if (converted != null)
                {
                    try { return method.Invoke(target, converted); }
                    catch (TargetInvocationException ex) { throw ex.InnerException; }
                }
            }
            throw new ArgumentException("no " + type.Name + "." + member + " takes " + args.Count + " such arguments");
        }

        /// <summary>The arguments converted to the parameters, defaults filling the rest; null when they do not fit.</summary>
        private static object[] Bind(ParameterInfo[] parameters, List<object> args)
        {
            if (args.Count > parameters.Length)
                return null;
            var result = new object[parameters.Length];
            for (int i = 0; i < parameters.Length; i++)
            {
                object value;
                if (i < args.Count)
                    value = args[i];
                else if (parameters[i].HasDefaultValue)
                    value = parameters[i].DefaultValue;
                else if (parameters[i].GetCustomAttributes().FirstOrDefault(a => a.GetType().Name == "DefaultArgumentAttribute") is Attribute d)
                    value = Literal(new Dictionary<string, object>(), (string)d.GetType().GetProperty("Argument").GetValue(d));
                else
                    return null;
                if (!Convert(value, parameters[i].ParameterType, out result[i]))
                    return null;
            }
            return result;
        }

        private static bool Convert(object value, Type type, out object converted)
        {
            converted = value;
            if (value == null)
                return !type.IsValueType;
            if (type.IsInstanceOfType(value))
                return true;
            if (value is IConvertible && (type.IsPrimitive || type == typeof(decimal)) && !(value is string))
            {
                converted = System.Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
                return true;
            }
            if (value is IList list && type != typeof(string))
            {
                Type element = type.IsArray ? type.GetElementType() : type.IsGenericType ? type.GetGenericArguments()[0] : null;
                if (element == null)
                    return false;
                IList typed = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(element));
                foreach (object item in list)
                {
                    if (!Convert(item, element, out object c))
                        return false;
                    typed.Add(c);
                }
                if (type.IsArray)
                {
                    Array array = Array.CreateInstance(element, typed.Count);
                    typed.CopyTo(array, 0);
                    converted = array;
                }
                else
                    converted = typed;
                return type.IsInstanceOfType(converted);
            }
            return false;
        }

        private static object Literal(Dictionary<string, object> values, string text)
        {
            text = text.Trim();
            if (text.StartsWith("\"") && text.EndsWith("\"") && text.Length >= 2)
                return text.Substring(1, text.Length - 2).Replace("\\\"", "\"");
            if (text.StartsWith("[") && text.EndsWith("]"))
                return Split(text.Substring(1, text.Length - 2)).Select(t => Literal(values, t)).ToList();
            if (text == "null")
                return null;
            if (text == "true" || text == "false")
                return text == "true";
            if (long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out long l))
                return l;
            if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double d))
                return d;
            if (values.TryGetValue(text, out object v))
                return v;
            Match item = Regex.Match(text, @"^(\w+)\[(\d+)\]$");
            if (item.Success && values.TryGetValue(item.Groups[1].Value, out object items) && items is IList list)
                return list[int.Parse(item.Groups[2].Value)];
            throw new ArgumentException("unknown name " + text);
        }

        /// <summary>Splits at the commas that are outside quotes and brackets.</summary>
        private static List<string> Split(string text)
        {
            var parts = new List<string>();
            int depth = 0, start = 0;
            bool quoted = false;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (c == '"' && (i == 0 || text[i - 1] != '\\')) quoted = !quoted;
                else if (!quoted && (c == '[' || c == '(')) depth++;
                else if (!quoted && (c == ']' || c == ')')) depth--;
                else if (!quoted && depth == 0 && c == ',')
                {
                    parts.Add(text.Substring(start, i - start));
                    start = i + 1;
                }
            }
            if (text.Trim().Length > 0)
                parts.Add(text.Substring(start));
            return parts.Select(p => p.Trim()).ToList();
        }

        /// <summary>A value as Dynamo's Watch shows it: lists and dictionaries item by item, one a line.</summary>
        private static string Watch(object value, string indent)
        {
            switch (value)
            {
                case null: return "null";
                case string s: return s;
                case bool b: return b ? "true" : "false";
                case IFormattable f: return f.ToString(null, CultureInfo.InvariantCulture);
                case IDictionary dictionary:
                    return "Dictionary" + string.Concat(dictionary.Keys.Cast<object>().Select(k => "\n" + indent + "  " + k + " : " + Watch(dictionary[k], indent + "  ")));
                case IEnumerable list:
                    return "List" + string.Concat(list.Cast<object>().Select((item, i) => "\n" + indent + "  [" + i + "] " + Watch(item, indent + "  ")));
                default: return value.ToString();
            }
        }
    }
}
