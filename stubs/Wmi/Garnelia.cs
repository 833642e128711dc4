// Stand-in for the tablet's GARNELIA ACPI device as WMI shows it (root/wmi): the GARNELIA_GET
// instance and the GARNELIA_EVENT hotkey events. Its state is real: the devices' on/off bits,
// the G-sensor, and the last hotkey. What only the hardware knows comes from files in the
// folder that GARNELIA_DEVICE names (default: garnelia in the temp folder):
//   hotkeys  a hotkey is pressed by appending its code as a line, e.g. echo 253 >> hotkeys
//   present  the present-device bits, e.g. 0x42 (default: all present, 0xD7)
//   battery  the battery reading that 208 answers (default: 100)
using System;
using System.Collections.Generic;
using System.IO;
using System.Management;
using System.Threading;
using WbemScripting;

namespace Garnelia
{
    public static class Device
    {
        // Bits of 133 (on/off) and 134 (present): 0x1 camera, 0x2 WLAN, 0x4 Bluetooth, 0x10 GPS,
        // 0x40 RFID, 0x80 barcode.
        private const int AllDevices = 0xD7;
        // Commands 130-145: the device each switches; even codes switch it on, odd ones off.
        private static readonly int[] Switches = { 0x2, 0x2, 0, 0, 0, 0, 0x4, 0x4, 0x40, 0x40, 0x80, 0x80, 0x1, 0x1, 0x10, 0x10 };

        private static readonly object sync = new object();
        private static readonly List<ManagementEventWatcher> watchers = new List<ManagementEventWatcher>();
        private static Thread hotkeyReader;
        private static int on;
        private static bool gsensor = true;
        private static string lastEvent = "0";

        public static readonly SWbemObject Instance =
            new SWbemObject("GARNELIA_GET.InstanceName=\"ACPI\\\\GARNELIA\\\\0_0\"", new string[0], Exec);

        private static string Folder
        {
            get { return Environment.GetEnvironmentVariable("GARNELIA_DEVICE") ?? Path.Combine(Path.GetTempPath(), "garnelia"); }
        }

        internal static string[] InParameters(string method)
        {
            if (method == "GetEvent")
                return new string[0];
            if (method == "SetCommand")
                return new[] { "Command", "Data" };
            throw new ArgumentException("No method " + method);
        }

        private static SWbemObject Exec(string method, SWbemObject inParameters)
        {
            InParameters(method);
            var reply = new SWbemObject("__PARAMETERS", new[] { "Data" });
            lock (sync)
                reply.Properties_.Item("Data").Value = method == "GetEvent" ? lastEvent
                    : Command(Convert.ToInt32(inParameters.Properties_.Item("Command").Value), inParameters.Properties_.Item("Data").Value as string);
            return reply;
        }

        private static string Command(int code, string data)
        {
            if (code >= 130 && code <= 145 && Switches[code - 130] != 0)
            {
                int bit = Switches[code - 130];
                if ((Setting("present", AllDevices) & bit) == 0)
                    return "0";
                on = code % 2 == 0 ? on | bit : on & ~bit;
                return "1";
            }
            switch (code)
            {
                case 133: return on.ToString();
                case 134: return Setting("present", AllDevices).ToString();
                case 146: return gsensor ? "1" : "8";
                case 160:
                    if (data != "1" && data != "4")
                        return "0";
                    gsensor = data == "1";
                    return "1";
                case 208: return Setting("battery", 100).ToString();
                default: return "0";
            }
        }

        private static int Setting(string name, int standard)
        {
            string file = Path.Combine(Folder, name);
            if (!File.Exists(file))
                return standard;
            string text = File.ReadAllText(file).Trim();
            return text.StartsWith("0x") ? Convert.ToInt32(text.Substring(2), 16) : int.Parse(text);
        }

        internal static void Watch(ManagementEventWatcher watcher)
        {
            lock (sync)
            {
                watchers.Add(watcher);
                if (hotkeyReader != null)
                    return;
                Directory.CreateDirectory(Folder);
                string file = Path.Combine(Folder, "hotkeys");
                long read = File.Exists(file) ? new FileInfo(file).Length : 0;
                hotkeyReader = new Thread(() => ReadHotkeys(file, read)) { IsBackground = true };
                hotkeyReader.Start();
            }
        }

        // Each new line of the hotkeys file is a press: it becomes GetEvent's answer and every
        // started watcher raises EventArrived.
        private static void ReadHotkeys(string file, long read)
        {
            while (true)
            {
                Thread.Sleep(50);
                if (!File.Exists(file) || new FileInfo(file).Length <= read)
                    continue;
                using (var stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    stream.Seek(read, SeekOrigin.Begin);
                    var reader = new StreamReader(stream);
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        if (line.Trim().Length == 0)
                            continue;
                        List<ManagementEventWatcher> started;
                        lock (sync)
                        {
                            lastEvent = line.Trim();
                            started = new List<ManagementEventWatcher>(watchers);
                        }
                        foreach (ManagementEventWatcher watcher in started)
                            watcher.Raise();
                    }
                    read = stream.Length;
                }
            }
        }
    }
}
