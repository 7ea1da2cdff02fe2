/*
 * One fixture setup starts a local web server process for every test, then points the web nodes at
 * it through an environment variable. It also makes the test folder the working folder, so that
 * graphs find and write their files there. The teardown stops the process and undoes both changes.
 * Each test runs one graph on exchange.json and checks fragments of the returned text. One test
 * also reads back the XML a graph wrote, through the schema classes, to check its structure. The
 * server and its data stay up across all the tests of the fixture.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Xml.Serialization;
using Collaboration.Navisworks.Xsd;
using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>
    /// The Collaboration (cloud documents, issues, exchange views, photos) and Tunnel nodes in Dynamo graphs run by the
    /// host program on Graphs/exchange.json. The web nodes call the local stand-in server that the fixture starts on a
    /// free loopback port with its own data; the graphs' files lie in the test folder, the host's working folder.
    /// </summary>
    public class CollaborationTests
    {
        /// <summary>
        /// Kept so that the teardown can end the server process.
        /// </summary>
        private Process server;
        /// <summary>
        /// The working folder before setup; the working folder belongs to the whole process, so the
        /// teardown puts it back.
        /// </summary>
        private string workingFolder;

        [OneTimeSetUp]
        public void StartServer()
        {
            // Binding to port 0 lets the system pick a free loopback port. The listener is stopped
            // at once so that the server can bind that same port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string exe = Path.Combine(TestContext.CurrentContext.TestDirectory, "ForgeServer.exe");
            // The server runs under mono with the port as its only argument. Standard output is
            // redirected, which needs UseShellExecute false, so that its first line can be read.
            server = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\" {port}") { UseShellExecute = false, RedirectStandardOutput = true });
            // ReadLine blocks until the server prints its first line, so tests start only once it
            // is listening. Any other first line fails the setup, and with it every test of the
            // fixture.
            StringAssert.StartsWith("Listening on", server.StandardOutput.ReadLine());
            // Set before any graph runs, so the graphs' web nodes reach the server at this
            // address.
            Environment.SetEnvironmentVariable("COLLABORATION_BASE_URL", $"http://127.0.0.1:{port}/");
            workingFolder = Environment.CurrentDirectory;
            // From here on, relative paths such as exchange.xml in the exchange view test resolve
            // against the test folder.
            Environment.CurrentDirectory = TestContext.CurrentContext.TestDirectory;
        }

        [OneTimeTearDown]
        public void StopServer()
        {
            // Kill ends the server without asking it to stop, and Dispose then frees the process
            // handle.
            server.Kill();
            server.Dispose();
            // Setting the variable to null removes it, so it does not reach later fixtures.
            Environment.SetEnvironmentVariable("COLLABORATION_BASE_URL", null);
            Environment.CurrentDirectory = workingFolder;
        }

        private static string Run(string graph) => GraphTests.RunGraph("exchange.json", graph, "").Replace("\r", "");

        [Test]
        public void CloudDocuments_FromTokenToHubsProjectsFoldersItemsAndVersions()
        {
            string output = Run("forge.graph");

            StringAssert.Contains("personalType = hubs:autodesk.core:Hub\n", output);
            StringAssert.Contains("hubName = Studio Rossi\n", output);
            StringAssert.Contains("galleriaName = Galleria Monte Bianco\nbyName = List\n  [0] Collaboration.Forge.Project\n", output);
            StringAssert.Contains("projectId = b.ss7\ncontainer = ic-ss7\n", output);
            StringAssert.Contains("filesName = Project Files\n", output);
            StringAssert.Contains("modelsName = Modelli\nreport = Collaboration.Forge.Item\nreportName = Relazione.pdf\n", output);
            StringAssert.Contains("rootName = b.ss7-root\n", output);
            // The search finds the latest versions of the drawings under the folder; a version leads back to its item.
            StringAssert.Contains("latestName = Tracciato.dwg\nlatestNumber = 3\nitemId = urn:dm.lineage:tracciato\n", output);
            StringAssert.Contains("itemName = Tracciato.dwg\nitemType = items:autodesk.bim360:File\n", output);
            StringAssert.Contains("itemFolderName = Modelli\n", output);
            StringAssert.Contains("tipSource = Tracciato_rev2.dwg\n", output);
            StringAssert.Contains("oldestNumber = 1\noldestSource = Tracciato_rev0.dwg\n", output);
            // A wrong secret gives a token holding the service's message, which the service then refuses.
            StringAssert.Contains("wrongAccess = The client_id and client_secret do not match a client\n" +
                "noHubs = null (Warning: ArgumentException: The access token is missing, expired or not valid)", output);
        }

        [Test]
        public void Issues_FilteredPagedAndChangedAsTheNextReadShows()
        {
            string output = Run("issues.graph");

            StringAssert.Contains("open = List\n  [0] Collaboration.BIM360.Issue\n  [1] Collaboration.BIM360.Issue\nsecondPage = List\n  [0] Collaboration.BIM360.Issue\n", output);
            // An issue whose pin has no location gets no pin.
            StringAssert.Contains("lastTitle = Cunetta mancante\nlastPin = null\n", output);
            StringAssert.Contains("firstTitle = Raggio sotto il minimo\nfirstStatus = open\nsheet = Planimetria\n", output);
            // The pin's location becomes a point with Z set to 0.
            StringAssert.Contains("location = Point(X = 120.500, Y = 48.250, Z = 0.000)\npinObject = 1F4\n", output);
            // After the graph's change only one issue is still open, and reading it again gives
            // the same title.
            StringAssert.Contains("openNow = List\n  [0] Collaboration.BIM360.Issue\nstillOpen = Collaboration.BIM360.Issue\nstillOpenTitle = Cunetta mancante\n", output);
            StringAssert.Contains("rereadTitle = Cunetta mancante\n", output);
            StringAssert.Contains("  status : closed\n  ng_issue_type_id : construction\n  target_urn : urn:dm.lineage:corridoio\n  starting_version : 1\n  assigned_to : bianchi\n", output);
            StringAssert.Contains("noOpen = List\n", output);
        }

        [Test]
        public void ExchangeViews_WrittenAsXmlThatTheSchemaClassesRead()
        {
            string output = Run("exchange.graph");

            // The camera at the section sits 11 short of its target along X, 140 against 151, at
            // the same height of 52.5.
            StringAssert.Contains("cameraAtSection = Point(X = 140.000, Y = 200.000, Z = 52.500)\ntargetAtSection = Point(X = 151.000, Y = 200.000, Z = 52.500)\n", output);
            StringAssert.Contains("boxCamera = Point(X = 240.000, Y = 200.000, Z = 59.500)\n", output);
            StringAssert.Contains("planeCamera = Point(X = 250.000, Y = 190.000, Z = 58.000)\n", output);
            // The graph wrote exchange.xml into the test folder. XmlSerializer reads it into the
            // schema's root class, so a file that does not fit the schema fails here.
            exchange written;
            using (var file = File.OpenRead("exchange.xml"))
                written = (exchange)new XmlSerializer(typeof(exchange)).Deserialize(file);
            Assert.AreEqual(modelunitsType.m, written.units);
            // Single throws unless the root holds exactly one item, and Cast throws if any child
            // of the viewpoints is not a folder.
            var folders = ((viewpoints)written.Items.Single()).Items.Cast<viewfolder>().ToList();
            Assert.AreEqual(new[] { "Stations", "Sections" }, folders.Select(f => f.name));
            Assert.AreEqual("Vista ingresso", ((view)folders[0].Items.Single()).name);
            // The second folder's first item is itself a folder of section views; its second item
            // holds the cross-section view checked last.
            var civil = (viewfolder)folders[1].Items[0];
            // Two views named Sezione 150 are both kept, so names are not made unique.
            Assert.AreEqual(new[] { "Sezione 50", "Sezione 150", "Sezione 150" }, civil.Items.Cast<view>().Select(v => v.name));
            // The section view's second clip plane lies the depth (5) beyond the first, facing back.
            Assert.AreEqual(new[] { 150f, -155f }, ((view)civil.Items[0]).clipplaneset.clipplanes.Select(c => c.plane.distance));
            // The third view, the second one at station 150, is cut by a box whose Z runs from
            // 57.5 to 61.5, 4 high.
            box3f box = ((view)civil.Items[2]).clipplaneset.box.box3f;
            Assert.AreEqual(new[] { 57.5f, 61.5f }, new[] { box.min.pos3f.z, box.max.pos3f.z });
            Assert.AreEqual("Taglio trasversale", ((view)((viewfolder)folders[1].Items[1]).Items.Single()).name);
        }

        [Test]
        public void Photo_GpsTagsLocationInTheDrawingsSystemDirectionAndAngle()
        {
            string output = Run("photo.graph");

            // Coordinates come out as decimal degrees: 9.19016666666667 is 9 degrees, 11 minutes
            // and 24.6 seconds.
            StringAssert.Contains("latitude = 45.4642\nlatitudeRef = N\nlongitude = 9.19016666666667\nlongitudeRef = E\n", output);
            StringAssert.Contains("altitude = 122.5\naltitudeRef = 0\nheading = 90\nheadingRef = T\n", output);
            // The tags' latitude and longitude are projected into the drawing's coordinate system,
            // with the altitude as Z.
            StringAssert.Contains("location = Point(X = 514866.525, Y = 5034536.827, Z = 122.500)\n", output);
            // A heading of 90 degrees looks east.
            StringAssert.Contains("direction = Vector(X = 1.000, Y = 0.000, Z = 0.000, Length = 1.000)\nangle = 90", output);
        }

        [Test]
        public void TunnelRings_DimensionsCoordinateSystemsAndSolids()
        {
            string output = Run("tunnel.graph");

            StringAssert.Contains("length = 1.5\nalpha = 0.572938697683486\n", output);
            // The back and front systems lie half the ring's length of 1.5, that is 0.75, on
            // either side of its origin along X.
            StringAssert.Contains("back = CoordinateSystem(Origin = Point(X = -0.750, Y = 0.000, Z = 0.000)", output);
            StringAssert.Contains("front = CoordinateSystem(Origin = Point(X = 0.750, Y = 0.000, Z = 0.000)", output);
            // The body reaches 0.025 beyond those faces along X and spans 5 in both Y and Z.
            StringAssert.Contains("bodyBox = BoundingBox(MinPoint = Point(X = -0.775, Y = -2.500, Z = -2.500), MaxPoint = Point(X = 0.775, Y = 2.500, Z = 2.500))", output);
            // The index just before the next result gives the segment count: [5] means six solids
            // and [4] means five.
            StringAssert.Contains("  [5] Autodesk.DesignScript.Geometry.Solid\nwide = Tunnel.RingType\n", output);
            StringAssert.Contains("  [4] Autodesk.DesignScript.Geometry.Solid\nrhombus = Rhomboidal\n", output);
            StringAssert.Contains("rhomboidalAlpha = 0.381966204729025\nrhomboidalFront = CoordinateSystem(Origin = Point(X = 1.000, Y = 0.000, Z = 0.000)", output);
            StringAssert.Contains("  [5] Autodesk.DesignScript.Geometry.Solid\ntrapezium = Trapezoidal\n", output);
            StringAssert.Contains("customSegments = List\n  [0] Autodesk.DesignScript.Geometry.Solid\n  [1] Autodesk.DesignScript.Geometry.Solid\n" +
                "  [2] Autodesk.DesignScript.Geometry.Solid\n  [3] Autodesk.DesignScript.Geometry.Solid", output);
        }

        [Test]
        public void WebNodes_ErrorsOfTheServiceAndAHubWithoutIssues()
        {
            string output = Run("webrules.graph");

            // A request the service rejects gives null, with the status as the warning.
            StringAssert.Contains("tooMany = null (Warning: Exception: ERROR: BadRequest)", output);
            // The single change reports the service's message, the dictionary one only the status.
            StringAssert.Contains("colour = null (Warning: ArgumentException: The attribute colour cannot be set)", output);
            StringAssert.Contains("renumbered = null (Warning: ArgumentException: BadRequest)", output);
            // Asking for what lies above the project's root folder returns null, with a warning
            // that names that folder.
            StringAssert.Contains("aboveRoot = null (Warning: ArgumentException: The folder urn:fo.ss7-root is the project's root)", output);
            // A hub without issues yields null here.
            StringAssert.Contains("noContainer = null\n", output);
        }

        [Test]
        public void ViewsRingsAndPhotos_RefuseWhatTheirRulesExclude()
        {
            string output = Run("collabrules.graph");

            StringAssert.Contains("noDepth = null\n", output);
            // Rings whose segments are too few or uneven are not made.
            StringAssert.Contains("oneSegment = null\nuneven = null\n", output);
            StringAssert.Contains("fewPositions = null\n", output);
            StringAssert.Contains("oddSegments = List\n", output);
            StringAssert.Contains("steepBody = Autodesk.DesignScript.Geometry.Solid\nsteepSegments = null\n", output);
            // A photo with no GPS tags reads 0 for its numbers and null for its references.
            StringAssert.Contains("blankLatitude = 0\nblankLatitudeRef = null\nblankAngle = 0", output);
            // An alignment without a profile: the camera at the middle of the section view's elevations (30 to 50).
            StringAssert.Contains("rampCamera = Point(X = 110.000, Y = 300.000, Z = 40.000)\nrampBox = Collaboration.Navisworks.View\nrampBoxCamera = Point(X = 110.000, Y = 300.000, Z = 40.000)", output);
        }
    }
}
