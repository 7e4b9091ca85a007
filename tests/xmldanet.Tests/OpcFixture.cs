using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Threading;
using BF315OPCProvider;
using Microsoft.Web.Administration;

namespace xmldanet.Tests
{
	/// <summary>
	/// The OPC DA server side for the tests, in this process instead of the whole 001 server: the
	/// BF315OPCProvider stand-in served over .NET Remoting (as 001 serves it) with a few BF315.*
	/// items on a device kept here; and the IIS stand-in (stubs/IIS, a child process) serving the
	/// XML-DA web service from a virtual directory made through Microsoft.Web.Administration.
	/// OpcDXClient.Tests builds this file too (a linked file) and serves its client from it.
	/// </summary>
	public class OpcFixture : IDisposable
	{
		public class Device : OPCDeviceInterface
		{
			public Dictionary<long, object> Values = new Dictionary<long, object>();

			public override object ReadValue(long Handle) { lock (Values) return Values[Handle]; }

			public override bool WriteValue(long Handle, object Value) { lock (Values) Values[Handle] = Value; return false; }
		}

		public Device Dev = new Device();
		public string HttpUrl;
		public const string InProcUrl = "opcda://127.0.0.1/BF315OPCProvider";
		public string Dir;
		private Process iis;

		public static int FreePort()
		{
			TcpListener l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			int port = ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			return port;
		}

		public OpcFixture()
		{
			// OPC DA server: the provider over Remoting on a free port
			int opcPort = FreePort();
			ChannelServices.RegisterChannel(new TcpChannel(opcPort), false);
			RemotingConfiguration.RegisterWellKnownServiceType(typeof(clsOPCConnection), "BF315OPCProvider",
				WellKnownObjectMode.Singleton);
			Environment.SetEnvironmentVariable("OPCDA_PORT", opcPort.ToString());
			clsOPCProvider p = new clsOPCProvider();
			Add(p, "BF315.Loop1.PV", 1, 37.0f, 1);
			Add(p, "BF315.Loop1.SP", 2, 37.5f, 3);
			Add(p, "BF315.Loop1.Mode", 3, 1, 3);
			Add(p, "BF315.Loop2.PV", 4, 20.0f, 1);
			Add(p, "BF315.UnitName", 5, "Unit1", 3);
			Add(p, "BF315.Loop3.PV", 6, 1, 3);
			Add(p, "BF315.DLog.PV", 7, new float[] { 1.5f, 2.5f }, 1);

			// IIS: state file with the virtual directory, as 004 makes it
			Dir = Path.Combine(Path.GetTempPath(), typeof(OpcFixture).Assembly.GetName().Name + "-" + Guid.NewGuid().ToString("N"));
			string site = Path.Combine(Dir, "R320XMLSvr");
			Directory.CreateDirectory(site);
			File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OpcXmlDaServer.asmx"), Path.Combine(site, "OpcXmlDaServer.asmx"));
			Environment.SetEnvironmentVariable("IISSTUB_DIR", Dir);
			using (ServerManager sm = new ServerManager())
			{
				Application app = sm.Sites["Default Web Site"].Applications.Add("/R320XMLSvr", site);
				app.VirtualDirectories.Add("/R320XMLSvr", site);
				sm.CommitChanges();
			}
			int httpPort = FreePort();
			iis = StartWebServer(httpPort);
			HttpUrl = "http://127.0.0.1:" + httpPort + "/R320XMLSvr/opcxmldaserver.asmx";
		}

		/// <summary>The IIS stand-in (a child process) serving the state file's applications on the port.</summary>
		public Process StartWebServer(int httpPort)
		{
			string bin = Path.Combine(Dir, "iis" + httpPort);
			Directory.CreateDirectory(bin);
			string me = AppDomain.CurrentDomain.BaseDirectory;
			foreach (string f in new string[] { "IIS.exe", "xmldanet.dll", "OPCDA.NET.dll", "BF315OPCProvider.dll" })
				File.Copy(Path.Combine(me, f), Path.Combine(bin, f));
			File.WriteAllText(Path.Combine(bin, "IIS.exe.config"),
				"<?xml version=\"1.0\"?><configuration><appSettings><add key=\"Port\" value=\"" + httpPort + "\"/>"
				+ "</appSettings></configuration>");
			ProcessStartInfo si = new ProcessStartInfo("mono", "\"" + Path.Combine(bin, "IIS.exe") + "\"");
			si.WorkingDirectory = Dir;
			si.UseShellExecute = false;
			si.RedirectStandardOutput = true;
			si.EnvironmentVariables["IISSTUB_DIR"] = Dir;
			// ASP.NET's temporary files go below the test folder
			Directory.CreateDirectory(Path.Combine(bin, "tmp"));
			si.EnvironmentVariables["TMPDIR"] = Path.Combine(bin, "tmp");
			Process p = Process.Start(si);
			ManualResetEvent up = new ManualResetEvent(false);
			p.OutputDataReceived += (s, e) => { if (e.Data != null && e.Data.Contains("listening")) up.Set(); };
			p.BeginOutputReadLine();
			up.WaitOne(20000);
			return p;
		}

		private void Add(clsOPCProvider p, string name, long handle, object value, int access)
		{
			Dev.Values[handle] = value;
			p.AddItem(name, handle, access, Dev);
		}

		public object Value(long handle)
		{
			lock (Dev.Values) return Dev.Values[handle];
		}

		public void Set(long handle, object value)
		{
			lock (Dev.Values) Dev.Values[handle] = value;
		}

		public void Dispose()
		{
			try { if (!iis.HasExited) iis.Kill(); iis.WaitForExit(5000); } catch (Exception) { }
			try { Directory.Delete(Dir, true); } catch (Exception) { }
		}
	}
}
