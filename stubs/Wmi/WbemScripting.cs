// Stand-in for WMI's scripting API (WbemScripting), which Mono lacks (there is no COM here),
// with the tablet's GARNELIA ACPI device behind it: only the members the service calls.
using System;
using System.Collections;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace WbemScripting
{
    public class SWbemServices
    {
        private readonly string space;

        public SWbemServices(string space) { this.space = space.Replace('\\', '/'); }

        public SWbemObjectSet InstancesOf(string className)
        {
            var instances = new List<SWbemObject>();
            // The namespace must be exactly root/wmi once backslashes become slashes, so a moniker
            // that also names a server or security settings, as "winmgmts:\\.\root\wmi", which
            // real WMI accepts, gets an empty set here.
            if (string.Equals(space, "root/wmi", StringComparison.OrdinalIgnoreCase) && className == "GARNELIA_GET")
                instances.Add(Garnelia.Device.Instance);
            return new SWbemObjectSet(instances);
        }

        public SWbemObject Get(string relPath)
        {
            foreach (SWbemObject instance in InstancesOf("GARNELIA_GET"))
                if (instance.Path_.RelPath == relPath)
                    return instance;
            // A path matching no GARNELIA_GET instance throws ArgumentException in this stub,
            // while real WMI raises its not-found error as a COM error; objects of other classes
            // are never looked up.
            throw new ArgumentException("Not found: " + relPath);
        }
    }

    public class SWbemObjectSet : IEnumerable
    {
        private readonly List<SWbemObject> objects;

        public SWbemObjectSet(List<SWbemObject> objects) { this.objects = objects; }

        public IEnumerator GetEnumerator() { return objects.GetEnumerator(); }
    }

    public class SWbemObject
    {
        private readonly Func<string, SWbemObject, SWbemObject> exec;

        public SWbemObject(string relPath, string[] properties, Func<string, SWbemObject, SWbemObject> exec = null)
        {
            Path_ = new SWbemObjectPath { RelPath = relPath };
            Properties_ = new SWbemPropertySet(properties);
            this.exec = exec;
        }

        public SWbemObjectPath Path_ { get; }
        public SWbemPropertySet Properties_ { get; }
        public SWbemMethodSet Methods_ { get; } = new SWbemMethodSet();

        public SWbemObject ExecMethod_(string name, SWbemObject inParameters = null)
        {
            if (exec == null)
                throw new InvalidOperationException("No methods on " + Path_.RelPath);
            return exec(name, inParameters);
        }

        public SWbemObject SpawnInstance_()
        {
            return new SWbemObject(Path_.RelPath, new List<string>(Properties_.Names).ToArray());
        }
    }

    public class SWbemObjectPath
    {
        public string RelPath { get; set; }
    }

    public class SWbemPropertySet
    {
        private readonly Dictionary<string, SWbemProperty> properties = new Dictionary<string, SWbemProperty>();

        public SWbemPropertySet(string[] names)
        {
            foreach (string name in names)
                properties[name] = new SWbemProperty();
        }

        internal IEnumerable<string> Names { get { return properties.Keys; } }

        public SWbemProperty Item(string name)
        {
            SWbemProperty property;
            if (!properties.TryGetValue(name, out property))
                throw new ArgumentException("Not found: " + name);
            return property;
        }
    }

    public class SWbemProperty
    {
        public object Value { get; set; }
    }

    public class SWbemMethodSet
    {
        public SWbemMethod Item(string name)
        {
            return new SWbemMethod { InParameters = new SWbemObject("__PARAMETERS", Garnelia.Device.InParameters(name)) };
        }
    }

    public class SWbemMethod
    {
        public SWbemObject InParameters { get; set; }
    }

    /// <summary>Events are taken through System.Management here; the service declares a sink only.</summary>
    public class SWbemSink
    {
    }
}

/// <summary>
/// GetObject for the "winmgmts:" moniker. This VB runtime's GetObject calls
/// Marshal.BindToMoniker, which fails on Mono; a standard module in the global namespace binds
/// first. Other paths go on to Interaction.GetObject.
/// </summary>
[StandardModule]
public static class WmiMoniker
{
    public static object GetObject(string PathName)
    {
        const string moniker = "winmgmts:";
        if (PathName.StartsWith(moniker, StringComparison.OrdinalIgnoreCase))
            return new WbemScripting.SWbemServices(PathName.Substring(moniker.Length));
        return Interaction.GetObject(PathName);
    }
}
