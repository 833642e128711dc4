using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace ICon.Tests
{
    /// <summary>
    /// Runs PowerBiosServer in the service host, as ./start.sh service does, then the panel as
    /// Program starts it, on fresh event-log, service-control and device folders. The device has
    /// camera, WLAN, Bluetooth and GPS (RFID and barcode absent), and WLAN is on.
    /// </summary>
    public class PanelRun : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "ICon.Tests", Guid.NewGuid().ToString());
        public readonly ServiceController Service = new ServiceController { ServiceName = "PowerBiosServer" };
        public readonly Menu Menu;
        private readonly Process host;

        public PanelRun()
        {
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + Path.Combine(Folder, "eventlog"));
            Environment.SetEnvironmentVariable("SERVICE_CONTROL", Path.Combine(Folder, "servicecontrol"));
            Environment.SetEnvironmentVariable("GARNELIA_DEVICE", Path.Combine(Folder, "device"));
            Directory.CreateDirectory(Path.Combine(Folder, "device"));
            Present(0x17);
            host = Process.Start(new ProcessStartInfo("mono", "ServiceHost.exe PowerBiosServer.exe") { WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, UseShellExecute = false });
            Assert.True(WaitFor(() => { Service.Refresh(); return Service.Status == ServiceControllerStatus.Running; }, 20));
            Service.ExecuteCommand(128);
            Service.ExecuteCommand(130);
            Assert.True(WaitFor(() => OutLog().Contains("Arg002^1")));

            var main = typeof(Menu).Assembly.GetType("ICon.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            var ui = new Thread(() => main.Invoke(null, null));
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            Assert.True(WaitFor(() => Application.OpenForms.OfType<Menu>().Any(), 60));
            Menu = Application.OpenForms.OfType<Menu>().First();
            Assert.True(WaitFor(() => OnUi(() => Get<NotifyIcon>("notifyIcon1").Visible && !Get<Control>("btnRFID").Enabled), 30));
        }

        public void Present(int bits)
        {
            File.WriteAllText(Path.Combine(Folder, "device", "present"), "0x" + bits.ToString("X"));
        }

        public void Press(int hotkey)
        {
            File.AppendAllText(Path.Combine(Folder, "device", "hotkeys"), hotkey + "\n");
        }

        public List<string> OutLog()
        {
            // Mono's local log reads each entry from its own file: one still being written reads as
            // empty and throws, so read again.
            while (true)
            {
                try
                {
                    return new EventLog("OutLog").Entries.Cast<EventLogEntry>().Select(entry => entry.Message).ToList();
                }
                catch (NullReferenceException)
                {
                    Thread.Sleep(50);
                }
            }
        }

        public T Get<T>(string field)
        {
            return (T)typeof(Menu).GetField(field, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(Menu);
        }

        public T OnUi<T>(Func<T> read)
        {
            return (T)Menu.Invoke(read);
        }

        /// <summary>Raises a control's mouse or click event on the panel's thread, the button made active first as a click does.</summary>
        public void Raise(string control, string onEvent)
        {
            OnUi(() =>
            {
                var target = Get<Control>(control);
                Menu.ActiveControl = target;
                object args = onEvent == "OnClick" ? EventArgs.Empty : (object)new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0);
                typeof(Control).GetMethod(onEvent, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, new[] { args });
                return true;
            });
        }

        public void Click(string button)
        {
            Raise(button, "OnMouseDown");
        }

        /// <summary>The width of a device bar drawn at (12,31) in a button image.</summary>
        public int Bar(string button)
        {
            return OnUi(() =>
            {
                var image = new Bitmap(Get<ButtonBase>(button).Image);
                int width = 0;
                while (image.GetPixel(12 + width, 34).ToArgb() == Color.LightSeaGreen.ToArgb())
                    width++;
                return width;
            });
        }

        public static bool WaitFor(Func<bool> condition, int seconds = 10)
        {
            var until = DateTime.Now.AddSeconds(seconds);
            while (!condition())
            {
                if (DateTime.Now > until)
                    return false;
                Thread.Sleep(50);
            }
            return true;
        }

        public void Dispose()
        {
            // Mono's local event log throws if its watcher is finalized first: dispose it in time.
            Menu.Invoke(new Action(() => { Get<EventLog>("eventLog1").Dispose(); Application.ExitThread(); }));
            host.Kill();
            host.WaitForExit();
        }
    }
}
