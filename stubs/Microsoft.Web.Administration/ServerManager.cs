// Stand-in for Microsoft.Web.Administration, the IIS configuration API (not available here).
// It keeps what IIS would keep - sites, their applications and virtual directories, and the
// application pools with their recycle count - in one XML state file,
// which the IIS host stand-in (stubs/IIS) may read as well.
// State file: %IISSTUB_DIR%/iis-state.xml; without IISSTUB_DIR, iis-state.xml in the current
// working directory (the run folder). A missing file means a fresh IIS: the site
// "Default Web Site" with its root application and the pool "DefaultAppPool" (v4.0).
// Format:
//   <iis>
//     <site name="Default Web Site">
//       <application path="/R320XMLSvr" physicalPath="...">
//         <virtualDirectory path="/" physicalPath="..."/>
//       </application>
//     </site>
//     <applicationPool name="DefaultAppPool" managedRuntimeVersion="v4.0" recycleCount="0"/>
//   </iis>
// Only the members that the project's code calls are here. Changes to sites, applications and
// virtual directories are written by CommitChanges; Recycle() takes effect at once, as in IIS.
namespace Microsoft.Web.Administration
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Xml;

    public sealed class ServerManager : IDisposable
    {
        private readonly SiteCollection sites = new SiteCollection();
        private readonly ApplicationPoolCollection pools = new ApplicationPoolCollection();

        public ServerManager()
        {
            XmlDocument doc = Load();
            foreach (XmlElement se in doc.DocumentElement.SelectNodes("site"))
            {
                Site site = new Site(se.GetAttribute("name"));
                foreach (XmlElement ae in se.SelectNodes("application"))
                {
                    Application app = new Application(ae.GetAttribute("path"), ae.GetAttribute("physicalPath"));
                    foreach (XmlElement ve in ae.SelectNodes("virtualDirectory"))
                        app.VirtualDirectories.Add(ve.GetAttribute("path"), ve.GetAttribute("physicalPath"));
                    site.Applications.list.Add(app);
                }
                sites.list.Add(site);
            }
            foreach (XmlElement pe in doc.DocumentElement.SelectNodes("applicationPool"))
                pools.list.Add(new ApplicationPool(pe.GetAttribute("name"), pe.GetAttribute("managedRuntimeVersion")));
        }

        public SiteCollection Sites { get { return sites; } }

        public ApplicationPoolCollection ApplicationPools { get { return pools; } }

        /// <summary>Writes sites, applications and virtual directories to the state file; pool
        /// recycle counters already in the file are kept.</summary>
        public void CommitChanges()
        {
            lock (typeof(ServerManager))
            {
                XmlDocument doc = Load();
                XmlElement root = doc.DocumentElement;
                foreach (XmlElement se in root.SelectNodes("site")) root.RemoveChild(se);
                foreach (Site site in sites.list)
                {
                    XmlElement se = doc.CreateElement("site");
                    se.SetAttribute("name", site.Name);
                    foreach (Application app in site.Applications.list)
                    {
                        XmlElement ae = doc.CreateElement("application");
                        ae.SetAttribute("path", app.Path);
                        ae.SetAttribute("physicalPath", app.PhysicalPath);
                        foreach (VirtualDirectory vd in app.VirtualDirectories.list)
                        {
                            XmlElement ve = doc.CreateElement("virtualDirectory");
                            ve.SetAttribute("path", vd.Path);
                            ve.SetAttribute("physicalPath", vd.PhysicalPath);
                            ae.AppendChild(ve);
                        }
                        se.AppendChild(ae);
                    }
                    root.InsertBefore(se, root.SelectSingleNode("applicationPool"));
                }
                Save(doc);
            }
        }

        /// <summary>
        /// Dispose does nothing in this stub, because the ServerManager holds no open resources.
        /// The real ServerManager releases what it holds when disposed.
        /// </summary>
        public void Dispose()
        {
        }

        internal static string StateFile
        {
            get
            {
                string dir = Environment.GetEnvironmentVariable("IISSTUB_DIR");
                if (string.IsNullOrEmpty(dir)) dir = Directory.GetCurrentDirectory();
                return Path.Combine(dir, "iis-state.xml");
            }
        }

        internal static XmlDocument Load()
        {
            XmlDocument doc = new XmlDocument();
            if (File.Exists(StateFile))
            {
                doc.Load(StateFile);
                return doc;
            }
            doc.LoadXml("<iis><site name=\"Default Web Site\"><application path=\"/\" physicalPath=\"\">"
                + "<virtualDirectory path=\"/\" physicalPath=\"\"/></application></site>"
                + "<applicationPool name=\"DefaultAppPool\" managedRuntimeVersion=\"v4.0\" recycleCount=\"0\"/></iis>");
            return doc;
        }

        internal static void Save(XmlDocument doc)
        {
            string dir = Path.GetDirectoryName(StateFile);
            if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
            doc.Save(StateFile);
        }
    }

    public sealed class SiteCollection
    {
        internal readonly List<Site> list = new List<Site>();

        public Site this[string name]
        {
            get { return list.Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }
    }

    public sealed class Site
    {
        private readonly ApplicationCollection applications = new ApplicationCollection();

        internal Site(string name) { Name = name; }

        /// <summary>
        /// Name is internal here and can only be read. In Microsoft.Web.Administration, Site.Name
        /// is a public property that callers can read and set.
        /// </summary>
        internal string Name { get; private set; }

        public ApplicationCollection Applications { get { return applications; } }
    }

    public sealed class ApplicationCollection
    {
        internal readonly List<Application> list = new List<Application>();

        public Application this[string path]
        {
            get { return list.Find(a => string.Equals(a.Path, path, StringComparison.OrdinalIgnoreCase)); }
        }

        /// <summary>Adds an application with its root virtual directory "/" at physicalPath.</summary>
        public Application Add(string path, string physicalPath)
        {
            // A duplicate path throws InvalidOperationException in this stub.
            // Microsoft.Web.Administration reports the same duplicate entry as a COMException.
            if (this[path] != null)
                throw new InvalidOperationException("Cannot add duplicate collection entry of type 'application' with unique key attribute 'path' set to '" + path + "'");
            Application app = new Application(path, physicalPath);
            app.VirtualDirectories.Add("/", physicalPath);
            list.Add(app);
            return app;
        }

        public void Remove(Application element)
        {
            if (element == null) throw new ArgumentNullException("element");
            list.Remove(element);
        }
    }

    public sealed class Application
    {
        private readonly VirtualDirectoryCollection vdirs = new VirtualDirectoryCollection();

        internal Application(string path, string physicalPath)
        {
            Path = path;
            PhysicalPath = physicalPath;
        }

        /// <summary>
        /// Path and PhysicalPath are internal and read-only here. In Microsoft.Web.Administration,
        /// Application.Path and VirtualDirectory.PhysicalPath are public and can be set.
        /// </summary>
        internal string Path { get; private set; }

        internal string PhysicalPath { get; private set; }

        public VirtualDirectoryCollection VirtualDirectories { get { return vdirs; } }
    }

    public sealed class VirtualDirectoryCollection
    {
        internal readonly List<VirtualDirectory> list = new List<VirtualDirectory>();

        public VirtualDirectory this[string path]
        {
            get { return list.Find(v => string.Equals(v.Path, path, StringComparison.OrdinalIgnoreCase)); }
        }

        public VirtualDirectory Add(string path, string physicalPath)
        {
            if (this[path] != null)
                throw new InvalidOperationException("Cannot add duplicate collection entry of type 'virtualDirectory' with unique key attribute 'path' set to '" + path + "'");
            VirtualDirectory vd = new VirtualDirectory(path, physicalPath);
            list.Add(vd);
            return vd;
        }

        public void Remove(VirtualDirectory element)
        {
            if (element == null) throw new ArgumentNullException("element");
            list.Remove(element);
        }
    }

    public sealed class VirtualDirectory
    {
        internal VirtualDirectory(string path, string physicalPath)
        {
            Path = path;
            PhysicalPath = physicalPath;
        }

        /// <summary>
        /// As with Application, Path and PhysicalPath are internal and cannot be set.
        /// Microsoft.Web.Administration exposes them publicly.
        /// </summary>
        internal string Path { get; private set; }

        internal string PhysicalPath { get; private set; }
    }

    public sealed class ApplicationPoolCollection
    {
        internal readonly List<ApplicationPool> list = new List<ApplicationPool>();

        /// <summary>Null when no pool has that name.</summary>
        public ApplicationPool this[string name]
        {
            get { return list.Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }
    }

    public sealed class ApplicationPool
    {
        internal ApplicationPool(string name, string runtimeVersion)
        {
            Name = name;
            ManagedRuntimeVersion = runtimeVersion;
        }

        /// <summary>
        /// Name is internal here, so code outside this assembly cannot read a pool's name. In
        /// Microsoft.Web.Administration, ApplicationPool.Name is public.
        /// </summary>
        internal string Name { get; private set; }

        public string ManagedRuntimeVersion { get; private set; }

        /// <summary>Recycles the pool at once: the state file's recycleCount goes up by one. The IIS
        /// host stand-in watches it.</summary>
        public void Recycle()
        {
            lock (typeof(ServerManager))
            {
                XmlDocument doc = ServerManager.Load();
                XmlElement pe = null;
                foreach (XmlElement e in doc.DocumentElement.SelectNodes("applicationPool"))
                    if (string.Equals(e.GetAttribute("name"), Name, StringComparison.OrdinalIgnoreCase)) pe = e;
                if (pe == null) throw new InvalidOperationException("The application pool " + Name + " does not exist.");
                int count;
                int.TryParse(pe.GetAttribute("recycleCount"), out count);
                pe.SetAttribute("recycleCount", (count + 1).ToString());
                ServerManager.Save(doc);
            }
        }
    }
}
