// Stand-in for the Windows service control manager: runs the ServiceBase classes of a service
// assembly as the manager would (mono-service passes no custom commands). It creates each,
// calls OnStart, reports it Running under its ServiceName for ServiceController (NAME.pid),
// hands every command that a ServiceController sends (NAME.commands) to OnCustomCommand in
// order, and calls OnStop when ended with SIGINT or SIGTERM.
//   mono ServiceHost.exe PowerBiosServer.exe
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using Mono.Unix;
using Mono.Unix.Native;

namespace ServiceHost
{
    internal static class Host
    {
        private const BindingFlags Protected = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

        private static int Main(string[] args)
        {
            Type serviceBase = Type.GetType("System.ServiceProcess.ServiceBase, System.ServiceProcess, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", true);
            var services = Assembly.LoadFrom(args[0]).GetTypes()
                .Where(type => type.IsSubclassOf(serviceBase) && !type.IsAbstract)
                .Select(Activator.CreateInstance).ToList();
            var commands = services.ToDictionary(service => service, service => ServiceController.PathOf(Name(service), ".commands"));
            var read = new Dictionary<object, long>();
            var signals = new[] { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM) };

            foreach (object service in services)
            {
                Call(service, "OnStart", new object[] { args.Skip(1).ToArray() });
                read[service] = File.Exists(commands[service]) ? new FileInfo(commands[service]).Length : 0;
                File.WriteAllText(ServiceController.PathOf(Name(service), ".pid"), Process.GetCurrentProcess().Id.ToString());
                Console.WriteLine(Name(service) + " Running");
            }

            while (!signals.Any(signal => signal.IsSet))
            {
                Thread.Sleep(50);
                foreach (object service in services)
                {
                    if (!File.Exists(commands[service]) || new FileInfo(commands[service]).Length <= read[service])
                        continue;
                    using (var stream = new FileStream(commands[service], FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        stream.Seek(read[service], SeekOrigin.Begin);
                        string text = new StreamReader(stream).ReadToEnd();
                        // Only whole lines count; a line still being written waits for the next round.
                        int whole = text.LastIndexOf('\n') + 1;
                        read[service] += whole;
                        foreach (string line in text.Substring(0, whole).Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries))
                            Call(service, "OnCustomCommand", new object[] { int.Parse(line) });
                    }
                }
            }

            foreach (object service in services)
            {
                File.Delete(ServiceController.PathOf(Name(service), ".pid"));
                Call(service, "OnStop", new object[0]);
                // The manager ends the process here; under Mono a watched local EventLog left to the
                // finalizer throws once its FileSystemWatcher is finalized first, so dispose them now.
                foreach (FieldInfo field in service.GetType().GetFields(Protected).Where(field => field.FieldType == typeof(EventLog)))
                    ((EventLog)field.GetValue(service))?.Dispose();
                Console.WriteLine(Name(service) + " Stopped");
            }
            return 0;
        }

        private static string Name(object service)
        {
            return (string)service.GetType().GetProperty("ServiceName").GetValue(service);
        }

        private static void Call(object service, string method, object[] arguments)
        {
            try
            {
                service.GetType().GetMethod(method, Protected).Invoke(service, arguments);
            }
            catch (TargetInvocationException e)
            {
                Console.Error.WriteLine(Name(service) + "." + method + ": " + e.InnerException);
            }
        }
    }
}
