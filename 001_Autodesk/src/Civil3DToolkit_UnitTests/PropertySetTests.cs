using System.IO;
using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>The property set nodes in a graph run by the host program on Graphs/propertysets.json: typed sets on a line and a text.</summary>
    public class PropertySetTests
    {
        [Test]
        public void PropertySets_TypedValuesWrittenListItemsAddedDefinitionFollowedAndMissingSetRefused()
        {
            string output = GraphTests.RunGraph("propertysets.json", "propertysets.graph", "").Replace("\r", "");

            StringAssert.Contains("lanes = Property(Name = Corsie, Value = 2)\n", output);
            StringAssert.Contains("newCode = Property(Name = Codice, Value = K2)\nnewLanes = Property(Name = Corsie, Value = 3)\n", output);
            // Text that is no integer leaves the value as it was.
            StringAssert.Contains("notLanes = Property(Name = Corsie, Value = 3)\nnewWidth = Property(Name = Larghezza, Value = 0.75)\n", output);
            StringAssert.Contains("newRaised = Property(Name = Rialzato, Value = True)\nnewMaterial = Property(Name = Materiale, Value = Calcestruzzo)\n", output);
            StringAssert.Contains("  [1] ListItem(Name=Calcestruzzo, Description=C25/30)\n  [2] ListItem(Name=Granito, Description=Pietra)\n", output);
            // The properties added to the definition reach both sets: the text's written, the line's at the default, the list's at its first item.
            StringAssert.Contains("signed = Text(Handle = 2B)\n", output);
            StringAssert.Contains("signYear = Property(Name = Anno, Value = 2019)\nsignFinish = Property(Name = Finitura, Value = Asfalto)\nkerbYear = Property(Name = Anno, Value = 0)\n", output);
            // The text has no "Manutenzione" set: null, and a warning in the log.
            StringAssert.Contains("missing = null\n", output);
            StringAssert.Contains("The PropertySetName 'Manutenzione' is not associated to the object", File.ReadAllText(Path.Combine(Path.GetTempPath(), "Civil3DToolkit.log")));
        }
    }
}
