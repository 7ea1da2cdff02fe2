// Not a host API: the host program's input. One reader of typed lines, shared by the host's
// command loop, the editor's prompts, the dialogs and the palette. A modal window (a form shown
// with ShowDialog or Application.ShowModalDialog, a message box, an input box) is answered from
// the lines that follow, one line each time the window's message loop goes idle (while a line is
// awaited, the open windows go on drawing themselves):
//   Name=value        sets the named control (TextBox text, ComboBox item or text, CheckBox or
//                     RadioButton state, NumericUpDown value), searched through nested controls;
//   Grid[row,col]=v   sets a DataGridView cell, adding rows as needed;
//   click Name        clicks a button (by name or caption);
//   OK, CANCEL, YES, NO ...  closes the window with that DialogResult.
// The palette takes the same lines through the host command PALETTE, and also
//   dblclick path / rclick path / select path   on a tree node, path = key or text, levels split by '|';
//   tree              prints the tree;
//   nodeclick path    clicks a tree node with the left button;
//   cellclick Grid[row,col]   clicks a DataGridView cell's content (a button column's button);
//   print Name        prints a control's text, or a DataGridView's rows.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Forms;
using Autodesk.AutoCAD.Windows;

namespace CadHost
{
    public static class HostInput
    {
        private static readonly HashSet<Form> busy = new HashSet<Form>();
        private static readonly HashSet<Form> seen = new HashSet<Form>();
        private static bool watching;

        public static TextReader Reader { get; set; } = Console.In;

        /// <summary>Whether the last thing written to the command line ended its line.</summary>
        public static bool AtLineStart { get; set; } = true;

        /// <summary>Writes to the command line, remembering whether the line was ended.</summary>
        public static void Write(string text)
        {
            Console.Write(text);
            if (text.Length > 0)
                AtLineStart = text.EndsWith("\n");
        }

        /// <summary>Ends the command line's current line if something was left on it.</summary>
        public static void NewLine()
        {
            if (!AtLineStart)
                Write("\n");
        }

        /// <summary>The next line of input, trimmed, skipping comment lines; Nothing at the end.</summary>
        public static string ReadLine()
        {
            string line;
            while ((line = NextLine()) != null)
            {
                line = line.Trim();
                if (!line.StartsWith("#"))
                    return line;
            }
            return null;
        }

        /// <summary>One line of input; while it is awaited, the windows that are open go on drawing themselves.</summary>
        private static string NextLine()
        {
            if (Application.OpenForms.Count == 0)
                return Reader.ReadLine();
            var next = Task.Run(() => Reader.ReadLine());
            while (!next.Wait(20))
                Application.DoEvents();
            return next.Result;
        }

        /// <summary>From now on modal windows take their answers from the input.</summary>
        public static void WatchDialogs()
        {
            if (watching)
                return;
            watching = true;
            Application.Idle += OnIdle;
        }

        private static void OnIdle(object sender, EventArgs e)
        {
            Form top = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
            if (top == null || busy.Contains(top))
                return;
            if (seen.Add(top))
                Announce(top);
            busy.Add(top);
            try
            {
                string line = ReadLine();
                if (line == null)
                {
                    Console.WriteLine("(input ended: " + top.Text + " cancelled)");
                    top.DialogResult = DialogResult.Cancel;
                    return;
                }
                Console.WriteLine("> " + line);
                Apply(top, line);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Dialog input failed: " + ex.Message);
            }
            finally
            {
                busy.Remove(top);
                // Wakes the loop so that it goes idle again for the next line.
                if (!top.IsDisposed && top.IsHandleCreated)
                    top.BeginInvoke((Action)(() => { }));
            }
        }

        /// <summary>Prints what the window shows: its title and, for a message or input box, its message.</summary>
        private static void Announce(Form form)
        {
            object message = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(form);
            if (message == null && form.GetType() == typeof(Form))
                message = string.Join(" | ", All(form).OfType<Label>().Select(l => l.Text));
            NewLine();
            Console.WriteLine("[" + form.Text + "] " + (message ?? "(" + form.GetType().Name + ")"));
        }

        /// <summary>Carries out one input line on a window or on the palette.</summary>
        public static void Apply(Control root, string line)
        {
            if (root is Form form && line.All(char.IsLetter) && Enum.TryParse(line, true, out DialogResult result))
            {
                form.DialogResult = result;
                return;
            }
            int space = line.IndexOf(' ');
            string verb = space < 0 ? line : line.Substring(0, space);
            string rest = space < 0 ? "" : line.Substring(space + 1).Trim();
            switch (verb.ToLowerInvariant())
            {
                case "click":
                    Control control = Find(root, rest) ?? throw new ArgumentException("no control " + rest);
                    if (control is IButtonControl button)
                        button.PerformClick();
                    else
                        Invoke(control, "OnClick", EventArgs.Empty);
                    return;
                case "dblclick":
                case "rclick":
                case "nodeclick":
                case "select":
                    TreeView tree = All(root).OfType<TreeView>().First();
                    TreeNode node = FindNode(tree.Nodes, rest.Split('|')) ?? throw new ArgumentException("no tree node " + rest);
                    if (verb == "select")
                        tree.SelectedNode = node;
                    else if (verb == "dblclick")
                        Invoke(tree, "OnNodeMouseDoubleClick", new TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 2, 0, 0));
                    else if (verb == "nodeclick")
                        Invoke(tree, "OnNodeMouseClick", new TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0));
                    else
                        Invoke(tree, "OnNodeMouseClick", new TreeNodeMouseClickEventArgs(node, MouseButtons.Right, 1, 0, 0));
                    return;
                case "tree":
                    foreach (TreeView t in All(root).OfType<TreeView>())
                        PrintNodes(t.Nodes, "");
                    return;
                case "cellclick":
                    int open = rest.IndexOf('[');
                    var clicked = (DataGridView)(Find(root, rest.Substring(0, open)) ?? throw new ArgumentException("no grid " + rest));
                    string[] at = rest.Substring(open + 1).TrimEnd(']').Split(',');
                    Invoke(clicked, "OnCellContentClick", new DataGridViewCellEventArgs(int.Parse(at[1].Trim(), CultureInfo.InvariantCulture), int.Parse(at[0].Trim(), CultureInfo.InvariantCulture)));
                    return;
                case "print":
                    Control shown = Find(root, rest) ?? throw new ArgumentException("no control " + rest);
                    if (shown is DataGridView rows)
                        foreach (DataGridViewRow r in rows.Rows)
                            Console.WriteLine(string.Join(" | ", r.Cells.Cast<DataGridViewCell>().Select(c => Convert.ToString(c.Value, CultureInfo.InvariantCulture))));
                    else
                        Console.WriteLine(shown.Text);
                    return;
            }
            int equals = line.IndexOf('=');
            if (equals <= 0)
                throw new ArgumentException("not understood: " + line);
            Set(root, line.Substring(0, equals).Trim(), line.Substring(equals + 1));
        }

        private static void Set(Control root, string name, string value)
        {
            int bracket = name.IndexOf('[');
            if (bracket > 0)
            {
                var grid = (DataGridView)(Find(root, name.Substring(0, bracket)) ?? throw new ArgumentException("no grid " + name));
                string[] cell = name.Substring(bracket + 1).TrimEnd(']').Split(',');
                int row = int.Parse(cell[0].Trim(), CultureInfo.InvariantCulture);
                string column = cell[1].Trim();
                while (grid.Rows.Count - (grid.AllowUserToAddRows ? 1 : 0) <= row)
                    grid.Rows.Add();
                int col = int.TryParse(column, out int c) ? c : grid.Columns[column].Index;
                grid.Rows[row].Cells[col].Value = grid.Columns[col] is DataGridViewCheckBoxColumn ? (object)ParseBool(value) : value;
                return;
            }
            Control control = Find(root, name) ?? throw new ArgumentException("no control " + name);
            switch (control)
            {
                case ComboBox combo:
                    object item = combo.Items.Cast<object>().FirstOrDefault(i => combo.GetItemText(i) == value);
                    if (item != null)
                        combo.SelectedItem = item;
                    else
                        combo.Text = value;
                    break;
                case CheckBox check:
                    check.Checked = ParseBool(value);
                    break;
                case RadioButton radio:
                    radio.Checked = ParseBool(value);
                    break;
                case NumericUpDown number:
                    number.Value = decimal.Parse(value, CultureInfo.InvariantCulture);
                    break;
                default:
                    control.Text = value;
                    break;
            }
        }

        private static bool ParseBool(string value) => value == "1" || value.Equals("true", StringComparison.OrdinalIgnoreCase) || value.Equals("yes", StringComparison.OrdinalIgnoreCase);

        private static IEnumerable<Control> All(Control root)
        {
            foreach (Control child in root.Controls)
            {
                yield return child;
                foreach (Control inner in All(child))
                    yield return inner;
            }
        }

        /// <summary>A control by its name, else by its caption, else by its kind (an input box's nameless text box).</summary>
        private static Control Find(Control root, string name)
        {
            var all = All(root).ToList();
            return all.FirstOrDefault(c => c.Name == name) ?? all.FirstOrDefault(c => c.Text == name && c is ButtonBase) ?? all.FirstOrDefault(c => c.GetType().Name == name);
        }

        private static TreeNode FindNode(TreeNodeCollection nodes, string[] path)
        {
            foreach (TreeNode node in nodes)
            {
                if (node.Name == path[0].Trim() || node.Text == path[0].Trim())
                {
                    if (path.Length == 1)
                        return node;
                    TreeNode inner = FindNode(node.Nodes, path.Skip(1).ToArray());
                    if (inner != null)
                        return inner;
                }
                TreeNode deeper = FindNode(node.Nodes, path);
                if (deeper != null)
                    return deeper;
            }
            return null;
        }

        private static void PrintNodes(TreeNodeCollection nodes, string indent)
        {
            foreach (TreeNode node in nodes)
            {
                Console.WriteLine(indent + node.Text + (string.IsNullOrEmpty(node.ImageKey) ? "" : " [" + node.ImageKey + "]"));
                PrintNodes(node.Nodes, indent + "  ");
            }
        }

        private static void Invoke(Control control, string method, EventArgs args)
        {
            control.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance, null, new[] { args.GetType() }, null).Invoke(control, new object[] { args });
        }

        /// <summary>The host command PALETTE: one palette line, carried out on the palette set shown last.</summary>
        public static void PaletteCommand(string line)
        {
            Form window = PaletteSet.Windows.LastOrDefault(w => w.Visible);
            if (window == null)
            {
                Console.WriteLine("No palette is shown.");
                return;
            }
            WatchDialogs();
            try
            {
                Apply(window, line);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Palette input failed: " + (ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException.Message : ex.Message));
            }
            Application.DoEvents();
        }
    }
}
