/*
 * Drives the running panel end to end. Each test writes device bits or hotkey presses through the
 * shared PanelRun fixture, or clicks controls on the panel's thread. It then polls the service's
 * OutLog entries, the Device objects and the button images until the expected state appears. xUnit
 * creates the fixture once for the class, so every test shares one panel and one service. Tests
 * that change volume or brightness set them back to 50 and 4. Reads of UI state go through OnUi so
 * they run on the panel's thread, and WaitFor gives asynchronous service replies time to arrive.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Xunit;

namespace ICon.Tests
{
    public class MenuTests : IClassFixture<PanelRun>
    {
        private readonly PanelRun panel;

        public MenuTests(PanelRun panel)
        {
            this.panel = panel;
        }

        /// <summary>
        /// Reads a Device field of the panel by name through reflection, so Status is the value the
        /// panel itself holds.
        /// </summary>
        private Device Device(string name) { return panel.Get<Device>(name); }

        /// <summary>
        /// True only when the button shows the exact Bitmap object that Picture returns for the
        /// device's current Status, which ties the image to the status without comparing pixels.
        /// </summary>
        private bool Shows(Device device, string button)
        {
            return panel.OnUi(() => panel.Get<ButtonBase>(button).Image == device.Picture);
        }

        private bool Visible(string form) { return panel.OnUi(() => panel.Get<Form>(form).Visible); }

        /// <summary>
        /// Counts log entries equal to the message, so a test can tell a repeated reply from the
        /// first one.
        /// </summary>
        private int Count(string entry) { return panel.OutLog().Count(message => message == entry); }

        [Fact]
        public void StartTakesTheDeviceBitsTheServiceReads()
        {
            // The fixture sent command 130 to switch WLAN on before the panel started and never
            // switched Bluetooth on, so the panel must read both states back at start.
            Assert.Equal(1, Device("WLan").Status);
            Assert.True(Shows(Device("WLan"), "btnWLAN"));
            Assert.Equal(0, Device("BT").Status);
            Assert.True(Shows(Device("BT"), "btnBluetooth"));
            // Present bits 0x17 lack 0x80, so the barcode button is disabled; bit 0x1 is set, so
            // the camera button stays enabled.
            Assert.False(panel.OnUi(() => panel.Get<Control>("btnBarcode").Enabled));
            Assert.True(panel.OnUi(() => panel.Get<Control>("btnCamera").Enabled));
            // RFID and barcode absent: the panel is one row shorter.
            Assert.Equal(500, panel.OnUi(() => panel.Menu.Height));
            // Bar widths are measured in the button images; the volume bar of 30 matches floor(50
            // * 0.6) for the volume of 50 that the other tests restore.
            Assert.Equal(34, panel.Bar("btnLCD"));
            Assert.Equal(30, panel.Bar("btnVolume"));
        }

        [Fact]
        public void HotkeySlidesThePanelInAndOutEveryTimeAndResyncsWhileShown()
        {
            // Once shown, the panel must sit flush with the right edge of the primary screen's
            // working area and be 130 pixels wide.
            int right = Screen.PrimaryScreen.WorkingArea.Right;
            // Two rounds check that the hotkey still works after the panel has hidden itself.
            for (int time = 0; time < 2; time++)
            {
                panel.Press(253);
                Assert.True(PanelRun.WaitFor(() => panel.OnUi(() => panel.Menu.Visible && panel.Menu.Left == right - 130 && panel.Menu.Width == 130)));
                // A volume change while the panel is shown must redraw its bar: 20 gives
                // floor(12.0) = 12 pixels, and 21 gives floor(12.6) = 12.
                Menu.SetVolume(20 + time);
                Assert.True(PanelRun.WaitFor(() => panel.Bar("btnVolume") == (int)Math.Floor((20 + time) * 0.6)));
                // The panel must still be up after about 3 seconds and then hide on its own within
                // the next 8.
                Assert.False(PanelRun.WaitFor(() => !panel.OnUi(() => panel.Menu.Visible), 3));
                Assert.True(PanelRun.WaitFor(() => !panel.OnUi(() => panel.Menu.Visible), 8));
            }
            Menu.SetVolume(50);
        }

        [Fact]
        public void WlanButtonSwitchesTheDeviceOffAndOn()
        {
            // The first click switches WLAN off; Arg003^1 logs the accepted switch, and the
            // picture must follow the new status.
            panel.Click("btnWLAN");
            Assert.True(PanelRun.WaitFor(() => panel.OutLog().Contains("Arg003^1")));
            Assert.True(Shows(Device("WLan"), "btnWLAN"));
            panel.Click("btnWLAN");
            Assert.True(PanelRun.WaitFor(() => panel.OutLog().Contains("Arg002^1") && panel.OutLog().Last().StartsWith("Arg")));
            // Command 133 asks for the on/off bits; the reply after the seven-character prefix
            // Arg005^ must have bit 0x2 set, meaning WLAN is on again.
            panel.Service.ExecuteCommand(133);
            Assert.True(PanelRun.WaitFor(() => panel.OutLog().Last().StartsWith("Arg005^")));
            Assert.Equal(0x2, int.Parse(panel.OutLog().Last().Substring(7)) & 0x2);
            Assert.Equal(1, Device("WLan").Status);
        }

        [Fact]
        public void AFailedSwitchIsSentAgainUntilTheDeviceTakesIt()
        {
            // Present bits 0x07 drop GPS (0x10), so the device refuses the switch and replies 0;
            // the panel must keep resending it, which shows as Arg016^0 at least twice.
            panel.Present(0x07);
            panel.Click("btnGPS");
            Assert.True(PanelRun.WaitFor(() => Count("Arg016^0") >= 2));
            // Once GPS is present again, the resend succeeds, and the next click switches GPS back
            // off.
            panel.Present(0x17);
            Assert.True(PanelRun.WaitFor(() => panel.OutLog().Contains("Arg016^1")));
            panel.Click("btnGPS");
            Assert.True(PanelRun.WaitFor(() => panel.OutLog().Contains("Arg017^1")));
        }

        [Fact]
        public void GSensorButtonEndsWithTheReplyMatchingItsStatus()
        {
            // Command 146 answers 1 or 8 for the two G-sensor states; starting from 1, the first
            // click must end on 8 and the second back on 1.
            foreach (string reply in new[] { "8", "1" })
            {
                // The counts are taken before the click, so the waits below see a new Arg018 reply
                // and not an old one.
                int replies = panel.OutLog().Count(message => message.StartsWith("Arg018^"));
                int before = Count("Arg018^" + reply);
                panel.Click("btnGSensor");
                Assert.True(PanelRun.WaitFor(() => panel.OutLog().Count(message => message.StartsWith("Arg018^")) > replies));
                // Mono's local log skips an entry that the panel reads while the service still writes
                // it, and the panel misses that reply: ask for the status again, as the panel does.
                for (int ask = 0; !PanelRun.WaitFor(() => Count("Arg018^" + reply) > before && panel.OutLog().Last() == "Arg018^" + reply && Shows(Device("GSensor"), "btnGSensor"), 3); ask++)
                {
                    // At most three extra status requests are allowed before the test fails.
                    Assert.True(ask < 3);
                    panel.Service.ExecuteCommand(146);
                }
            }
            Assert.Equal(1, Device("GSensor").Status);
        }

        [Fact]
        public void SpeakerButtonMutesAndUnmutes()
        {
            // The click runs synchronously on the panel's thread, so GetMute already reads 1
            // without any wait.
            panel.Click("btnSpeak");
            Assert.Equal(1, Menu.GetMute());
            Assert.True(Shows(Device("Speaker"), "btnSpeak"));
            panel.Click("btnSpeak");
            Assert.Equal(0, Menu.GetMute());
        }

        [Fact]
        public void DisplayButtonCyclesTheModes()
        {
            // Each click moves the mode one step through 0, 1 and 2 and wraps; for example, from 2
            // the clicks give 0, 1 and 2.
            int mode = Menu.GetDisplay();
            for (int click = 1; click <= 3; click++)
            {
                panel.Click("btnDisplay");
                Assert.Equal((mode + click) % 3, Menu.GetDisplay());
                Assert.True(Shows(Device("Display"), "btnDisplay"));
            }
        }

        [Fact]
        public void BrightnessArrowsStepAndClampAtZeroAndSeven()
        {
            // From 6, two clicks on pictureBox2 would reach 8 but stop at 7, drawn as a 59-pixel
            // bar; eight clicks on pictureBox1 then stop at 0 with no bar.
            Menu.SetBrightness(6);
            panel.Raise("pictureBox2", "OnClick");
            panel.Raise("pictureBox2", "OnClick");
            Assert.Equal(7, Menu.GetBrightness());
            Assert.Equal(59, panel.Bar("btnLCD"));
            for (int click = 0; click < 8; click++)
                panel.Raise("pictureBox1", "OnClick");
            Assert.Equal(0, Menu.GetBrightness());
            Assert.Equal(0, panel.Bar("btnLCD"));
            Menu.SetBrightness(4);
        }

        [Fact]
        public void VolumeArrowsRepeatWhileHeldAndClamp()
        {
            // Holding pictureBox4 repeats the step until the volume reaches 100, whose bar is
            // floor(100 * 0.6) = 60; holding pictureBox3 runs the volume down to 0.
            panel.Raise("pictureBox4", "OnMouseDown");
            Assert.True(PanelRun.WaitFor(() => Menu.GetVolume() == 100));
            panel.Raise("pictureBox4", "OnMouseUp");
            Assert.Equal(60, panel.Bar("btnVolume"));
            panel.Raise("pictureBox3", "OnMouseDown");
            Assert.True(PanelRun.WaitFor(() => Menu.GetVolume() == 0));
            panel.Raise("pictureBox3", "OnMouseUp");
            Assert.Equal(0, panel.Bar("btnVolume"));
            Menu.SetVolume(50);
        }

        [Fact]
        public void BridgeBatteryButtonShowsTheBatteryStatus()
        {
            // timer2 hides every pop-up it has shown: wait for its last round to end.
            Assert.True(PanelRun.WaitFor(() => !panel.OnUi(() => panel.Get<Timer>("timer2").Enabled)));
            panel.Click("btnBridgeBattery");
            // The pop-up must appear and then be hidden again with no further input.
            Assert.True(PanelRun.WaitFor(() => Visible("_BatteryStatus")));
            Assert.True(PanelRun.WaitFor(() => !Visible("_BatteryStatus")));
        }

        [Fact]
        public void PageAndZoomHotkeysToggleTheKeyMode()
        {
            // Hotkeys 244 and 207 each flip KeyMode between 0 and 1; from mode 0, the first press
            // shows the zoom pop-up and the second the page pop-up, and from mode 1 the order is
            // reversed.
            foreach (int hotkey in new[] { 244, 207 })
            {
                int mode = panel.Get<int>("KeyMode");
                panel.Press(hotkey);
                Assert.True(PanelRun.WaitFor(() => Visible(mode == 0 ? "_zoom" : "_page") && panel.Get<int>("KeyMode") == 1 - mode));
                panel.Press(hotkey);
                Assert.True(PanelRun.WaitFor(() => Visible(mode == 0 ? "_page" : "_zoom") && panel.Get<int>("KeyMode") == mode));
            }
        }

        [Fact]
        public void GSensorAndBatteryHotkeysShowTheirPopups()
        {
            // Hotkey 182 shows the G-sensor pop-up and must leave the barcode device off.
            panel.Press(182);
            Assert.True(PanelRun.WaitFor(() => Visible("_gsensor")));
            Assert.Equal(0, Device("BarCode").Status);
            panel.Press(183);
            Assert.True(PanelRun.WaitFor(() => Visible("_BatteryLow")));
            // Hotkey 177 must lead to an Arg054^0 entry in the service's log.
            panel.Press(177);
            Assert.True(PanelRun.WaitFor(() => panel.OutLog().Contains("Arg054^0")));
        }

        /// <summary>
        /// These libc calls point file descriptor 1 at a file and back again.
        /// </summary>
        [DllImport("libc")] private static extern int dup(int fd);
        [DllImport("libc")] private static extern int dup2(int fd, int to);
        [DllImport("libc")] private static extern int open(string path, int flags, int mode);

        [Fact]
        public void CameraHotkeysSendTheSnapshotCodeToGarneliaTray()
        {
            // The Garnelia_Tray stand-in prints what it receives: catch this process's stdout.
            string printed = Path.Combine(panel.Folder, "stdout");
            // dup keeps a copy of the real stdout so that the finally block can restore it.
            int stdout = dup(1);
            // Flags 0x41 open the file write-only and create it, and mode 420 is octal 644; dup2
            // then makes it descriptor 1 for the whole process.
            dup2(open(printed, 0x41 /* O_WRONLY | O_CREAT */, 420), 1);
            try
            {
                // After hotkeys 198 and 176, the receiving process must print code 11.
                panel.Press(198);
                panel.Press(176);
                Assert.True(PanelRun.WaitFor(() => File.ReadAllText(printed).Contains("Garnelia_Tray: 11")));
            }
            finally
            {
                dup2(stdout, 1);
            }
        }

        /// <summary>
        /// getuid tells whether the tests run as root, and chmod takes access to the log folder
        /// away.
        /// </summary>
        [DllImport("libc")] private static extern int getuid();
        [DllImport("libc")] private static extern int chmod(string path, int mode);

        [Fact]
        public void StartEndsAfterItsMessageWhenTheEventLogCannotBeRead()
        {
            // A user who may not read the log folder: nobody when the tests run as root, on a copy of the panel it can read.
            string guest = Path.Combine(panel.Folder, "guest");
            Directory.CreateDirectory(Path.Combine(guest, "eventlog"));
            // Mode 0 denies access to any user but root, which is why a root run switches to uid
            // 65534 below.
            chmod(Path.Combine(guest, "eventlog"), 0);
            // Every file beside the test assembly is copied, so the panel runs from a folder that
            // the other user can read.
            foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
                File.Copy(file, Path.Combine(guest, Path.GetFileName(file)));
            // The X authority file is copied and set to mode 644 so the other user can reach the
            // display.
            File.Copy(Environment.GetEnvironmentVariable("XAUTHORITY"), Path.Combine(guest, "Xauthority"));
            chmod(Path.Combine(guest, "Xauthority"), 420);
            bool root = getuid() == 0;
            // As root, setpriv drops to uid and gid 65534 with no supplementary groups before
            // starting mono; otherwise mono runs as the current user.
            var start = new ProcessStartInfo(root ? "setpriv" : "mono", (root ? "--reuid=65534 --regid=65534 --clear-groups mono " : "") + "ICon.exe") { WorkingDirectory = guest, UseShellExecute = false };
            start.EnvironmentVariables["MONO_EVENTLOG_TYPE"] = "local:" + Path.Combine(guest, "eventlog");
            start.EnvironmentVariables["XAUTHORITY"] = Path.Combine(guest, "Xauthority");
            var menu = Process.Start(start);
            // xdotool waits for the window titled Popup Menu and presses Return in it to dismiss
            // the message.
            Assert.True(Process.Start("xdotool", "search --sync --name \"Popup Menu\" key --window %1 Return").WaitForExit(30000));
            Assert.True(menu.WaitForExit(10000));
            // Once the message is dismissed, the panel must exit within 10 seconds with code 0.
            Assert.Equal(0, menu.ExitCode);
        }
    }
}
