/*
 * Gives each test a new run folder holding the built executables and a file-based registry, then
 * tests the virtual-directory tool in two ways: as a child mono process for the command-line
 * forms, and in process by building Form1 and running its message loop. Results are checked by
 * reloading iis-state.xml from the run folder and finding application elements by path under the
 * Default Web Site. The in-process tests set environment variables and the private static CLargs
 * field before Form1 is constructed. WinForms timers that poll Application.OpenForms close any
 * message box that opens.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using Xunit;

namespace MakeIISVDirWA.Tests
{
    // Runs MakeIISVDirWA as the README says (a run folder, IISSTUB_DIR, MONO_REGISTRY_PATH with
    // IIS major version 10, MONO_IOMAP=all) and, for the form, drives Form1 in process.
    public class MakeIISVDirWATests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each fact, so every test gets its own folder, and
        /// Dispose removes it.
        /// </summary>
        readonly string run;

        public MakeIISVDirWATests()
        {
            // The "N" format writes the Guid as 32 hex digits without hyphens, which keeps the
            // folder name a single path segment.
            run = Path.Combine(Path.GetTempPath(), "mkvdir-" + Guid.NewGuid().ToString("N"));
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            Directory.CreateDirectory(run);
            // Only .exe, .dll and .config files are copied, so the tool and its dependencies run
            // from the run folder. The folder is new, so File.Copy without overwrite meets no
            // existing file.
            foreach (string f in Directory.GetFiles(bin))
                if (f.EndsWith(".exe") || f.EndsWith(".dll") || f.EndsWith(".config")) File.Copy(f, Path.Combine(run, Path.GetFileName(f)));
            // The lowercase key path sits under the folder that MONO_REGISTRY_PATH later names.
            // The MajorVersion value 10 written here is what the form test expects to see as "IIS
            // Version 10".
            string reg = Path.Combine(run, "registry/LocalMachine/system/currentcontrolset/services/w3svc/parameters");
            Directory.CreateDirectory(reg);
            File.WriteAllText(Path.Combine(reg, "values.xml"), "<values>\n<value name=\"MajorVersion\"\ntype=\"int\">10</value>\n</values>\n");
        }

        public void Dispose()
        {
            // A failed delete is ignored, for example when a file in the folder is still open, so
            // cleanup never fails a test.
            try { Directory.Delete(run, true); } catch { }
        }

        void RunProgram(params string[] args)
        {
            // Arguments are joined with single spaces and no quoting, so none of them may contain
            // a space.
            ProcessStartInfo psi = new ProcessStartInfo("mono", "MakeIISVDirWA.exe " + string.Join(" ", args));
            psi.WorkingDirectory = run;
            psi.UseShellExecute = false;
            psi.EnvironmentVariables["IISSTUB_DIR"] = run;
            psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(run, "registry");
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(psi))
            {
                // The process is killed after 30 s before the assert runs, so a blocked run does
                // not keep the test host waiting.
                bool exited = p.WaitForExit(30000);
                if (!exited) p.Kill();
                Assert.True(exited, "MakeIISVDirWA did not exit (an error message box is open)");
            }
        }

        /// <summary>
        /// Returns null when no application has that path. The path is placed inside an XPath
        /// string literal, so it must not contain an apostrophe.
        /// </summary>
        XmlElement App(string path)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(run, "iis-state.xml"));
            return (XmlElement)doc.SelectSingleNode("/iis/site[@name='Default Web Site']/application[@path='" + path + "']");
        }

        [Fact]
        public void CommandLine_NamePathCodeRoot_CreatesApplicationAndCopiesServiceFiles()
        {
            // These files are created in the folder the tool runs from. Their distinct contents
            // let the checks below confirm that a copy, and not some other file, arrived.
            File.WriteAllText(Path.Combine(run, "OpcXmlDaServer.asmx"), "asmx");
            File.WriteAllText(Path.Combine(run, "PrecompiledApp.config"), "cfg");
            File.WriteAllText(Path.Combine(run, "App_Code.dll"), "code");
            File.WriteAllText(Path.Combine(run, "App_WebReferences.dll"), "refs");
            string web = Path.Combine(run, "web");

            RunProgram("R320XMLSvr", web, "OpcXmlDaServer");

            XmlElement app = App("/R320XMLSvr");
            Assert.NotNull(app);
            Assert.Equal(web, app.GetAttribute("physicalPath"));
            Assert.NotNull(app.SelectSingleNode("virtualDirectory[@path='/R320XMLSvr']"));
            Assert.Equal("asmx", File.ReadAllText(Path.Combine(web, "OpcXmlDaServer.asmx")));
            Assert.True(File.Exists(Path.Combine(web, "PrecompiledApp.config")));
            // The two dlls are expected in the bin subfolder of the physical path, while the asmx
            // and config files go to its top level.
            Assert.Equal("code", File.ReadAllText(Path.Combine(web, "bin/App_Code.dll")));
            Assert.True(File.Exists(Path.Combine(web, "bin/App_WebReferences.dll")));
        }

        [Fact]
        public void FileList_CreatesEachNamePathLine_AndSkipsOtherLines()
        {
            // The file has three lines: an absolute path, a line whose second word is not a path,
            // and the relative path .\w2.
            File.WriteAllText(Path.Combine(run, "list.txt"), "App1 " + Path.Combine(run, "w1") + "\nnot a name path line\nApp2 .\\w2\n");

            RunProgram("-f", "list.txt");

            Assert.Equal(Path.Combine(run, "w1"), App("/App1").GetAttribute("physicalPath"));
            // The relative path is joined to the working folder with its backslash kept, so the
            // expected value is run + "\w2" rather than a Path.Combine result.
            Assert.Equal(run + "\\w2", App("/App2").GetAttribute("physicalPath"));
            Assert.Null(App("/not"));
        }

        [Fact]
        public void FileList_LineWhoseApplicationExists_ShowsTheErrorAndKeepsTheFormOpen()
        {
            // The form runs inside the test process, so the variables are set on this process
            // instead of on a child.
            Environment.SetEnvironmentVariable("IISSTUB_DIR", run);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(run, "registry"));
            // the program opens "list.txt" as its own folder + '\\' + "list.txt": one file name here, without MONO_IOMAP
            string list = Path.GetDirectoryName(typeof(Form1).Assembly.Location) + "\\list.txt";
            // The same line appears twice, so creating App1 a second time is the line that fails.
            File.WriteAllText(list, "App1 " + Path.Combine(run, "w1") + "\nApp1 " + Path.Combine(run, "w1") + "\n");
            typeof(Form1).GetField("CLargs", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, new string[] { "-f", "list.txt" });
            string shown = "";
            bool openWhenIdle = false;
            Timer closer = new Timer { Interval = 200 };
            // Each message box title is appended with a ";" separator before the box is closed.
            // This is how the assert below can require exactly one error.
            closer.Tick += (s, e) => { foreach (Form f in Application.OpenForms) if (f.GetType().Name.Contains("MessageBox")) { shown += f.Text + ";"; f.Close(); break; } };
            closer.Start();
            try
            {
                using (Form1 form = new Form1())
                {
                    // the idle exit has had its turn when this fires
                    Timer look = new Timer { Interval = 1000 };
                    // The timer fires once after 1 s. It records whether the form is still visible
                    // and then closes it, which makes Application.Run return.
                    look.Tick += (s, e) => { look.Stop(); openWhenIdle = form.Visible; form.Close(); };
                    look.Start();
                    Application.Run(form);
                }
            }
            finally
            {
                closer.Stop();
                File.Delete(list);
            }
            Assert.Equal("Error creating App1;", shown);
            Assert.True(openWhenIdle, "the program ended after a failed line");
        }

        [Fact]
        public void Form_CreateWithNameAndPath_EmptyPathMeansProgramFolder_ThenRemove()
        {
            Environment.SetEnvironmentVariable("IISSTUB_DIR", run);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(run, "registry"));
            // An empty argument array makes the form start with no list or command-line work to
            // do.
            typeof(Form1).GetField("CLargs", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, new string[0]);
            // closes the "Successfully created." / "Removed." message boxes
            Timer closer = new Timer { Interval = 200 };
            closer.Tick += (s, e) => { foreach (Form f in Application.OpenForms) if (f.GetType().Name.Contains("MessageBox")) { f.Close(); break; } };
            closer.Start();
            using (Form1 form = new Form1())
            {
                form.Show();
                Func<string, object> get = n => typeof(Form1).GetField(n, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
                Assert.Equal("IIS Version 10", ((Label)get("lbIISVersion")).Text);
                TextBox name = (TextBox)get("tbName"), path = (TextBox)get("tbPath");
                string exeDir = Path.GetDirectoryName(typeof(Form1).Assembly.Location);

                name.Text = "FormApp";
                path.Text = "";
                ((Button)get("btnCreate")).PerformClick();
                // A blank path is replaced by the program's folder, both in the text box and as
                // the application's physical path.
                Assert.Equal(exeDir, path.Text);
                Assert.Equal(exeDir, App("/FormApp").GetAttribute("physicalPath"));

                ((Button)get("btnRemove")).PerformClick();
                Assert.Null(App("/FormApp"));
            }
            closer.Stop();
        }
    }
}
