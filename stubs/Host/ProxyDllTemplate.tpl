// Stand-in for the Subassembly Composer runtime's proxy template, which the host ships beside its exe.
// The wrappers fill in the class name, XAML file name and version, and compile it with references to
// System, System.Windows.Forms and Microsoft.CSharp only, so it keeps to old C# syntax.
namespace Autodesk.SubassemblyComposer.CivilRuntime
{
    public class %SubassemblyClassName_Proxy%
    {
        private const string SubassemblyName = "%SubassemblyClassName_Proxy%";
        private const string XamlFileName = "%XamlFileName_Proxy%.xaml";
        private const string Version = "%Version_Proxy%";

        public void Draw()
        {
            Report("Draw");
        }

        public void GetLogicalNames()
        {
            Report("GetLogicalNames");
        }

        public void GetInputParameters()
        {
            Report("GetInputParameters");
        }

        public void GetOutputParameters()
        {
            Report("GetOutputParameters");
        }

        private static void Report(string request)
        {
            System.Console.WriteLine(request + ": subassembly " + SubassemblyName + ", " + XamlFileName + ", version " + Version);
        }
    }
}
