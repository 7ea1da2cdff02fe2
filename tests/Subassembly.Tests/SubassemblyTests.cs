/*
 * Each test runs the host program as its own mono process with one wrapper, sends it a single
 * SUBASSEMBLY command on standard input and checks what it prints. SetUp copies the test output
 * into a new temp root, split into a host folder and a plugin folder, and TearDown deletes that
 * root. The tests keep, delete, back-date or break ProxyDllTemplate.tpl in the host folder, then
 * check the output of the four calls and whether the proxy dll exists in the plugin folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using NUnit.Framework;

namespace Subassembly.Tests
{
    /// <summary>
    /// Each test lays out a host folder (Host.exe, optionally ProxyDllTemplate.tpl) and a plug-in folder
    /// holding one wrapper, then builds a corridor with it from the host program in a new process, as
    /// Civil 3D would: the wrapper's static constructor runs once a process.
    /// </summary>
    public class SubassemblyTests
    {
        /// <summary>
        /// Matched against file names without extension, so every file of a wrapper (dll, pdb, and
        /// so on) goes to the plugin folder.
        /// </summary>
        private static readonly string[] Wrappers = { "Scarpata_con_Vegetale", "Binario_Doppio_SX", "Muro_Sottoscarpa", "Muro_Controripa", "Tipo1_1", "Binario_Doppio_DX" };
        private static readonly string[] Calls = { "GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw" };
        private string root;

        [SetUp]
        public void LayOutHost()
        {
            // A new GUID-named root keeps each test's proxy dlls and template edits apart from the
            // other tests.
            root = Path.Combine(Path.GetTempPath(), "subassembly-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(root, "host"));
            Directory.CreateDirectory(Path.Combine(root, "plugin"));
            // Only top-level files are copied; subfolders of the test directory are not.
            foreach (string file in Directory.GetFiles(TestContext.CurrentContext.TestDirectory))
            {
                string name = Path.GetFileNameWithoutExtension(file);
                // For example, Host.exe and ProxyDllTemplate.tpl go to host, Tipo1_1.dll goes to
                // plugin, and nunit.framework.dll and Subassembly.Tests.dll are copied nowhere.
                if (!Wrappers.Contains(name) && !name.StartsWith("Subassembly.Tests") && !name.StartsWith("nunit"))
                    File.Copy(file, Path.Combine(root, "host", Path.GetFileName(file)));
                else if (Wrappers.Contains(name))
                    File.Copy(file, Path.Combine(root, "plugin", Path.GetFileName(file)));
            }
        }

        /// <summary>
        /// The recursive delete also removes any proxy dll compiled during the test.
        /// </summary>
        [TearDown]
        public void Clean() => Directory.Delete(root, true);

        private string Template => Path.Combine(root, "host", "ProxyDllTemplate.tpl");

        /// <summary>
        /// Proxy dlls are looked for next to the wrapper, named after the xaml id plus _Proxy.dll.
        /// </summary>
        private string ProxyDll(string xaml) => Path.Combine(root, "plugin", xaml + "_Proxy.dll");

        /// <summary>Runs the host program with one wrapper loaded and builds a corridor with it.</summary>
        private string BuildCorridor(string wrapper)
        {
            // Both paths are quoted because the temp path may contain spaces.
            var start = new ProcessStartInfo("mono", $"\"{Path.Combine(root, "host", "Host.exe")}\" \"{Path.Combine(root, "plugin", wrapper + ".dll")}\"")
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
            };
            using (Process host = Process.Start(start))
            {
                host.StandardInput.WriteLine("SUBASSEMBLY " + wrapper);
                // Closing input ends the host's command stream, so it exits after one build and
                // ReadToEnd can return.
                host.StandardInput.Close();
                // Reading all output before WaitForExit keeps a full output pipe from blocking the
                // host while the test waits.
                string output = host.StandardOutput.ReadToEnd();
                host.WaitForExit();
                return output;
            }
        }

        [TestCase("Scarpata_con_Vegetale", "2aa0132c75704ce6a6118bcb3eebf412", "13.5.131.0")]
        [TestCase("Binario_Doppio_SX", "3c39d1ebd0a6435a971ac701bac4450e", "13.3.854.0")]
        [TestCase("Muro_Sottoscarpa", "52bdef1ab9b7462da077d4c4a5a4c673", "13.5.1125.0")]
        [TestCase("Muro_Controripa", "5506588b3bd44e5b97af6f51d2b98054", "13.5.1125.0")]
        [TestCase("Tipo1_1", "5f6f75c2dc0d4dfa87bf3a32bcff35c4", "13.4.2128.0")]
        [TestCase("Binario_Doppio_DX", "c815c236bdcc466f8cd03f30fd44e360", "13.3.854.0")]
        public void CorridorDrawsSubassemblyThroughCompiledProxy(string wrapper, string xaml, string version)
        {
            string output = BuildCorridor(wrapper);

            // For Tipo1_1 this is four lines, the first being "GetLogicalNames: subassembly
            // Tipo1_1, 5f6f75c2dc0d4dfa87bf3a32bcff35c4.xaml, version 13.4.2128.0".
            string expected = string.Concat(Calls.Select(call => $"{call}: subassembly {wrapper}, {xaml}.xaml, version {version}\n"));
            // Carriage returns are removed so CRLF output still matches the \n-joined lines.
            StringAssert.Contains(expected, output.Replace("\r", ""));
            FileAssert.Exists(ProxyDll(xaml));
        }

        [Test]
        public void ProxyIsCompiledAgainOnlyWhenTemplateIsNewer()
        {
            string dll = ProxyDll("2aa0132c75704ce6a6118bcb3eebf412");
            BuildCorridor("Scarpata_con_Vegetale");
            // Tomorrow is later than the template's write time, so the host should keep this dll.
            DateTime newer = DateTime.Today.AddDays(1);
            File.SetLastWriteTime(dll, newer);

            StringAssert.Contains("Draw: subassembly Scarpata_con_Vegetale", BuildCorridor("Scarpata_con_Vegetale"));
            Assert.That(File.GetLastWriteTime(dll), Is.EqualTo(newer), "a dll newer than the template is loaded as it is");

            // The template is now an hour past the dll, so the host must compile again and the dll
            // gets a new write time.
            File.SetLastWriteTime(Template, newer.AddHours(1));
            StringAssert.Contains("Draw: subassembly Scarpata_con_Vegetale", BuildCorridor("Scarpata_con_Vegetale"));
            Assert.That(File.GetLastWriteTime(dll), Is.Not.EqualTo(newer), "a template newer than the dll compiles it again");
        }

        [Test]
        public void WrapperFailsWithoutTemplateOrProxy()
        {
            // A fresh layout has no proxy dll, so with the template gone the wrapper has neither.
            File.Delete(Template);

            string output = BuildCorridor("Tipo1_1");

            StringAssert.Contains("Subassembly Tipo1_1 could not be created: TypeInitializationException", output);
            StringAssert.Contains("FileNotFoundException", output);
        }

        [Test]
        public void TemplateThatDoesNotCompileLeavesNoProxy()
        {
            string dll = ProxyDll("5506588b3bd44e5b97af6f51d2b98054");
            BuildCorridor("Muro_Controripa");
            // The placeholder is kept, so only the body "oops" makes the source fail to compile.
            File.WriteAllText(Template, "namespace Autodesk.SubassemblyComposer.CivilRuntime { public class %SubassemblyClassName_Proxy% { oops } }");
            // Setting the template after the existing dll makes the host try to compile it again.
            File.SetLastWriteTime(Template, File.GetLastWriteTime(dll).AddHours(1));

            string output = BuildCorridor("Muro_Controripa");

            StringAssert.Contains("ApplicationException: Failed to compile assembly from source!", output);
            StringAssert.Contains("error CS", output, "the compiler's own errors are in the message");
            // The old proxy is gone as well as the failed new one.
            FileAssert.DoesNotExist(dll);
        }

        [Test]
        public void WithoutTemplateEachWrapperLoadsExistingProxy()
        {
            // The first pass, with the template present, leaves one proxy dll per wrapper.
            foreach (string wrapper in Wrappers)
                BuildCorridor(wrapper);
            File.Delete(Template);

            foreach (string wrapper in Wrappers)
                StringAssert.Contains("Draw: subassembly " + wrapper, BuildCorridor(wrapper));
        }
    }
}
