// Stand-in for IIS's Microsoft.Web.Administration (not to be had off Windows): an in-memory IIS shared by every
// ServerManager of the process. Sites (with their root application, virtual directory and bindings) and
// application pools start and stop at once. The liveStreaming section's GetPublishingPoints lists the .isml files
// in an application's physical folder, as IIS Live Smooth Streaming does; Start/Stop/Shutdown set a point's state.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public enum ObjectState { Starting = 0, Started = 1, Stopping = 2, Stopped = 3, Unknown = 4 }

    public enum ManagedPipelineMode { Integrated = 0, Classic = 1 }

    /// <summary>The process-wide IIS configuration the ServerManagers share.</summary>
    internal static class IisStore
    {
        internal static readonly object Sync = new object();
        internal static readonly List<Site> Sites = new List<Site>();
        internal static readonly List<ApplicationPool> Pools = new List<ApplicationPool>();
        /// <summary>Publishing point states by full .isml path.</summary>
        internal static readonly Dictionary<string, string> PointStates = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        internal static long SiteIds;
    }

    public sealed class ServerManager : IDisposable
    {
        public SiteCollection Sites { get; } = new SiteCollection();
        public ApplicationPoolCollection ApplicationPools { get; } = new ApplicationPoolCollection();

        /// <summary>Changes are live at once in this stand-in; committing only counts.</summary>
        public void CommitChanges() { lock (IisStore.Sync) CommitCount++; }

        /// <summary>How many times changes were committed in this process.</summary>
        public static int CommitCount { get; private set; }

        public Configuration GetApplicationHostConfiguration() => new Configuration();

        public void Dispose() { }
    }

    public sealed class SiteCollection : IEnumerable<Site>
    {
        /// <summary>The site of that name, or null.</summary>
        public Site this[string name] { get { lock (IisStore.Sync) return IisStore.Sites.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)); } }
        public Site this[int index] { get { lock (IisStore.Sync) return IisStore.Sites[index]; } }
        public int Count { get { lock (IisStore.Sync) return IisStore.Sites.Count; } }

        /// <summary>A new site with its root application "/" on physicalPath, bound to http "*:port:".</summary>
        public Site Add(string name, string physicalPath, int port)
        {
            lock (IisStore.Sync)
            {
                if (this[name] != null) throw new ArgumentException("Cannot add duplicate collection entry of type 'site' with unique key attribute 'name' set to '" + name + "'");
                var site = new Site(name, ++IisStore.SiteIds);
                var app = new Application("/");
                app.VirtualDirectories.Add(new VirtualDirectory("/", physicalPath));
                site.Applications.Items.Add(app);
                var binding = site.Bindings.CreateElement();
                binding.SetAttributeValue("protocol", "http");
                binding.SetAttributeValue("bindingInformation", "*:" + port + ":");
                site.Bindings.Add(binding);
                IisStore.Sites.Add(site);
                return site;
            }
        }

        public IEnumerator<Site> GetEnumerator() { lock (IisStore.Sync) return IisStore.Sites.ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class Site
    {
        internal Site(string name, long id) { Name = name; Id = id; }
        public string Name { get; set; }
        public long Id { get; }
        public ObjectState State { get; private set; } = ObjectState.Stopped;
        public bool ServerAutoStart { get; set; }
        public ApplicationCollection Applications { get; } = new ApplicationCollection();
        public BindingCollection Bindings { get; } = new BindingCollection();
        public ObjectState Start() { State = ObjectState.Started; return State; }
        public ObjectState Stop() { State = ObjectState.Stopped; return State; }
        public override string ToString() => Name;
    }

    public sealed class ApplicationCollection : IEnumerable<Application>
    {
        internal readonly List<Application> Items = new List<Application>();
        public int Count => Items.Count;
        public Application this[int index] => Items[index];
        /// <summary>The application of that path, or null.</summary>
        public Application this[string path] => Items.FirstOrDefault(a => string.Equals(a.Path, path, StringComparison.OrdinalIgnoreCase));
        public IEnumerator<Application> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class Application
    {
        internal Application(string path) { Path = path; }
        public string Path { get; set; }
        public string ApplicationPoolName { get; set; } = "DefaultAppPool";
        public List<VirtualDirectory> VirtualDirectories { get; } = new List<VirtualDirectory>();
        public override string ToString() => Path;
    }

    public sealed class VirtualDirectory
    {
        internal VirtualDirectory(string path, string physicalPath) { Path = path; PhysicalPath = physicalPath; }
        public string Path { get; set; }
        public string PhysicalPath { get; set; }
    }

    public sealed class BindingCollection : IEnumerable<Binding>
    {
        private readonly List<Binding> items = new List<Binding>();
        public int Count => items.Count;
        public Binding this[int index] => items[index];
        public Binding CreateElement() => new Binding();
        public Binding Add(Binding binding) { items.Add(binding); return binding; }
        public int IndexOf(Binding binding) => items.IndexOf(binding);
        public void RemoveAt(int index) => items.RemoveAt(index);
        public IEnumerator<Binding> GetEnumerator() => items.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class Binding : ConfigurationElement
    {
        internal Binding() { }
        public string Protocol => (string)GetAttributeValue("protocol");
        public string BindingInformation => (string)GetAttributeValue("bindingInformation");
    }

    public sealed class ApplicationPoolCollection : IEnumerable<ApplicationPool>
    {
        /// <summary>The pool of that name, or null.</summary>
        public ApplicationPool this[string name] { get { lock (IisStore.Sync) return IisStore.Pools.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)); } }
        public int Count { get { lock (IisStore.Sync) return IisStore.Pools.Count; } }
        public ApplicationPool Add(string name)
        {
            lock (IisStore.Sync)
            {
                if (this[name] != null) throw new ArgumentException("Cannot add duplicate collection entry of type 'add' with unique key attribute 'name' set to '" + name + "'");
                var pool = new ApplicationPool(name);
                IisStore.Pools.Add(pool);
                return pool;
            }
        }
        public IEnumerator<ApplicationPool> GetEnumerator() { lock (IisStore.Sync) return IisStore.Pools.ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class ApplicationPool
    {
        internal ApplicationPool(string name) { Name = name; }
        public string Name { get; }
        public ObjectState State { get; private set; } = ObjectState.Stopped;
        public string ManagedRuntimeVersion { get; set; } = "v4.0";
        public ManagedPipelineMode ManagedPipelineMode { get; set; }
        public bool AutoStart { get; set; } = true;
        public ApplicationPoolProcessModel ProcessModel { get; } = new ApplicationPoolProcessModel();
        public ApplicationPoolRecycling Recycling { get; } = new ApplicationPoolRecycling();
        public ObjectState Start() { State = ObjectState.Started; return State; }
        public ObjectState Stop() { State = ObjectState.Stopped; return State; }
    }

    public sealed class ApplicationPoolProcessModel { public TimeSpan IdleTimeout { get; set; } = TimeSpan.FromMinutes(20); }

    public sealed class ApplicationPoolRecycling
    {
        public bool DisallowOverlappingRotation { get; set; }
        public bool DisallowRotationOnConfigChange { get; set; }
        public ApplicationPoolPeriodicRestart PeriodicRestart { get; } = new ApplicationPoolPeriodicRestart();
    }

    public sealed class ApplicationPoolPeriodicRestart { public TimeSpan Time { get; set; } = TimeSpan.FromMinutes(1740); }

    public sealed class Configuration
    {
        internal Configuration() { }
        public ConfigurationSection GetSection(string sectionPath) => new ConfigurationSection(sectionPath);
    }

    public sealed class ConfigurationAttribute
    {
        internal ConfigurationAttribute(string name, object value) { Name = name; Value = value; }
        public string Name { get; }
        public object Value { get; set; }
    }

    public sealed class ConfigurationAttributeCollection : IEnumerable<ConfigurationAttribute>
    {
        internal readonly List<ConfigurationAttribute> Items = new List<ConfigurationAttribute>();
        /// <summary>The attribute of that name; an unknown name throws, as IIS does.</summary>
        public ConfigurationAttribute this[string name] => Items.FirstOrDefault(a => a.Name == name) ?? throw new COMExceptionStandIn("Unrecognized attribute '" + name + "'");
        public IEnumerator<ConfigurationAttribute> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>The error IIS raises for an unknown attribute or method (a COMException there).</summary>
    public sealed class COMExceptionStandIn : Exception { public COMExceptionStandIn(string message) : base(message) { } }

    public class ConfigurationElement
    {
        internal readonly Dictionary<string, ConfigurationMethod> MethodTable = new Dictionary<string, ConfigurationMethod>();
        internal ConfigurationElementCollection Children;

        public ConfigurationElement() { Children = this as ConfigurationElementCollection; }

        public ConfigurationAttributeCollection Attributes { get; } = new ConfigurationAttributeCollection();

        public object this[string attributeName]
        {
            get => GetAttributeValue(attributeName);
            set => SetAttributeValue(attributeName, value);
        }

        public object GetAttributeValue(string attributeName) => Attributes.Items.FirstOrDefault(a => a.Name == attributeName)?.Value;

        public void SetAttributeValue(string attributeName, object value)
        {
            var attribute = Attributes.Items.FirstOrDefault(a => a.Name == attributeName);
            if (attribute == null) Attributes.Items.Add(new ConfigurationAttribute(attributeName, value));
            else attribute.Value = value;
        }

        public ConfigurationMethodCollection Methods => new ConfigurationMethodCollection(this);

        /// <summary>The element's child collection (itself for a collection).</summary>
        public ConfigurationElementCollection GetCollection() => Children ?? new ConfigurationElementCollection();
    }

    public class ConfigurationElementCollection : ConfigurationElement, IEnumerable<ConfigurationElement>
    {
        internal readonly List<ConfigurationElement> Items = new List<ConfigurationElement>();
        public int Count => Items.Count;
        public ConfigurationElement this[int index] => Items[index];
        public IEnumerator<ConfigurationElement> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class ConfigurationSection : ConfigurationElement
    {
        internal ConfigurationSection(string path)
        {
            SectionPath = path;
            if (path == "system.webServer/media/liveStreaming")
                MethodTable["GetPublishingPoints"] = new ConfigurationMethod(GetPublishingPoints);
        }

        public string SectionPath { get; }

        /// <summary>One element per .isml file in the folder of the site's application.</summary>
        private static void GetPublishingPoints(ConfigurationMethodInstance call)
        {
            string siteName = (string)call.Input["siteName"];
            string virtualPath = (string)call.Input["virtualPath"];
            Site site;
            lock (IisStore.Sync) site = IisStore.Sites.FirstOrDefault(s => s.Name == siteName);
            var app = site?.Applications[virtualPath];
            if (app == null) throw new COMExceptionStandIn("Site or application not found: " + siteName + virtualPath);
            string folder = Environment.ExpandEnvironmentVariables(app.VirtualDirectories[0].PhysicalPath);
            var points = new ConfigurationElementCollection();
            if (Directory.Exists(folder))
            {
                foreach (var file in Directory.GetFiles(folder, "*.isml").OrderBy(f => f, StringComparer.Ordinal))
                    points.Items.Add(new PublishingPoint(file));
            }
            call.Output.Children = points;
        }
    }

    /// <summary>A liveStreaming publishing point: its .isml settings and its run state.</summary>
    internal sealed class PublishingPoint : ConfigurationElement
    {
        private readonly string file;

        internal PublishingPoint(string file)
        {
            this.file = file;
            string state;
            lock (IisStore.Sync) IisStore.PointStates.TryGetValue(file, out state);
            state = state ?? "Idle";
            var meta = ReadMeta(file);
            meta.TryGetValue("publishing", out string publishing);
            bool archives = (publishing ?? "").Split(';').Contains("Archives");
            bool running = state == "Started";
            SetAttributeValue("name", Path.GetFileName(file));
            SetAttributeValue("state", state);
            SetAttributeValue("sourceType", meta.TryGetValue("sourceType", out string sourceType) ? sourceType : "Push");
            SetAttributeValue("fragments", running ? "Started" : "Stopped");
            SetAttributeValue("streams", running ? "Started" : "Stopped");
            SetAttributeValue("archives", !archives ? "Disabled" : running ? "Started" : "Stopped");
            MethodTable["Start"] = new ConfigurationMethod(_ => SetState("Started"));
            MethodTable["Stop"] = new ConfigurationMethod(_ => SetState("Stopped"));
            MethodTable["Shutdown"] = new ConfigurationMethod(_ => SetState("Idle"));
        }

        private void SetState(string state)
        {
            if (!File.Exists(file)) throw new COMExceptionStandIn("The publishing point " + Path.GetFileName(file) + " does not exist.");
            lock (IisStore.Sync) IisStore.PointStates[file] = state;
            SetAttributeValue("state", state);
        }

        private static Dictionary<string, string> ReadMeta(string file)
        {
            var meta = new Dictionary<string, string>();
            try
            {
                foreach (var m in XDocument.Load(file).Descendants().Where(e => e.Name.LocalName == "meta"))
                    meta[(string)m.Attribute("name") ?? ""] = (string)m.Attribute("content") ?? "";
            }
            catch (Exception) { }
            return meta;
        }
    }

    public sealed class ConfigurationMethodCollection
    {
        private readonly ConfigurationElement owner;
        internal ConfigurationMethodCollection(ConfigurationElement owner) { this.owner = owner; }
        public ConfigurationMethod this[string name] => owner.MethodTable.TryGetValue(name, out var m) ? m : throw new COMExceptionStandIn("Unrecognized method '" + name + "'");
    }

    public sealed class ConfigurationMethod
    {
        private readonly Action<ConfigurationMethodInstance> body;
        internal ConfigurationMethod(Action<ConfigurationMethodInstance> body) { this.body = body; }
        public ConfigurationMethodInstance CreateInstance() => new ConfigurationMethodInstance(body);
    }

    public sealed class ConfigurationMethodInstance
    {
        private readonly Action<ConfigurationMethodInstance> body;
        internal ConfigurationMethodInstance(Action<ConfigurationMethodInstance> body) { this.body = body; }
        public ConfigurationElement Input { get; } = new ConfigurationElement();
        /// <summary>Holds the result collection, reached with Output.GetCollection().</summary>
        public ConfigurationElement Output { get; } = new ConfigurationElement();
        public void Execute() => body(this);
    }

}
