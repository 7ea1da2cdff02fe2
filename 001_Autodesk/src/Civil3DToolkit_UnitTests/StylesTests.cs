using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>Civil 3D styles in a Dynamo graph run by the host program on Graphs/styles.json.</summary>
    public class StylesTests
    {
        [Test]
        public void Styles_ListedReadAndSetByNameOnCivilObjects()
        {
            string output = GraphTests.RunGraph("styles.json", "styles.graph", "LIST Alignment\n").Replace("\r", "");

            StringAssert.Contains("AlignmentStyles : List\n    [0] Asse stradale\n    [1] Esistente\n    [2] Progetto\n", output);
            StringAssert.Contains("AlignmentLabelStyles.CurveLabelStyles : List\n    [0] Raggio\n", output);
            StringAssert.Contains("before = Esistente\n", output);
            StringAssert.Contains("after = Asse stradale\n", output);
            // A name that the alignment styles lack leaves the style as it was.
            StringAssert.Contains("kept = Asse stradale\n", output);
            StringAssert.Contains("profileStyle = Livelletta\n", output);
            StringAssert.Contains("StyleName = Asse stradale\n", output);
        }
    }
}
