/*
 * Static helpers shared by the node code. They build objects through non-public constructors,
 * convert colors between DSCore and AutoCAD, search folders recursively for files, strip
 * characters from text and compare numbers within a tolerance. They also turn loosely typed node
 * inputs into an AutoCAD color or a layer name. GetColor is the single entry point for colors: it
 * checks the runtime type of its input and hands off to one private GetColorBy helper. Most of
 * those helpers log a conversion error and return null rather than throw. The class keeps no
 * mutable state, and SearchFile collects its results in the list it is given.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.DesignScript.Runtime;

namespace Autodesk.Consulting
{
    [SupressImportIntoVM]
    public static class Utilities
    {
        public const double TOLERANCE = 1e-5;

        /// <summary>
        /// Asks T's assembly to build T from its full name, matching the types of args against
        /// instance constructors. Only non-public constructors are considered because Public is not
        /// among the binding flags. The untyped result is then cast to T.
        /// </summary>
        public static T CreateInstance<T> (params object[] args)
        {
            var type = typeof(T);
            var instance = type.Assembly.CreateInstance(
                    type.FullName, false,
                    System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic,
                    null, args, null, null);
            return (T)instance;
        }

        /// <summary>
        /// Only the red, green and blue channels are copied, so any alpha in the DSCore color is
        /// lost.
        /// </summary>
        public static Autodesk.AutoCAD.Colors.Color D2AColor (DSCore.Color color)
        {
            return Autodesk.AutoCAD.Colors.Color.FromRgb(color.Red, color.Green, color.Blue);
        }

        /// <summary>
        /// Alpha is fixed at 255, so every converted color comes back fully opaque.
        /// </summary>
        public static DSCore.Color A2DColor (Autodesk.AutoCAD.Colors.Color color)
        {
            return DSCore.Color.ByARGB(255,
                color.Red,
                color.Green,
                color.Blue);
        }

        /// <summary>
        /// Walks the folder tree depth first. Files in root that match lemma are appended first,
        /// then each subfolder is searched with the same list passed down, so one list gathers the
        /// whole result. A caller who passes an existing list gets new files appended to it, not a
        /// fresh list.
        /// </summary>
        public static List<System.IO.FileInfo> SearchFile(System.IO.DirectoryInfo root, string lemma = "*.*", List<System.IO.FileInfo> files = null)
        {
            System.IO.DirectoryInfo[] subDirs = null;
            if (files == null)
            {
                files = new List<System.IO.FileInfo>();
            }
            // Find files that match the search pattern, user can change lemma to e.g., "*.pdf" or "*.xml".
            try
            {
                // An unreadable folder is logged and skipped; listing its subfolders is attempted
                // next.
                files.AddRange(root.GetFiles(lemma));
            }
            catch (UnauthorizedAccessException ex)
            {
                Log.Instance.Exception(ex);
            }
            catch (System.IO.DirectoryNotFoundException e)
            {
                // A missing folder's message is only written to the console, not to Log.
                Console.WriteLine(e.Message);
            }

            if (files != null)
            {
                foreach (System.IO.FileInfo fi in files)
                {
                    Console.WriteLine(fi.FullName);
                }

                // Access or missing-folder errors here are logged and the subfolders skipped.
                try
                {
                    subDirs = root.GetDirectories();
                }
                catch (UnauthorizedAccessException ex)
                {
                    Log.Instance.Exception(ex);
                    // An empty array makes the loop below run zero times, so the recursion stops
                    // at this folder.
                    subDirs = new System.IO.DirectoryInfo[0];
                }
                catch (System.IO.DirectoryNotFoundException e)
                {
                    Console.WriteLine(e.Message);
                    subDirs = new System.IO.DirectoryInfo[0];
                }

                foreach (System.IO.DirectoryInfo dirInfo in subDirs)
                {
                    // Resurive call for each subdirectory.
                    SearchFile(dirInfo, lemma, files);
                }
            }
            return files;
        }

        /// <summary>
        /// Removes every occurrence of the four characters {, }, " and ?; for example a{b}?c
        /// becomes abc. The Contains check only skips a Replace that would change nothing.
        /// </summary>
        public static string RemoveIllegalCharacters(string text)
        {
            var illegalChara = new string[]
            {
                "{", "}", "\"", "?"
            };

            foreach(var value in illegalChara)
            {
                if(text.Contains(value))
                {
                    text = text.Replace(value, "");
                }
            }

            return text;
        }


        /// <summary>
        /// Equality test for Dynamo double type vs other types.
        /// </summary>
        public static bool Aeq(double first, double second)
        {
            // Two values count as equal when they differ by less than TOLERANCE (1e-5). For
            // example, 0.1 + 0.2 against 0.3 differ by about 5.6e-17 and match, while 1.00002
            // against 1 differ by 2e-5 and do not.
            return Math.Abs(first - second) < TOLERANCE;
        }

        /// <summary>
        /// Equality test for Dynamo double type vs other types.
        /// </summary>
        public static bool Aeq(double first, int second)
        {
            return Math.Abs(first - second) < TOLERANCE;
        }

        /// <summary>
        /// Equality test for Dynamo double type vs other types.
        /// </summary>
        public static bool Aeq(double first, long second)
        {
            return Math.Abs(first - second) < TOLERANCE;
        }

        /// <summary>
        /// Equality test for Dynamo int type vs other types.
        /// </summary>
        public static bool Aeq(int first, int second)
        {
            // Two different ints always differ by at least 1, so this overload amounts to exact
            // equality.
            return Math.Abs(first - second) < TOLERANCE;
        }

        /// <summary>
        /// Equality test for Dynamo int type vs other types.
        /// </summary>
        public static bool Aeq(int first, double second)
        {
            return Math.Abs(first - second) < TOLERANCE;
        }

        /// <summary>
        /// Equality test for Dynamo int type vs other types.
        /// </summary>
        public static bool Aeq(int first, long second)
        {
            return Math.Abs(first - second) < TOLERANCE;
        }

        /// <summary>
        /// Equality test for Dynamo long type vs other types.
        /// </summary>
        public static bool Aeq(long first, double second)
        {
            // The long is converted to double before the subtraction, so the same 1e-5 window
            // applies.
            return Math.Abs(first - second) < TOLERANCE;
        }

        /// <summary>
        /// Equality test for Dynamo long type vs other types.
        /// </summary>
        public static bool Aeq(long first, int second)
        {
            return Math.Abs(first - second) < TOLERANCE;
        }

        /// <summary>
        /// Equality test for Dynamo long type vs other types.
        /// </summary>
        public static bool Aeq(long first, long second)
        {
            return Math.Abs(first - second) < TOLERANCE;
        }
        /// <summary>
        /// Anything outside the listed types, including null, is logged as an error and yields
        /// null. Runtime types are matched exactly, so a List&lt;long&gt; or a string[] also ends
        /// up in the error branch.
        /// </summary>
        public static Autodesk.AutoCAD.Colors.Color GetColor(this object input)
        {
            Autodesk.AutoCAD.Colors.Color color = null;

            if (input is DSCore.Color)
            {
                color = GetColorByDSColor(((DSCore.Color)input));
            }
            else if (input is int || input is long || input is double)
            {
                // Convert.ToInt32 rounds a double to the nearest even int on ties (2.5 becomes 2,
                // 3.5 becomes 4), and the result is then used as an ACI color index.
                color = GetColorByInt(Convert.ToInt32(input));
            }
            else if (input is string)
            {
                // Strings are color names; string lists are book/color name pairs; int lists are RGB components.
                color = GetColorByName((string)input);
            }
            else if (input is List<string>)
            {
                color = GetColorByListString((List<string>)input);
            }
            else if (input is List<int>)
            {
                color = GetColorByComponents((List<int>)input);
            }
            else
            {
                Log.Instance.Error("Unknown input for color");
            }

            return color;
        }

        private static Autodesk.AutoCAD.Colors.Color GetColorByDSColor(DSCore.Color input)
        {
            Autodesk.AutoCAD.Colors.Color color = null;
            if(input != null)
            {
                color = D2AColor(input);
            }
            return color;
        }

        private static Autodesk.AutoCAD.Colors.Color GetColorByInt(int input)
        {
            Autodesk.AutoCAD.Colors.Color color = null;

            short index = 0;
            try
            {
                index = Convert.ToInt16(input);
                // Any number outside 0..255 falls back to index 0; for example, 300 becomes 0
                // while 7 stays 7. A number beyond the short range makes Convert.ToInt16 throw,
                // and the exception is logged and null is returned.
                if (index < 0 || index > 255)
                {
                    index = 0;
                }
                color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, index);
                Log.Instance.Info($"Color Index: {color}");
            }
            catch (Exception e)
            {
                Log.Instance.Exception(e);
            }
            return color;
        }
        private static Autodesk.AutoCAD.Colors.Color GetColorByName(string input)
        {
            Autodesk.AutoCAD.Colors.Color color = null;

            string colorObj = "Red";
            try
            {
                colorObj = Convert.ToString(input);
                // The name is passed to FromDictionaryName unchanged; any exception it raises is
                // logged and null is returned.
                color = Autodesk.AutoCAD.Colors.Color.FromDictionaryName(colorObj);
                Log.Instance.Info($"Color Name: {color}");
            }
            catch (Exception e)
            {
                Log.Instance.Exception(e);
            }
            return color;
        }

        private static Autodesk.AutoCAD.Colors.Color GetColorByListString(System.Collections.Generic.List<string> input)
        {
            Autodesk.AutoCAD.Colors.Color color = null;

            string colorObj = "";
            string colorObj2 = "";
            try
            {

                var inputV = input;
                var ColorIniList = new List<string> { "", "" };
                // Only the first two items are read, as the two names passed to FromNames. A list
                // with fewer than two items throws here, and the caught exception leaves the
                // result null.
                for (var i = 0; i < 2; i++)
                {
                    ColorIniList[i] = inputV[i];
                }
                colorObj = ColorIniList[0];
                colorObj2 = ColorIniList[1];

                // If the first name is null or empty, or the second is null or whitespace, no
                // color is made and null is returned without a log entry.
                if (!string.IsNullOrEmpty(colorObj) && !string.IsNullOrWhiteSpace(colorObj2))
                {
                    color = Autodesk.AutoCAD.Colors.Color.FromNames(colorObj, colorObj2);
                    Log.Instance.Info($"Color Dictionary: {color}");
                }
            }
            catch (Exception e)
            {
                Log.Instance.Exception(e);
            }
            return color;
        }
        private static Autodesk.AutoCAD.Colors.Color GetColorByComponents(System.Collections.Generic.List<int> input)
        {
            Autodesk.AutoCAD.Colors.Color color = null;

            short colorInt = 0;
            short colorInt2 = 0;
            short colorInt3 = 0;
            try
            {

                var inputV = input;
                var ColorIniList = new List<short> { 0,0,0 };
                for (var i = 0; i < 3; i++)
                {
                    var value = inputV[i];
                    // A component outside 0..255 stays 0 rather than being clamped, so [300, 10,
                    // 20] gives RGB (0, 10, 20). Items after the third are ignored; a list with
                    // fewer than three throws, and the exception is logged and null is returned.
                    if (0 <= value && !(255 < value))
                    {
                        ColorIniList[i] = Convert.ToInt16(value);
                    }
                }
                colorInt = ColorIniList[0];
                colorInt2 = ColorIniList[1];
                colorInt3 = ColorIniList[2];

                color = Autodesk.AutoCAD.Colors.Color.FromRgb(Convert.ToByte(colorInt), Convert.ToByte(colorInt2), Convert.ToByte(colorInt3));
                Log.Instance.Info($"RGB integer tuple: {color}");

            }
            catch (Exception e)
            {
                Log.Instance.Exception(e);
            }

            return color;
        }
        /// <summary>
        /// Returns "0" for null or any unrecognised type. A string is used as given, and a Layer
        /// contributes its Name.
        /// </summary>
        public static string GetLayer(this object layer)
        {
            var correctInput = "0";
            if (layer != null)
            {
                if (layer is string)
                {
                    correctInput = Convert.ToString(layer);
                }
                else if (layer is Autodesk.AutoCAD.DynamoNodes.Layer)
                {
                    var layer2 = (Autodesk.AutoCAD.DynamoNodes.Layer)layer;
                    correctInput = layer2.Name;
                }
            }
            return correctInput;
        }
    }


}
