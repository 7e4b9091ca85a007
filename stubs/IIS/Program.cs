// Stand-in for IIS (not available here): a small host program that serves the applications of
// the "Default Web Site" kept in the IIS state file of the Microsoft.Web.Administration
// stand-in (iis-state.xml in %IISSTUB_DIR%, else in the working directory) over HTTP, with
// Mono's ASP.NET (System.Web) hosted in process, one AppDomain per application - so the XML-DA
// web service /R320XMLSvr/opcxmldaserver.asmx runs as it would under IIS.
// - URLs are matched case-insensitively, as IIS does (the file OpcXmlDaServer.asmx answers
//   /R320XMLSvr/opcxmldaserver.asmx).
// - A recycle of an application pool (ApplicationPool.Recycle() raises its recycleCount in the
//   state file) unloads the applications; the next request starts them again.
// - Applications added to or removed from the state file are picked up within a second.
// - Before an application starts, IIS.exe and the assemblies beside it (xmldanet, OPCDA.NET,
//   BF315OPCProvider) are copied into its bin folder when missing or older.
// Settings (IIS.exe.config appSettings): Address (127.0.0.1), Port (80).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Net;
using System.Threading;
using System.Web.Hosting;
using System.Xml;

namespace IIS
{
	public class Program
	{
		private class App
		{
			internal string Path;
			internal string PhysicalPath;
			internal AspNetHost Host;
		}

		private static Dictionary<string, App> apps = new Dictionary<string, App>(StringComparer.OrdinalIgnoreCase);
		private static Dictionary<string, string> recycleCounts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private static object sync = new object();
		private static Timer watch;

		private static string Setting(string key, string def)
		{
			string v = ConfigurationManager.AppSettings[key];
			return string.IsNullOrEmpty(v) ? def : v;
		}

		private static string StateFile
		{
			get
			{
				string dir = Environment.GetEnvironmentVariable("IISSTUB_DIR");
				if (string.IsNullOrEmpty(dir)) dir = Directory.GetCurrentDirectory();
				return System.IO.Path.Combine(dir, "iis-state.xml");
			}
		}

		public static int Main(string[] args)
		{
			string address = Setting("Address", "127.0.0.1");
			string port = Setting("Port", "80");

			Refresh(null);
			watch = new Timer(new TimerCallback(Refresh), null, 1000, 1000);

			HttpListener listener = new HttpListener();
			listener.Prefixes.Add("http://" + address + ":" + port + "/");
			// requests to http://localhost/... name the host "localhost"
			if (address == "127.0.0.1") listener.Prefixes.Add("http://localhost:" + port + "/");
			listener.Start();
			Console.WriteLine("IIS stand-in listening on http://" + address + ":" + port + "/ (state " + StateFile + ")");
			while (true)
			{
				HttpListenerContext ctx = listener.GetContext();
				ThreadPool.QueueUserWorkItem(new WaitCallback(Handle), ctx);
			}
		}

		/// <summary>Reads the state file: applications and recycle counters of the pools.</summary>
		private static void Refresh(object state)
		{
			XmlDocument doc = new XmlDocument();
			try
			{
				if (!File.Exists(StateFile)) return;
				using (FileStream fs = new FileStream(StateFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
					doc.Load(fs);
			}
			catch (Exception)
			{
				return;	// being written; next time
			}
			lock (sync)
			{
				Dictionary<string, string> found = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
				foreach (XmlElement ae in doc.SelectNodes("/iis/site[@name='Default Web Site']/application"))
				{
					string phys = ae.GetAttribute("physicalPath");
					if (phys == "") continue;
					found[ae.GetAttribute("path").TrimEnd('/')] = System.IO.Path.GetFullPath(phys);
				}
				foreach (string p in new List<string>(apps.Keys))
					if (!found.ContainsKey(p) || found[p] != apps[p].PhysicalPath)
					{
						Unload(apps[p]);
						apps.Remove(p);
						Console.WriteLine("application removed: " + p);
					}
				foreach (KeyValuePair<string, string> kv in found)
					if (!apps.ContainsKey(kv.Key))
					{
						App a = new App();
						a.Path = kv.Key;
						a.PhysicalPath = kv.Value;
						apps[kv.Key] = a;
						Console.WriteLine("application " + kv.Key + " -> " + kv.Value);
					}
				foreach (XmlElement pe in doc.SelectNodes("/iis/applicationPool"))
				{
					string name = pe.GetAttribute("name"), count = pe.GetAttribute("recycleCount");
					string old;
					if (recycleCounts.TryGetValue(name, out old) && old != count)
					{
						Console.WriteLine("application pool " + name + " recycled (" + count + ")");
						foreach (App a in apps.Values) Unload(a);
					}
					recycleCounts[name] = count;
				}
			}
		}

		private static void Unload(App a)
		{
			AspNetHost h = a.Host;
			a.Host = null;
			if (h != null) try { h.Unload(); } catch (Exception) { }
		}

		/// <summary>Copies this program and the assemblies beside it into the application's bin.</summary>
		private static void Provision(App a)
		{
			string bin = System.IO.Path.Combine(a.PhysicalPath, "bin");
			Directory.CreateDirectory(bin);
			string me = AppDomain.CurrentDomain.BaseDirectory;
			List<string> files = new List<string>(Directory.GetFiles(me, "*.dll"));
			files.Add(typeof(Program).Assembly.Location);
			foreach (string f in files)
			{
				string to = System.IO.Path.Combine(bin, System.IO.Path.GetFileName(f));
				if (!File.Exists(to) || File.GetLastWriteTimeUtc(to) < File.GetLastWriteTimeUtc(f)) File.Copy(f, to, true);
			}
		}

		private static AspNetHost GetHost(App a)
		{
			lock (a)
			{
				if (a.Host == null)
				{
					Provision(a);
					a.Host = (AspNetHost)ApplicationHost.CreateApplicationHost(typeof(AspNetHost),
						a.Path == "" ? "/" : a.Path, a.PhysicalPath);
				}
				return a.Host;
			}
		}

		/// <summary>The path below the application folder with the casing of the files there.</summary>
		private static string ResolvePage(string dir, string rel)
		{
			string[] parts = rel.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
			for (int i = 0; i < parts.Length; i++)
			{
				if (!Directory.Exists(dir)) break;
				foreach (string e in Directory.GetFileSystemEntries(dir))
				{
					string n = System.IO.Path.GetFileName(e);
					if (string.Equals(n, parts[i], StringComparison.OrdinalIgnoreCase)) { parts[i] = n; break; }
				}
				dir = System.IO.Path.Combine(dir, parts[i]);
			}
			return string.Join("/", parts);
		}

		private static void Handle(object o)
		{
			HttpListenerContext ctx = (HttpListenerContext)o;
			try
			{
				HttpListenerRequest req = ctx.Request;
				string path = Uri.UnescapeDataString(req.Url.AbsolutePath);
				App app = null;
				lock (sync)
				{
					foreach (App a in apps.Values)
						if ((path.Equals(a.Path, StringComparison.OrdinalIgnoreCase) || path.StartsWith(a.Path + "/", StringComparison.OrdinalIgnoreCase))
							&& (app == null || a.Path.Length > app.Path.Length))
							app = a;
				}
				if (app == null)
				{
					ctx.Response.StatusCode = 404;
					ctx.Response.Close();
					return;
				}
				List<string[]> hs = new List<string[]>();
				foreach (string k in req.Headers.AllKeys) hs.Add(new string[] { k, req.Headers[k] });
				MemoryStream body = new MemoryStream();
				req.InputStream.CopyTo(body);
				string page = ResolvePage(app.PhysicalPath, path.Substring(app.Path.Length));
				string query = req.Url.Query.TrimStart('?');
				int status = 500;
				string[][] rh = null;
				byte[] output = null;
				for (int attempt = 0; attempt < 2 && output == null; attempt++)
				{
					AspNetHost host = GetHost(app);
					try
					{
						output = host.Process(req.HttpMethod, page, query, hs.ToArray(), body.ToArray(),
							req.RemoteEndPoint.Address.ToString(), out status, out rh);
					}
					catch (Exception)
					{
						// the application was unloaded (recycle): start it again
						lock (app) { if (app.Host == host) app.Host = null; }
						if (attempt == 1) throw;
					}
				}
				ctx.Response.StatusCode = status;
				foreach (string[] h in rh)
				{
					if (h[0] == "Content-Length" || h[0] == "Transfer-Encoding" || h[0] == "Connection") continue;
					if (h[0] == "Content-Type") ctx.Response.ContentType = h[1];
					else ctx.Response.AddHeader(h[0], h[1]);
				}
				ctx.Response.ContentLength64 = output.Length;
				ctx.Response.OutputStream.Write(output, 0, output.Length);
				ctx.Response.Close();
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
				try { ctx.Response.StatusCode = 500; ctx.Response.Close(); } catch (Exception) { }
			}
		}
	}
}
