/*
 * Runs a borderless, always-on-top side panel that slides in from the right edge of the screen's
 * working area. The panel lets the user switch hardware devices on and off, mute the speaker, set
 * volume and brightness, and cycle the display output. Requests go to a Windows service as custom
 * ServiceController commands. Replies come back as event-log entries, which the entry handler
 * splits on '^' into a code and a value. The constructor blocks until the service runs and its
 * logs are usable, then lays out the buttons and queues one device query; Menu_Load then blocks
 * until event notifications can be turned on. Shared fields link the log handler, the button
 * handler and the timers: device statuses, KeyMode, DeviceName, the inactivity countdown and the
 * one-shot battery flags.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;
using System.Windows.Forms;
using System.ServiceProcess;
using System.Reflection;

namespace ICon
{
	/// <summary>
	/// The form is both the sliding panel and the receiver of service replies. Its own Show and
	/// Hide methods hide Form's methods of the same name, so only calls made through a Menu
	/// reference get the slide animation.
	/// </summary>
	public class Menu : System.Windows.Forms.Form
	{		
		#region Components
		private System.ComponentModel.IContainer components;		
		/// <summary>
		/// Device objects carry the pictures, Status and Value that the buttons render. Every
		/// change in this file sets Status or Value first and only then reads Picture or redraws
		/// the bar.
		/// </summary>
		private Device WLan = new Device("WLan");
		private Device BT = new Device("BT");
		private Device RFID = new Device("RFID");
		private Device Camera = new Device("Camera");
		private Device GPS = new Device("GPS");
		private Device BarCode = new Device("BarCode");
		private Device Display = new Device("Display");
		private Device Speaker = new Device("Speaker");
		private Device Volume = new Device("Volume");
		private Device BR = new Device("BR");
		private Device GSensor = new Device("GSensor");
		private Device BridgeBattery = new Device("BridgeBattery");		
		/// <summary>
		/// _page and _zoom are the two popups swapped by the KeyMode toggles. _gsensor,
		/// _BatteryStatus and _BatteryLow are shown in response to log entries. timer2 hides every
		/// popup except _BatteryLow, which only powerModeChanged hides.
		/// </summary>
		private System.Windows.Forms.Form _page = new Page();		
		private System.Windows.Forms.Form _zoom = new Zoom();
		private System.Windows.Forms.Form _gsensor = new GSensor();
		private System.Windows.Forms.Form _BatteryStatus = new BatteryStatus1();
		private System.Windows.Forms.Form _BatteryLow = new BatteryLow();
		private System.Windows.Forms.RadioButton btnBarcode;
		private System.Diagnostics.EventLog eventLog1;
		private System.ServiceProcess.ServiceController serviceController1;
		private System.Windows.Forms.Timer timer1;
		private System.Windows.Forms.Timer timer2;
		private System.Windows.Forms.NotifyIcon notifyIcon1;
		private System.Windows.Forms.Timer CameraTimer;
		private System.Windows.Forms.Timer RightTimer;
		private System.Windows.Forms.Timer LeftTimer;
		private System.Windows.Forms.PictureBox pictureBox1;
		private System.Windows.Forms.PictureBox pictureBox2;
		private System.Windows.Forms.PictureBox pictureBox4;
		private System.Windows.Forms.PictureBox pictureBox3;
		private System.Diagnostics.EventLog eventLog2;
		private System.Windows.Forms.RadioButton btnWLAN;
		private System.Windows.Forms.RadioButton btnBluetooth;
		private System.Windows.Forms.RadioButton btnRFID;		
		private System.Windows.Forms.RadioButton btnLCD;
		private System.Windows.Forms.RadioButton btnSpeak;
		private System.Windows.Forms.RadioButton btnDisplay;
		private System.Windows.Forms.RadioButton btnGPS;
		private System.Windows.Forms.RadioButton btnCamera;
		private System.Windows.Forms.RadioButton btnVolume;
		/// <summary>
		/// Refreshes the display, mute, volume and brightness images every 2 s while the panel is
		/// out. Show starts it when the panel is hidden and stops it when called again while the
		/// panel is out.
		/// </summary>
		private System.Windows.Forms.Timer Update;
		public Menu pupMenu;
		/// <summary>
		/// One-shot timer at the default 100 ms interval. Its tick sends the device queries and
		/// then disables the timer. It is re-enabled at startup, on resume, and whenever Arg005 or
		/// Arg006 arrives with the value 8.
		/// </summary>
		private System.Windows.Forms.Timer CheckDeviceTimer;
		/// <summary>
		/// One-shot retry timer: its tick resends the command recorded in DeviceName and then
		/// disables itself.
		/// </summary>
		private System.Windows.Forms.Timer CheckDeviceError;
		private System.Windows.Forms.RadioButton btnGSensor;
		private System.Windows.Forms.Timer timer3;
		private System.Windows.Forms.RadioButton btnBridgeBattery;	
		/// <summary>
		/// Counts CloseMainFormUse down once every 2 s, so the panel retracts after a period with
		/// no interaction.
		/// </summary>
		private System.Windows.Forms.Timer CloseMainForm;
		#endregion		
				
		#region structs
		/// <summary>
		/// Layout passed by reference as the lParam of WM_COPYDATA. lpData is marshalled as a
		/// pointer to an ANSI string, so cbData must count its bytes including the terminator.
		/// </summary>
		public struct COPYDATASTRUCT   
		{  
			public  IntPtr dwData;     //user defined data
			public int cbData;       //length of lpData
			[MarshalAs(UnmanagedType.LPStr)]
			public string lpData;    //data buffer
		}
		#endregion

		#region ShowWindow
		/// <summary>
		/// Called with 4 (SW_SHOWNOACTIVATE), so the window appears without becoming the active
		/// window.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("user32.dll")]
		private static extern bool ShowWindow(IntPtr hWnd,int nCmdShow);
		#endregion
		
		#region Audio Device || LCD Change || Volume Change
		/// <summary>
		/// Native audio calls. GetMute's result is used directly as Speaker.Status: 0 shows the
		/// speaker-on image and 1 shows the mute image.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("AudioControlDLL.dll")]
		public static extern bool OpenAdu();
		[System.Runtime.InteropServices.DllImport("AudioControlDLL.dll")]
		public static extern bool CloseAdu();
		[System.Runtime.InteropServices.DllImport("AudioControlDLL.dll")]
		public static extern int GetMute();
		[System.Runtime.InteropServices.DllImport("AudioControlDLL.dll")]
		public static extern bool SetMute(int Mute);
		[System.Runtime.InteropServices.DllImport("AudioControlDLL.dll")]
		public static extern bool SetVolume(int Volume);
		[System.Runtime.InteropServices.DllImport("AudioControlDLL.dll")]
		public static extern int GetVolume();
		/// <summary>
		/// Brightness levels are kept within 0..7 by the arrow click handlers.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("brightness.dll")]
		public static extern int GetBrightness();
		[System.Runtime.InteropServices.DllImport("brightness.dll")]
		public static extern bool SetBrightness(int Brightness);
		#endregion

		#region LCD/CRT
		/// <summary>
		/// SetSwitch returning 99 is treated as failure. GetDisplay's result is used as
		/// Display.Status, which selects one of the three pictures: 0 LCD, 1 CRT, 2 both.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("SetDisplay.dll")]
		public static extern int SetSwitch(int p1);
		[System.Runtime.InteropServices.DllImport("SetDisplay.dll")]
		public static extern int GetDisplay();		
		#endregion

		#region wndcopy
		/// <summary>
		/// Returns 0 when no window has the given title; only the camera-off button checks for that
		/// before sending.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("User32.dll")]
		private static extern int FindWindow(string lpClassName,string lpWindowName);
		/// <summary>
		/// Msg 74 is WM_COPYDATA. The call is synchronous and returns after the target window has
		/// handled the message.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("User32.dll")]
		private static extern int SendMessage(int hWnd,int Msg,int wParam,ref COPYDATASTRUCT lParam);		
		#endregion
		
		#region Resize

		/// <summary>
		/// timer1 moves through hidden → appearing → disappearing → hidden; the panel is fully out
		/// while the state is disappearing and the timer is stopped.
		/// </summary>
		public enum TaskbarStates
		{
			hidden,
			appearing,
			visible,
			disappearing
		}

		protected int nShowEvents, nHideEvents, nVisibleEvents, nIncrementShow, nIncrementHide;
		/// <summary>
		/// Read by Show and timer1_Tick to decide whether the next step slides the panel out or
		/// back.
		/// </summary>
		protected TaskbarStates taskbarState;

		private int DisplayMode;
		/// <summary>
		/// 0 is page mode (keys send PgUp/PgDn, _page popup); 1 is zoom mode (keys send
		/// Ctrl+plus/minus, _zoom popup). Codes 244 and 207 toggle it.
		/// </summary>
		private int KeyMode;
		/// <summary>
		/// Number of 200 ms CameraTimer ticks since the camera key went down; it is reset to 0 when
		/// the key is released.
		/// </summary>
		private int snapshot;
		/// <summary>
		/// Pixels slid so far in the current animation, in steps of nIncrementShow; it is reset to
		/// 0 at the end of each slide.
		/// </summary>
		private int ShowMainFormUse;
		/// <summary>
		/// The last toggle requested from the panel, such as "BT_OFF". CheckDeviceError_Tick
		/// replays it when a reply reports failure.
		/// </summary>
		private string DeviceName;
		private int Mode;
		private string[] strArray;		
		private int p1;
		private int ShowCount;
		protected Rectangle WorkAreaRectangle = new Rectangle();
		protected int FormHeight, FormWidth;
		/// <summary>
		/// False when another process with this process's name was already running at startup; it
		/// gates the camera-key handling.
		/// </summary>
		private bool WebCamFunction;
		/// <summary>
		/// EventLogOK and StartWMI end the blocking retry loops in Menu_Load and in the
		/// constructor.
		/// </summary>
		private bool EventLogOK;
		private bool StartWMI;
		private int DeviceExist;
		private int DeviceStatus;
		/// <summary>
		/// One-shot flags consumed by the next Arg080 entry: CheckBattery shows the battery status
		/// popup and BatteryLow2 shows the low-battery popup.
		/// </summary>
		private bool CheckBattery;
		private bool BatteryLow2;
		/// <summary>
		/// Inactivity countdown decremented by CloseMainForm. Every interaction with the panel
		/// resets it to 3, which is about 6 s at the 2 s interval.
		/// </summary>
		private int CloseMainFormUse;
		#endregion

		#region Others
		/// <summary>
		/// Disposing the designer container also disposes the timers and the notify icon, because
		/// all of them were created with it.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if ( components != null )
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#endregion

		#region Initialize
		/// <summary>
		/// Designer layout. InitDevice later overrides most sizes and positions. Opacity 0 keeps
		/// the form invisible until the first slide, and TransparencyKey makes the Control-coloured
		/// background see-through.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Menu));
			this.btnBarcode = new System.Windows.Forms.RadioButton();
			this.eventLog1 = new System.Diagnostics.EventLog();
			this.serviceController1 = new System.ServiceProcess.ServiceController();
			this.timer1 = new System.Windows.Forms.Timer(this.components);
			this.timer2 = new System.Windows.Forms.Timer(this.components);
			this.notifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
			this.CameraTimer = new System.Windows.Forms.Timer(this.components);
			this.RightTimer = new System.Windows.Forms.Timer(this.components);
			this.LeftTimer = new System.Windows.Forms.Timer(this.components);
			this.eventLog2 = new System.Diagnostics.EventLog();
			this.btnWLAN = new System.Windows.Forms.RadioButton();
			this.btnBluetooth = new System.Windows.Forms.RadioButton();
			this.btnRFID = new System.Windows.Forms.RadioButton();
			this.btnCamera = new System.Windows.Forms.RadioButton();
			this.btnGPS = new System.Windows.Forms.RadioButton();
			this.btnDisplay = new System.Windows.Forms.RadioButton();
			this.btnSpeak = new System.Windows.Forms.RadioButton();
			this.btnVolume = new System.Windows.Forms.RadioButton();
			this.btnLCD = new System.Windows.Forms.RadioButton();
			this.Update = new System.Windows.Forms.Timer(this.components);
			this.CheckDeviceTimer = new System.Windows.Forms.Timer(this.components);
			this.CheckDeviceError = new System.Windows.Forms.Timer(this.components);
			this.btnGSensor = new System.Windows.Forms.RadioButton();
			this.timer3 = new System.Windows.Forms.Timer(this.components);
			this.btnBridgeBattery = new System.Windows.Forms.RadioButton();
			this.pictureBox4 = new System.Windows.Forms.PictureBox();
			this.pictureBox3 = new System.Windows.Forms.PictureBox();
			this.pictureBox2 = new System.Windows.Forms.PictureBox();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.CloseMainForm = new System.Windows.Forms.Timer(this.components);
			((System.ComponentModel.ISupportInitialize)(this.eventLog1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.eventLog2)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox4)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox3)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
			this.SuspendLayout();
			// 
			// btnBarcode
			// 
			this.btnBarcode.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnBarcode.AutoCheck = false;
			this.btnBarcode.Checked = true;
			this.btnBarcode.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnBarcode.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnBarcode.Location = new System.Drawing.Point(0, 448);
			this.btnBarcode.Name = "btnBarcode";
			this.btnBarcode.Size = new System.Drawing.Size(125, 46);
			this.btnBarcode.TabIndex = 5;
			this.btnBarcode.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnBarcode.UseVisualStyleBackColor = true;
			// 
			// eventLog1
			// 
			this.eventLog1.SynchronizingObject = this;
			this.eventLog1.EntryWritten += new System.Diagnostics.EntryWrittenEventHandler(this.eventLog1_EntryWritten);
			// 
			// timer1
			// 
			this.timer1.Interval = 10;
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// timer2
			// 
			this.timer2.Interval = 2000;
			this.timer2.Tick += new System.EventHandler(this.timer2_Tick);
			// 
			// notifyIcon1
			// 
			this.notifyIcon1.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyIcon1.Icon")));
			this.notifyIcon1.Text = "1.0v";
			this.notifyIcon1.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.notifyIcon1_MouseDoubleClick);
			// 
			// CameraTimer
			// 
			this.CameraTimer.Interval = 200;
			this.CameraTimer.Tick += new System.EventHandler(this.CameraTimer_Tick);
			// 
			// RightTimer
			// 
			this.RightTimer.Interval = 50;
			this.RightTimer.Tick += new System.EventHandler(this.RightTimer_Tick);
			// 
			// LeftTimer
			// 
			this.LeftTimer.Interval = 50;
			this.LeftTimer.Tick += new System.EventHandler(this.LeftTimer_Tick);
			// 
			// eventLog2
			// 
			this.eventLog2.SynchronizingObject = this;
			// 
			// btnWLAN
			// 
			this.btnWLAN.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnWLAN.AutoCheck = false;
			this.btnWLAN.Checked = true;
			this.btnWLAN.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnWLAN.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnWLAN.Location = new System.Drawing.Point(0, 0);
			this.btnWLAN.Name = "btnWLAN";
			this.btnWLAN.Size = new System.Drawing.Size(125, 46);
			this.btnWLAN.TabIndex = 20;
			this.btnWLAN.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnWLAN.UseVisualStyleBackColor = true;
			// 
			// btnBluetooth
			// 
			this.btnBluetooth.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnBluetooth.AutoCheck = false;
			this.btnBluetooth.Checked = true;
			this.btnBluetooth.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnBluetooth.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnBluetooth.Location = new System.Drawing.Point(0, 45);
			this.btnBluetooth.Name = "btnBluetooth";
			this.btnBluetooth.Size = new System.Drawing.Size(125, 46);
			this.btnBluetooth.TabIndex = 21;
			this.btnBluetooth.TabStop = true;
			this.btnBluetooth.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnBluetooth.UseVisualStyleBackColor = true;
			// 
			// btnRFID
			// 
			this.btnRFID.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnRFID.AutoCheck = false;
			this.btnRFID.Checked = true;
			this.btnRFID.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnRFID.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnRFID.Location = new System.Drawing.Point(0, 90);
			this.btnRFID.Name = "btnRFID";
			this.btnRFID.Size = new System.Drawing.Size(125, 46);
			this.btnRFID.TabIndex = 22;
			this.btnRFID.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnRFID.UseVisualStyleBackColor = true;
			// 
			// btnCamera
			// 
			this.btnCamera.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnCamera.AutoCheck = false;
			this.btnCamera.Checked = true;
			this.btnCamera.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnCamera.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnCamera.Location = new System.Drawing.Point(0, 135);
			this.btnCamera.Name = "btnCamera";
			this.btnCamera.Size = new System.Drawing.Size(125, 46);
			this.btnCamera.TabIndex = 23;
			this.btnCamera.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnCamera.UseVisualStyleBackColor = true;
			// 
			// btnGPS
			// 
			this.btnGPS.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnGPS.AutoCheck = false;
			this.btnGPS.Checked = true;
			this.btnGPS.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnGPS.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnGPS.Location = new System.Drawing.Point(0, 180);
			this.btnGPS.Name = "btnGPS";
			this.btnGPS.Size = new System.Drawing.Size(125, 46);
			this.btnGPS.TabIndex = 24;
			this.btnGPS.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnGPS.UseVisualStyleBackColor = true;
			// 
			// btnDisplay
			// 
			this.btnDisplay.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnDisplay.AutoCheck = false;
			this.btnDisplay.Checked = true;
			this.btnDisplay.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnDisplay.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnDisplay.Location = new System.Drawing.Point(0, 225);
			this.btnDisplay.Name = "btnDisplay";
			this.btnDisplay.Size = new System.Drawing.Size(125, 46);
			this.btnDisplay.TabIndex = 25;
			this.btnDisplay.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnDisplay.UseVisualStyleBackColor = true;
			// 
			// btnSpeak
			// 
			this.btnSpeak.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnSpeak.AutoCheck = false;
			this.btnSpeak.Checked = true;
			this.btnSpeak.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnSpeak.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnSpeak.Location = new System.Drawing.Point(0, 270);
			this.btnSpeak.Name = "btnSpeak";
			this.btnSpeak.Size = new System.Drawing.Size(125, 46);
			this.btnSpeak.TabIndex = 26;
			this.btnSpeak.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnSpeak.UseVisualStyleBackColor = true;
			// 
			// btnVolume
			// 
			this.btnVolume.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnVolume.AutoCheck = false;
			this.btnVolume.Checked = true;
			this.btnVolume.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnVolume.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnVolume.Location = new System.Drawing.Point(0, 317);
			this.btnVolume.Name = "btnVolume";
			this.btnVolume.Size = new System.Drawing.Size(125, 46);
			this.btnVolume.TabIndex = 27;
			this.btnVolume.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnVolume.UseVisualStyleBackColor = true;
			// 
			// btnLCD
			// 
			this.btnLCD.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnLCD.AutoCheck = false;
			this.btnLCD.Checked = true;
			this.btnLCD.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnLCD.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnLCD.Location = new System.Drawing.Point(0, 362);
			this.btnLCD.Name = "btnLCD";
			this.btnLCD.Size = new System.Drawing.Size(125, 46);
			this.btnLCD.TabIndex = 28;
			this.btnLCD.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnLCD.UseVisualStyleBackColor = true;
			// 
			// Update
			// 
			this.Update.Interval = 2000;
			this.Update.Tick += new System.EventHandler(this.Update_Tick);
			// 
			// CheckDeviceTimer
			// 
			this.CheckDeviceTimer.Tick += new System.EventHandler(this.CheckDeviceTimer_Tick);
			// 
			// CheckDeviceError
			// 
			this.CheckDeviceError.Tick += new System.EventHandler(this.CheckDeviceError_Tick);
			// 
			// btnGSensor
			// 
			this.btnGSensor.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnGSensor.AutoCheck = false;
			this.btnGSensor.Checked = true;
			this.btnGSensor.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnGSensor.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnGSensor.Location = new System.Drawing.Point(1, 225);
			this.btnGSensor.Name = "btnGSensor";
			this.btnGSensor.Size = new System.Drawing.Size(125, 46);
			this.btnGSensor.TabIndex = 29;
			this.btnGSensor.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnGSensor.UseVisualStyleBackColor = true;
			// 
			// timer3
			// 
			this.timer3.Interval = 3000;
			this.timer3.Tick += new System.EventHandler(this.timer3_Tick);
			// 
			// btnBridgeBattery
			// 
			this.btnBridgeBattery.Appearance = System.Windows.Forms.Appearance.Button;
			this.btnBridgeBattery.AutoCheck = false;
			this.btnBridgeBattery.Checked = true;
			this.btnBridgeBattery.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(192)), ((System.Byte)(192)));
			this.btnBridgeBattery.FlatAppearance.CheckedBackColor = System.Drawing.Color.OrangeRed;
			this.btnBridgeBattery.Location = new System.Drawing.Point(0, 398);
			this.btnBridgeBattery.Name = "btnBridgeBattery";
			this.btnBridgeBattery.Size = new System.Drawing.Size(125, 46);
			this.btnBridgeBattery.TabIndex = 30;
			this.btnBridgeBattery.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
			this.btnBridgeBattery.UseVisualStyleBackColor = true;
			// 
			// pictureBox4
			// 
			this.pictureBox4.Cursor = System.Windows.Forms.Cursors.PanEast;
			this.pictureBox4.Location = new System.Drawing.Point(56, 329);
			this.pictureBox4.Name = "pictureBox4";
			this.pictureBox4.Size = new System.Drawing.Size(19, 18);
			this.pictureBox4.TabIndex = 13;
			this.pictureBox4.TabStop = false;
			this.pictureBox4.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pictureBox4_MouseDown);
			this.pictureBox4.MouseUp += new System.Windows.Forms.MouseEventHandler(this.pictureBox4_MouseUp);
			// 
			// pictureBox3
			// 
			this.pictureBox3.Cursor = System.Windows.Forms.Cursors.PanWest;
			this.pictureBox3.Location = new System.Drawing.Point(12, 329);
			this.pictureBox3.Name = "pictureBox3";
			this.pictureBox3.Size = new System.Drawing.Size(21, 18);
			this.pictureBox3.TabIndex = 12;
			this.pictureBox3.TabStop = false;
			this.pictureBox3.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pictureBox3_MouseDown);
			this.pictureBox3.MouseUp += new System.Windows.Forms.MouseEventHandler(this.pictureBox3_MouseUp);
			// 
			// pictureBox2
			// 
			this.pictureBox2.Cursor = System.Windows.Forms.Cursors.PanEast;
			this.pictureBox2.Location = new System.Drawing.Point(56, 372);
			this.pictureBox2.Name = "pictureBox2";
			this.pictureBox2.Size = new System.Drawing.Size(19, 20);
			this.pictureBox2.TabIndex = 11;
			this.pictureBox2.TabStop = false;
			this.pictureBox2.Click += new System.EventHandler(this.pictureBox2_Click);
			// 
			// pictureBox1
			// 
			this.pictureBox1.Cursor = System.Windows.Forms.Cursors.PanWest;
			this.pictureBox1.Location = new System.Drawing.Point(13, 373);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(19, 18);
			this.pictureBox1.TabIndex = 10;
			this.pictureBox1.TabStop = false;
			this.pictureBox1.Click += new System.EventHandler(this.pictureBox1_Click);
			// 
			// CloseMainForm
			// 
			this.CloseMainForm.Interval = 2000;
			this.CloseMainForm.Tick += new System.EventHandler(this.CloseMainForm_Tick);
			// 
			// Menu
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(126, 500);
			this.ControlBox = false;
			this.Controls.Add(this.btnBridgeBattery);
			this.Controls.Add(this.btnGSensor);
			this.Controls.Add(this.btnSpeak);
			this.Controls.Add(this.btnDisplay);
			this.Controls.Add(this.btnGPS);
			this.Controls.Add(this.btnCamera);
			this.Controls.Add(this.btnRFID);
			this.Controls.Add(this.btnBluetooth);
			this.Controls.Add(this.btnWLAN);
			this.Controls.Add(this.pictureBox4);
			this.Controls.Add(this.pictureBox3);
			this.Controls.Add(this.pictureBox2);
			this.Controls.Add(this.pictureBox1);
			this.Controls.Add(this.btnBarcode);
			this.Controls.Add(this.btnVolume);
			this.Controls.Add(this.btnLCD);
			this.DoubleBuffered = true;
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.KeyPreview = true;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "Menu";
			this.Opacity = 0;
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Text = "Menu";
			this.TopMost = true;
			this.TransparencyKey = System.Drawing.SystemColors.Control;
			this.Load += new System.EventHandler(this.Menu_Load);
			((System.ComponentModel.ISupportInitialize)(this.eventLog1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.eventLog2)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox4)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox3)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		#region MainForm
		/// <summary>
		/// Blocks the calling thread through several polling loops before the form is shown. The
		/// order matters: ExecuteCommand needs a running service, and the logs are bound only after
		/// the server log exists.
		/// </summary>
		public Menu()
		{
			InitializeComponent();						
			// Sets WebCamFunction from the count of running processes that share this process's
			// name.
			PrevInstance();

			OpenAdu();

			serviceController1.ServiceName="PowerBiosServer";

			// Polls every 5 s with no limit. Refresh is needed because ServiceController caches
			// Status until it is refreshed.
			while(serviceController1.Status!=ServiceControllerStatus.Running)
			{
				System.Threading.Thread.Sleep(5000);
				serviceController1.Refresh();
			}

			try
			{
				// Also polls with no limit. If checking for the log throws, for example for lack
				// of rights, the process ends after the message box.
				while(System.Diagnostics.EventLog.Exists("PowerBiosServerLog")==false)
				{
				System.Threading.Thread.Sleep(5000);
				}
			}
			catch(Exception)
			{
				MessageBox.Show("Can not access event log, it may be caused by guest user account login with limited access right. In order to work around this problem, please login in using standard user account.","Popup Menu");
				Application.Exit();
				// Application.Exit ends no message loop yet: end the process before the waits below.
				Environment.Exit(0);
			}

			// eventLog1 is the inbound channel whose new entries drive the panel through
			// EntryWritten.
			eventLog1.Log="OutLog";
			eventLog1.Source="PowerBIOSServer_Out";
			
			// eventLog2 receives the GSensor handshake entries and is polled during startup.
			eventLog2.Log="PowerBiosServerLog";
			eventLog2.Source="PowerBiosServerSource";
			
			// Custom service commands must lie in 128–255. After this one, the loop below retries
			// every 3 s until eventLog2 holds at least one entry.
			serviceController1.ExecuteCommand(128);

			while(StartWMI!=true)
			{
				System.Threading.Thread.Sleep(3000);
				OpenWMI();
			}

			Microsoft.Win32.SystemEvents.PowerModeChanged += new Microsoft.Win32.PowerModeChangedEventHandler(powerModeChanged);	
			
			// InitDevice sets FormWidth and FormHeight to 130×550 before the first query. Enabling
			// the timer sends the exist and status queries after 100 ms.
			InitDevice();
			CheckDeviceTimer.Enabled=true;

			BatteryStatus1 BatteryCheck = new BatteryStatus1();		
		}
		
		/// <summary>
		/// Reacts to resume and power-status changes. Only the resume branch reschedules the device
		/// query.
		/// </summary>
		private void powerModeChanged(object sender,Microsoft.Win32.PowerModeChangedEventArgs e)
		{
			switch(e.Mode)
			{			

				case Microsoft.Win32.PowerModes.Resume:
					// WaitForStatus has no timeout here, so the handler waits for however long the
					// service takes to come back.
					serviceController1.WaitForStatus(ServiceControllerStatus.Running);
					System.Threading.Thread.Sleep(3000);					

					// After resume the G-sensor is assumed to be on and its image is reset to
					// match.
					GSensor.Status=1;
					btnGSensor.Image = this.GSensor._picture1;
					CheckDeviceTimer.Enabled=true;					
					break;

				case Microsoft.Win32.PowerModes.StatusChange:
					// Reads SystemInformation.PowerStatus through reflection, by property index:
					// index 0 is compared as text with "Online", and index 3 is parsed as a
					// double.
					Type PowerStatusType = typeof(PowerStatus);
					PropertyInfo[] PS = PowerStatusType.GetProperties();
					object pro = PS[0].GetValue(SystemInformation.PowerStatus,null);
					
					if(pro.ToString()=="Online")
					{
						_BatteryLow.Hide();
						BatteryLow2=false;
					}
					
					pro = PS[3].GetValue(SystemInformation.PowerStatus,null);
					String BatteryLifeShow=pro.ToString();
					double BatteryLifeShow1=Convert.ToDouble(BatteryLifeShow);
					
					
					// Any value above 0.03 hides the low-battery popup and clears its pending
					// flag.
					if(BatteryLifeShow1>0.03)
					{
						_BatteryLow.Hide();
						BatteryLow2=false;
					}
					break;

			}

		}

		/// <summary>
		/// Retries once a second until OpenRaisingEvents succeeds; the Load event does not finish
		/// until then. The tray icon appears only afterwards.
		/// </summary>
		private void Menu_Load(object sender, System.EventArgs e)
		{
						
			while(EventLogOK!=true)
			{
				System.Threading.Thread.Sleep(1000);				
				OpenRaisingEvents();
			}
			
			notifyIcon1.Visible=true;
		}

		public void eventLog1_EntryWritten(object sender, System.Diagnostics.EntryWrittenEventArgs e) 
		{
			// Mono's EventLog ignores SynchronizingObject; this hands the entry to the form's
			// thread as Windows does.
			if(InvokeRequired)
			{
				BeginInvoke(new System.Diagnostics.EntryWrittenEventHandler(eventLog1_EntryWritten), sender, e);
				return;
			}
			try
			{
				String message;
				message = e.Entry.Message; 
				// Entries have the form "CODE^VALUE". An entry with no '^' makes strArray[1]
				// throw, and a non-numeric value makes Convert throw; the empty catch at the end
				// drops either one silently.
				strArray = message.Split('^');

				if(strArray[0]=="Arg001")
				{
					p1=Convert.ToInt32(strArray[1]);
					switch(p1)
					{
						// Codes 253 and 221–223 call this class's Show. It slides the panel out
						// when hidden and starts retracting it when already out.
						case 253:			//display window
							Show();								
							break;					

						// Swaps between the zoom and page popups without activating them, so
						// keystrokes still go to the active window. timer2 hides the popup after 2
						// s.
						case 244:
							if(KeyMode==0)
							{
								ShowWindow(_zoom.Handle,4);
								timer2.Start();
								KeyMode=1;
							}
							else
							{
								ShowWindow(_page.Handle,4);
								timer2.Start();
								KeyMode=0;
							}
							break;

						case 250:			//page up

							SendKeys.Send("{PGUP}");
							break;
						case 251:			//page down

							SendKeys.Send("{PGDN}");
							break;

						// Key down starts counting 200 ms ticks. CameraTimer_Tick sends "33" on
						// every tick once the count passes 10.
						case 198:			//webcam			

							if(WebCamFunction==true)
							{
								CameraTimer.Start();			
							}
							break;

						case 176:			//webcam off					
							if(WebCamFunction==true)
							{
							
								// A release before the count reaches 10 (under about 2 s) sends
								// "22" if any process with the given name is running, otherwise
								// "11". At 10 or more it sends "33". Example: released after 7
								// ticks → short path.
								if(snapshot<10)
								{
									COPYDATASTRUCT mystr;
									mystr.dwData = (IntPtr)100;
									// Two characters plus the ANSI terminator make 3 bytes.
									mystr.cbData=3;
									int intIcon=0;
									System.Diagnostics.Process[] myproc;				
									myproc=System.Diagnostics.Process.GetProcessesByName("BisonCap");	
									// The loop only checks whether the array is non-empty; any
									// match sets intIcon to 1.
									foreach(System.Diagnostics.Process thisproc in myproc)
									{
										intIcon = 1;
									}
									if(intIcon==1)
									{
										int hnd=FindWindow(null,"Garnelia_Tray");
										mystr.lpData="22";
										// dwData 100 tags the payload for the receiving window.
										SendMessage(hnd,74,0,ref mystr);
									}
									else
									{
										int hndF=FindWindow(null,"Garnelia_Tray");
										mystr.lpData="11";
										SendMessage(hndF,74,0,ref mystr);
									}
								}
								else
								{									
									COPYDATASTRUCT mystr;
									mystr.dwData = (IntPtr)100;
									mystr.cbData=3;										
									mystr.lpData="33";
									int hnd=FindWindow(null,"Garnelia_Tray");
									SendMessage(hnd,74,0,ref mystr);
								}
								snapshot = 0;
								CameraTimer.Stop();
							}
							else
							{
								MessageBox.Show("Another user account had already login, webcam function was limited","PopupMenu");
							}
							break;

						// Replies to code 177 by sending command 182 to the service.
						case 177:						
							serviceController1.ExecuteCommand(182);					
							break;

						// Shows the G-sensor popup for 3 s via timer3 and turns the barcode image
						// to its off picture.
						case 182:			//gsensor status							
							_gsensor.Show();
							timer3.Start();							
							BarCode.Status=0;
							btnBarcode.Image = BarCode.Picture;
							break;

						// Sends command 208 and arms BatteryLow2, so the next Arg080 entry shows
						// the low-battery popup.
						case 183:							
							serviceController1.ExecuteCommand(208);
							BatteryLow2=true;
							break;

						// The same key pages in page mode and zooms in zoom mode.
						case 205:
							if(KeyMode==0)
							{
								SendKeys.Send("{PGUP}");
							}
							else
							{
								SendKeys.Send("^{+}");	//Zoom in HOT KEY						
							}
							break;

						case 206:
							if(KeyMode==0)
							{
								SendKeys.Send("{PGDN}");
							}
							else
							{
								SendKeys.Send("^{-}");	//Zoom out HOT KEY	
							}
							break;

						// The same toggle as code 244, but it uses Form.Show, which activates the
						// popup.
						case 207:			//LCD/CRT button
							if(KeyMode==0)
							{
								_zoom.Show();
								timer2.Start();
								KeyMode=1;
							}
							else
							{
								_page.Show();
								timer2.Start();
								KeyMode=0;
							}
							break;
						
						case 221:
							Show();
							break;
						case 222:
							Show();
							break;
						case 223:						
							Show();
							break;
					}
				}
				else if(strArray[0]=="Arg005")
				{
					// Bit mask of devices. For example, 0x13 = camera (0x1) + WLAN (0x2) + GPS
					// (0x10), so those three show their on pictures and the rest show off.
					DeviceExist = Convert.ToInt32(strArray[1]);
					
					// The value 8 means "not ready": re-enable the query timer and leave the
					// images untouched.
					if(DeviceExist==8)
					{
						CheckDeviceTimer.Enabled=true;
						return;
					}
					
					if((DeviceExist&0x2)==0x2)//wlan
					{
						WLan.Status = 1;
					}
					else
					{
						WLan.Status = 0;
					}
					btnWLAN.Image = WLan.Picture;

					if((DeviceExist&0x4)==0x4)//bluetooth
					{
						BT.Status = 1;
					}
					else
					{
						BT.Status = 0;
					}
					btnBluetooth.Image = BT.Picture;

					if((DeviceExist&0x1)==0x1)//camera
					{
						Camera.Status = 1;
					}
					else
					{
						Camera.Status = 0;
					}
					btnCamera.Image = Camera.Picture;

					if((DeviceExist&0x40)==0x40)//rfid
					{
						RFID.Status = 1;
					}
					else
					{
						RFID.Status = 0;
					}
					btnRFID.Image = RFID.Picture;

					if((DeviceExist&0x10)==0x10)//gps
					{
						GPS.Status = 1;
					}
					else
					{
						GPS.Status = 0;
					}
					btnGPS.Image = GPS.Picture;

					if((DeviceExist&0x80)==0x80)//barcode
					{
						BarCode.Status = 1;
					}
					else
					{
						BarCode.Status = 0;
					}
					btnBarcode.Image = BarCode.Picture;
				}// Check device_exist end.

				else if(strArray[0]=="Arg006")
				{
					// Bit mask using the same bits as Arg005; a clear bit disables that device's
					// button. Nothing in this file sets Enabled back to true.
					DeviceStatus = Convert.ToInt32(strArray[1]);
					
					if(DeviceStatus==8)
					{
						CheckDeviceTimer.Enabled=true;
						return;
					}

					if((DeviceStatus&0x2)!=0x2)//wlan
					{						
						btnWLAN.Enabled = false;
					}

					if((DeviceStatus&0x4)!=0x4)//bluetooth
					{					
						btnBluetooth.Enabled = false;
					}

					if((DeviceStatus&0x1)!=0x1)//camera
					{					
						btnCamera.Enabled = false;
					}

					if((DeviceStatus&0x10)!=0x10)//gps
					{					
						btnGPS.Enabled = false;
					}

					// RFID and barcode share the row at y=500. An unavailable one is parked at
					// x=140, outside the 130-px form, so the other one shows in that row.
					if((DeviceStatus&0x40)!=0x40)//rfid
					{					
						btnRFID.Enabled = false;
						btnRFID.Size = new Size(125,50);
						btnRFID.Location = new System.Drawing.Point(140,500);
					}
					else
					{
						btnRFID.Size = new Size(125,50);
						btnRFID.Location = new System.Drawing.Point(0,500);
					}

					if((DeviceStatus&0x80)!=0x80)//barcode
					{					
						btnBarcode.Enabled = false;
						btnBarcode.Size = new Size(125,50);
						btnBarcode.Location = new System.Drawing.Point(140,500);
					}
					else
					{
						btnBarcode.Size = new Size(125,50);
						btnBarcode.Location = new System.Drawing.Point(0,500);
					}
					// 0xd0 covers GPS, RFID and barcode, and 0xc0 covers only the last two.
					// Example: 0x17 & 0xd0 = 0x10, and 0x17 & 0xc0 = 0, so the height becomes 500
					// and the bottom row is clipped. Otherwise the height stays 550.
					if((DeviceStatus&0xd0)==0x0)
					{
						Size = new System.Drawing.Size(130, 450);
						FormHeight = Height;
						FormWidth = Width;
					}
					else if((DeviceStatus&0xc0)==0x0)
					{
						Size = new System.Drawing.Size(130, 500);
						FormHeight = Height;
						FormWidth = Width;
					}
				}

				else if(strArray[0]=="Arg018")
				{
					// The reply must agree with the local G-sensor status ("8" with 0, "1" with
					// 1). Any mismatch triggers one resend of the last toggle.
					if(strArray[1] == "8" && this.GSensor.Status == 0)							//GSensor off status(0)
					{
						btnGSensor.Image = this.GSensor._picture0;
					}
					else if(strArray[1] == "1" && this.GSensor.Status == 1)						//GSensor on status(1)						   	
					{
						btnGSensor.Image = GSensor._picture1;
					}
					else																		//status error
					{
						CheckDeviceError.Enabled=true;											//Error!!! synchronizing....
					}
				}
				else if(strArray[0]=="Arg080")
				{
					// The 200 ms pause runs on the handler's thread before the low-battery popup
					// is shown.
					if(BatteryLow2==true)
					{
						System.Threading.Thread.Sleep(200);
						_BatteryLow.Show();
						BatteryLow2=false;
					}

					// The status popup shown here closes 2 s later through timer2.
					if(CheckBattery==true)
					{
						_BatteryStatus.Show();
						_BatteryStatus.Refresh();
						timer2.Start();
						CheckBattery=false;
					}
				}

				else if(strArray[0]=="Arg002")
				{
					// Arg002 through Arg017 all behave the same way: any value other than "1"
					// triggers one resend of the command in DeviceName.
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg003")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg008")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg009")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg010")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg011")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg014")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg015")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg016")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg017")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg012")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				else if(strArray[0]=="Arg013")
				{
					if(strArray[1]!="1")
					{
						CheckDeviceError.Enabled=true;
					}
				}
				
			}
			catch
			{}
		}
		
		#region Animation
		/// <summary>
		/// Toggles the panel. When hidden it positions the form and starts the slide out, the
		/// refresh timer and the inactivity countdown. When fully out (state disappearing) it
		/// starts the slide back and stops both timers. While still appearing it only resets the
		/// counters.
		/// </summary>
		public void Show()
		{
			this.TopMost=true;
			nVisibleEvents=5;
			WorkAreaRectangle = Screen.GetWorkingArea(WorkAreaRectangle);
	
			nIncrementShow = 10;

			ShowCount=0;

			switch(taskbarState)
			{
				case TaskbarStates.hidden:	
				
					taskbarState = TaskbarStates.appearing;						
					// Starts at zero width on the right edge, centred vertically. Example: a work
					// area 740 high with FormHeight 550 gives a top of (740−550)/2 = 95.
					this.SetBounds(WorkAreaRectangle.Right, ((WorkAreaRectangle.Height-FormHeight)/2), 0, FormHeight);
					timer1.Enabled = true;					
					Update.Start();
					CloseMainForm.Start();
					CloseMainFormUse=3;
					ShowWindow(this.Handle,4);
					break;
				case TaskbarStates.disappearing:
					timer1.Start();	
					Update.Enabled=false;
					CloseMainForm.Stop();
					break;
			}
		}

		/// <summary>
		/// Stops the animation and hides the form immediately, with no slide.
		/// </summary>
		public void Hide()
		{
			if(taskbarState!=TaskbarStates.hidden)
			{
				timer1.Stop();
				taskbarState=TaskbarStates.hidden;
				base.Hide();
			}
		}


		/// <summary>
		/// Runs every 10 ms. Each appearing step moves the form 10 px left at full width. Example:
		/// with FormWidth 130, 13 ticks bring the left edge to Right−130. The panel then stays out
		/// until Show restarts the timer. Each disappearing step moves it 10 px right and narrows
		/// it, and after 13 ticks it is hidden.
		/// </summary>
		private void timer1_Tick(object sender, System.EventArgs e)
		{
			switch(taskbarState)
			{
				case TaskbarStates.appearing:
					if(ShowMainFormUse<FormWidth)
					{
						Opacity=0.9;
						this.SetBounds(this.Left-nIncrementShow, ((WorkAreaRectangle.Height-FormHeight)/2), FormWidth, FormHeight);
						ShowCount++;
						ShowMainFormUse += nIncrementShow;
					}
					else
					{
						timer1.Stop();
						
						// Restores the full height, then switches the state so that the next Show
						// retracts the panel.
						this.Height = FormHeight;
				
						taskbarState=TaskbarStates.disappearing;
						Mode=1;
						ShowMainFormUse=0;										
					}
					break;

				case TaskbarStates.disappearing:

					if(ShowMainFormUse<FormWidth)
					{
						this.SetBounds(this.Left + nIncrementShow, ((WorkAreaRectangle.Height-FormHeight)/2), this.Width-nIncrementShow, FormHeight);
 				        ShowMainFormUse += nIncrementShow;
					}
					else
					{
						// Hide already sets the hidden state; the lines after it repeat that and
						// reset the counter.
						Hide();
						timer1.Stop();
						taskbarState=TaskbarStates.hidden;
						Mode=0;
						ShowMainFormUse=0;
					}
					break;
			}
		}
		#endregion
		

		/// <summary>
		/// Builds a single column of 50-px rows from top to bottom: LCD 0, volume 50, speaker 100,
		/// display 150, battery 200, WLAN 250, BT 300, camera 350, G-sensor 400, GPS 450, RFID and
		/// barcode 500. Eleven rows explain the 550 height.
		/// </summary>
		private void InitDevice()
		{			
	
			Size = new System.Drawing.Size(130, 550);
			FormHeight = Height;
			FormWidth = Width;

			//GSensor Main Form		
			_gsensor.Size=new Size(415,104);
			//LCD/CRT Main Form
			_page.Size=new Size(130,72);

			//LCD Change Main Form
			_zoom.Size=new Size(130,72);
			
			//Battery Check Form
			_BatteryStatus.Size=new Size(170,85);
			_BatteryLow.Size=new Size(170,85);

			WLan._picture1 = ICon.Properties.Resources.wlanon;
			WLan._picture0 = ICon.Properties.Resources.wlanoff;
			WLan.Status=0;
			btnWLAN.Image = WLan.Picture;			
			btnWLAN.Size = new Size(125,50);
			btnWLAN.Location = new System.Drawing.Point(0,250);

			BT._picture1 = ICon.Properties.Resources.blueon;
			BT._picture0 = ICon.Properties.Resources.blueoff;
			BT.Status=0;
			btnBluetooth.Image = BT.Picture;			
			btnBluetooth.Size = new Size(125,50);
			btnBluetooth.Location = new System.Drawing.Point(0,300);

			RFID._picture1 = ICon.Properties.Resources.rfidon;
			RFID._picture0 = ICon.Properties.Resources.rfidoff;
			RFID.Status=0;
			btnRFID.Image = RFID.Picture;			
			btnRFID.Size = new Size(125,50);
			btnRFID.Location = new System.Drawing.Point(0,500);

			BarCode._picture1 = ICon.Properties.Resources.barcoon;
			BarCode._picture0 = ICon.Properties.Resources.barcooff;
			btnBarcode.Size = new Size(125,50);
			btnBarcode.Location = new System.Drawing.Point(0,500);

			Camera._picture1 = ICon.Properties.Resources.camon;
			Camera._picture0 = ICon.Properties.Resources.camoff;
			Camera.Status=0;
			btnCamera.Image = Camera.Picture;
			btnCamera.Size = new Size(125,50);
			btnCamera.Location = new System.Drawing.Point(0,350);

			GPS._picture1 = ICon.Properties.Resources.gpson;
			GPS._picture0 = ICon.Properties.Resources.gpsoff;
			GPS.Status=0;
			btnGPS.Image = GPS.Picture;			
			btnGPS.Size = new Size(125,50);
			btnGPS.Location = new System.Drawing.Point(0,450);

			GSensor._picture1 = ICon.Properties.Resources.G_on;
			GSensor._picture0 = ICon.Properties.Resources.G_off;
			// The G-sensor starts as on. Arg018 replies are compared against this status.
			GSensor.Status=1;
			btnGSensor.Image = this.GSensor._picture1;			
			btnGSensor.Size = new Size(125,50);
			btnGSensor.Location = new System.Drawing.Point(0,400);

			Display._picture0 = ICon.Properties.Resources.lcd;		
			Display._picture1 = ICon.Properties.Resources.crt;
			Display._picture2 = ICon.Properties.Resources.lcdcrt;
			DisplayMode = GetDisplay();
			Display.Status = DisplayMode;
			btnDisplay.Image = Display.Picture;
			btnDisplay.Size = new Size(125,50);
			btnDisplay.Location = new System.Drawing.Point(0,150);

			Speaker._picture0 = ICon.Properties.Resources.speakeron;
			Speaker._picture1 = ICon.Properties.Resources.mute;					
			Speaker.Status = GetMute();
			btnSpeak.Image = Speaker.Picture;
			btnSpeak.Size = new Size(125,50);
			btnSpeak.Location = new System.Drawing.Point(0,100);
			
			BridgeBattery._picture0 = ICon.Properties.Resources.batterycheck;
			BridgeBattery.Status = 0;
			btnBridgeBattery.Image = this.BridgeBattery.Picture;
			btnBridgeBattery.Size = new Size(125,50);
			btnBridgeBattery.Location = new System.Drawing.Point(0,200);

			BR._picture0 = ICon.Properties.Resources.de0;			
			btnLCD.Image = BR._picture0;
			BR.Value = GetBrightness();	
			Bitmap img = new Bitmap(BR._picture0);
            Graphics g = Graphics.FromImage(img);
            // Brightness bar width: floor(level × 15.6) × 0.55. Example: level 7 → floor(109.2) =
            // 109 → 59.95 → 59 px; level 4 → 62 → 34 px.
            double w = Math.Floor(BR.Value * 15.60);
			w = w * 0.55;
			g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
			pictureBox1.Image = ICon.Properties.Resources.de00;	
			pictureBox2.Image = ICon.Properties.Resources.de01;	
			btnLCD.Image = new Bitmap(img);
			btnLCD.Size = new Size(125,50);
			btnLCD.Location = new System.Drawing.Point(0,0);

			Volume._picture0 = ICon.Properties.Resources.volumed;
			btnVolume.Image = Volume._picture0;
			Volume.Value = GetVolume();			
			img = Volume._picture0;
			g = Graphics.FromImage(img);
			// Volume bar width: floor(volume × 0.6), so 100 gives 60 px and 50 gives 30 px.
			w = Math.Floor(Volume.Value * 0.6);
			g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
			pictureBox3.Image = ICon.Properties.Resources.volumed0;
			pictureBox4.Image = ICon.Properties.Resources.volumed1;
			btnVolume.Image = new Bitmap(img);
			btnVolume.Size = new Size(125,50);
			btnVolume.Location = new System.Drawing.Point(0,50);

			pictureBox1.Size = new Size(19, 20);
			pictureBox1.Location = new System.Drawing.Point(13,12);
            pictureBox2.Size = new Size(19, 22);
			pictureBox2.Location = new System.Drawing.Point(56,12);

			pictureBox3.Size = new Size(21, 20);
			pictureBox3.Location = new System.Drawing.Point(13,62);			
			pictureBox4.Size = new Size(19, 20);
            pictureBox4.Location = new System.Drawing.Point(56,62);

			// Only the toggle buttons get this handler. Brightness and volume respond through
			// their arrow picture boxes.
			btnWLAN.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);
			btnBluetooth.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);		
			btnRFID.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);		
			btnCamera.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);		
			btnGPS.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);
			btnBarcode.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);
			btnSpeak.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);		
			btnDisplay.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);		
			btnGSensor.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);		
			btnBridgeBattery.MouseDown += new System.Windows.Forms.MouseEventHandler(this.MouseEventHandler);		
		}

		/// <summary>
		/// One 2 s shot that closes the zoom, page, G-sensor and battery status popups.
		/// </summary>
		private void timer2_Tick(object sender, System.EventArgs e)
		{
			_zoom.Hide();				
			_page.Hide();
			_gsensor.Hide();
			_BatteryStatus.Hide();
			timer2.Stop();
		}

		/// <summary>
		/// Ticks every 200 ms while the camera key is held. From the 11th tick (about 2.2 s) it
		/// sends "33" on every tick until the release stops the timer.
		/// </summary>
		private void CameraTimer_Tick(object sender, System.EventArgs e)
		{
			snapshot = snapshot + 1;
			if(snapshot>10)
			{
				COPYDATASTRUCT mystr;
				mystr.dwData = (IntPtr)100;
				mystr.cbData=3;
				mystr.lpData="33";
				int hnd=FindWindow(null,"Garnelia_Tray");
				SendMessage(hnd,74,0,ref mystr);
			}
		}
		
		/// <summary>
		/// While the right arrow is held, raises volume by 2 every 50 ms, clamps it at 100 and
		/// stops there. Example: 99 → 101 → 100.
		/// </summary>
		private void RightTimer_Tick(object sender, System.EventArgs e)
		{
			Volume.Value= Volume.Value+2;
			if(Volume.Value>100)
			{
				Volume.Value =100; 
				RightTimer.Stop();
			}
			SetVolume(Volume.Value);
			Bitmap img = new Bitmap(ICon.Properties.Resources.volumed);
			Graphics g = Graphics.FromImage(img);
			double w = Math.Floor(Volume.Value * 0.6);
			g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
			btnVolume.Image = new Bitmap(img);
		}

		/// <summary>
		/// Lowers volume by 2 per tick. Any result below 1 becomes 0 and stops the timer, so 1 → −1
		/// → 0.
		/// </summary>
		private void LeftTimer_Tick(object sender, System.EventArgs e)
		{
			Volume.Value = Volume.Value-2;
			if(Volume.Value<1)
			{
				Volume.Value =0; 
				LeftTimer.Stop();
			}
			SetVolume(Volume.Value);
			Bitmap img = new Bitmap(ICon.Properties.Resources.volumed);
			Graphics g = Graphics.FromImage(img);
			double w = Math.Floor(Volume.Value * 0.6);
			g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
			btnVolume.Image = new Bitmap(img);
		}

		/// <summary>
		/// Picks the action from the TabIndex of the active control. On-off devices flip their
		/// image first and then send the matching on or off command, recording DeviceName for a
		/// later resend. A 2 s pause follows with the wait cursor, except for the speaker.
		/// </summary>
		public void MouseEventHandler(object sender, System.Windows.Forms.MouseEventArgs e)
		{			
			CloseMainFormUse=3;

			int Index = this.ActiveControl.TabIndex;
			this.Cursor = System.Windows.Forms.Cursors.WaitCursor;
			switch(Index)
			{
				case 20:
					if(WLan.Status == 0)
					{
						WLan.Status = 1;
						btnWLAN.Image = WLan.Picture;						
						serviceController1.ExecuteCommand(130);//WLAN_ON
						DeviceName="WLan_ON";
					}
					else
					{
						WLan.Status = 0;
						btnWLAN.Image = WLan.Picture;
						serviceController1.ExecuteCommand(131);//WLAN_OFF
						DeviceName="WLan_OFF";
					}
					break;
				case 21:
					if(BT.Status == 0)
					{
						BT.Status = 1;
						btnBluetooth.Image = BT.Picture;
						serviceController1.ExecuteCommand(136);//BT_ON
						DeviceName="BT_ON";
					}
					else
					{
						BT.Status = 0;
						btnBluetooth.Image = BT.Picture;						
						serviceController1.ExecuteCommand(137);//BT_OFF
						DeviceName="BT_OFF";
					}
					break;
				case 22:
					if(RFID.Status == 0)
					{
						RFID.Status = 1;
						btnRFID.Image = RFID.Picture;						
						serviceController1.ExecuteCommand(138);//RFID_ON
						DeviceName="RFID_ON";
					}
					else
					{
						RFID.Status = 0;
						btnRFID.Image = RFID.Picture;						
						serviceController1.ExecuteCommand(139);//RFID_OFF
						DeviceName="RFID_OFF";
					}
					break;
				case 23:
					if(Camera.Status == 0)
					{
						Camera.Status = 1;
						btnCamera.Image = Camera.Picture;						
						serviceController1.ExecuteCommand(142);//Camera_ON
						DeviceName="Camera_ON";
					}
					else
					{
						// The camera-off path first sends "33" to the Garnelia_Tray window, and
						// only if FindWindow found it (non-zero handle).
						COPYDATASTRUCT mystr;
						mystr.dwData = (IntPtr)100;
						mystr.cbData=3;										
						mystr.lpData="33";
						int h=FindWindow(null,"Garnelia_Tray");
						if(h!=0)
						{
							SendMessage(h,74,0,ref mystr);
						}
						Camera.Status = 0;
						btnCamera.Image = Camera.Picture;												
						serviceController1.ExecuteCommand(143);//Camera_OFF
						DeviceName="Camera_OFF";
					}
					break;
				// Requests a battery check and arms CheckBattery, so the next Arg080 entry shows
				// the status popup.
				case 30:
					serviceController1.ExecuteCommand(208);
					CheckBattery=true;
					break;
				case 24:
					if(GPS.Status == 0)
					{
						GPS.Status = 1;
						btnGPS.Image = GPS.Picture;						
						serviceController1.ExecuteCommand(144);//GPS_ON
						DeviceName="GPS_ON";
					}
					else
					{
						GPS.Status = 0;
						btnGPS.Image = GPS.Picture;						
						serviceController1.ExecuteCommand(145);//GPS_OFF
						DeviceName="GPS_OFF";
					}
					break;
				case 5:
					if(BarCode.Status == 0)
					{
						BarCode.Status = 1;
						btnBarcode.Image = BarCode.Picture;						
						serviceController1.ExecuteCommand(140);//BarCode_ON
						DeviceName="BarCode_ON";
					}
					else
					{
						BarCode.Status = 0;
						btnBarcode.Image = BarCode.Picture;						
						serviceController1.ExecuteCommand(141);//BarCode_OFF
						DeviceName="BarCode_OFF";
					}
					break;
				// Writes "4" (turning off) or "1" (turning on) to eventLog2, sends command 160,
				// and after 100 ms sends 146. CheckDeviceError_Tick repeats the same sequence.
				case 29:					
					
					DeviceName="GSensor";
					if(this.GSensor.Status == 1)
					{
						this.GSensor.Status = 0;
						eventLog2.WriteEntry("4");
						serviceController1.ExecuteCommand(160);
						
						
					}
					else if(this.GSensor.Status == 0)
					{
						this.GSensor.Status = 1;
						eventLog2.WriteEntry("1");
						serviceController1.ExecuteCommand(160);
						
					}
					System.Threading.Thread.Sleep(100);
					serviceController1.ExecuteCommand(146);
					break;

				// The mute state changes locally; no service command is sent for it.
				case 26:
					if(Speaker.Status == 0)
					{
						Speaker.Status = 1;
						SetMute(1);
						btnSpeak.Image = Speaker.Picture;
					}
					else
					{
						Speaker.Status = 0;
						SetMute(0);
						btnSpeak.Image = Speaker.Picture;
					}
					break;
				// Cycles 0 → 1 → 2 → 0. If SetSwitch returns 99, the image keeps the old mode, but
				// DisplayMode has already advanced, so the next click continues from the new
				// value.
				case 25:
					DisplayMode = DisplayMode + 1;
					DisplayMode = DisplayMode %3;
					if(SetSwitch(DisplayMode) != 99)
					{
						Display.Status = DisplayMode;			
						btnDisplay.Image = Display.Picture;	
					}
					break;
				case 27:										
					break;
				case 28:
					break;
			}
			if(Index!=26)
			{
				System.Threading.Thread.Sleep(2000);
			}
			this.Cursor = System.Windows.Forms.Cursors.Default;
		}		

		/// <summary>
		/// Rereads the brightness first, so changes made elsewhere carry over. It steps down by 1,
		/// with 0 as the floor.
		/// </summary>
		private void pictureBox1_Click(object sender, System.EventArgs e)
		{			
			CloseMainFormUse=3;

			BR.Value = GetBrightness();
			BR.Value = BR.Value-1;
			if(BR.Value<1)
			{
				BR.Value = 0;
			}
			SetBrightness(BR.Value);

			Bitmap img = new Bitmap(BR._picture0);
			Graphics g = Graphics.FromImage(img);
			double w = Math.Floor(BR.Value * 15.60);
			w = w * 0.55;
			g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
			btnLCD.Image = new Bitmap(img);			
		}

		/// <summary>
		/// Steps brightness up by 1, with 7 as the ceiling. The bar is redrawn with the same
		/// formula as in InitDevice.
		/// </summary>
		private void pictureBox2_Click(object sender, System.EventArgs e)
		{			

			CloseMainFormUse=3;
			BR.Value = GetBrightness();
			BR.Value = BR.Value+1;
			if(BR.Value>7)
			{
				BR.Value = 7;
			}
			SetBrightness(BR.Value);
					
			Bitmap img = new Bitmap(BR._picture0);
			Graphics g = Graphics.FromImage(img);
			double w = Math.Floor(BR.Value * 15.60);
			w = w * 0.55;
			g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
			btnLCD.Image = new Bitmap(img);
		}

		/// <summary>
		/// Press applies one immediate −1 step from the current system volume. LeftTimer then
		/// continues in steps of 2 until MouseUp.
		/// </summary>
		private void pictureBox3_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{			
			CloseMainFormUse=3;

			Volume.Value = GetVolume();
			Volume.Value = Volume.Value-1;
			if(Volume.Value<1)
			{
				Volume.Value = 0; 
				LeftTimer.Stop();
			}
			SetVolume(Volume.Value);
			Bitmap img = new Bitmap(ICon.Properties.Resources.volumed);
			Graphics g = Graphics.FromImage(img);
			double w = Math.Floor(Volume.Value * 0.6);
			g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
			btnVolume.Image = new Bitmap(img);
			LeftTimer.Start();
		}

		/// <summary>
		/// Releasing the arrow ends the repeat; the countdown reset keeps the panel open.
		/// </summary>
		private void pictureBox3_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{			
			CloseMainFormUse=3;

			LeftTimer.Stop();
		}

		/// <summary>
		/// The mirror of the left arrow: +1 right away, then RightTimer adds 2 every 50 ms until
		/// release or 100.
		/// </summary>
		private void pictureBox4_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{			
			CloseMainFormUse=3;

			Volume.Value = GetVolume();
			Volume.Value = Volume.Value+1;
			if(Volume.Value>100)
			{
				Volume.Value =100; 
				RightTimer.Stop();
			}
			SetVolume(Volume.Value);
			Bitmap img = new Bitmap(ICon.Properties.Resources.volumed);
			Graphics g = Graphics.FromImage(img);
			double w = Math.Floor(Volume.Value * 0.6);
			g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
			btnVolume.Image = new Bitmap(img);
			RightTimer.Start();
		}

		private void pictureBox4_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{			
			CloseMainFormUse=3;

			RightTimer.Stop();
		}

		/// <summary>
		/// Errors from any native call are swallowed, and the remaining refreshes in that tick are
		/// skipped.
		/// </summary>
		private void Update_Tick(object sender, System.EventArgs e)
		{			
			try
			{
				DisplayMode = GetDisplay();
				Display.Status = DisplayMode;			
				btnDisplay.Image = Display.Picture;	
				Speaker.Status = GetMute();
				btnSpeak.Image = Speaker.Picture;
				Volume.Value = GetVolume();			
				Bitmap img = new Bitmap(ICon.Properties.Resources.volumed);
				Graphics g = Graphics.FromImage(img);
				double w = Math.Floor(Volume.Value * 0.6);
				g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
				g.Dispose();
				// Each tick's images replace the last tick's: free those and the drawing copies.
				Image shown = btnVolume.Image;
				btnVolume.Image = new Bitmap(img);
				shown.Dispose();
				img.Dispose();
				BR.Value = GetBrightness();	
				img = new Bitmap(BR._picture0);
				g = Graphics.FromImage(img);
				w = Math.Floor(BR.Value * 15.60);
				w = w * 0.55;
				g.FillRectangle(Brushes.LightSeaGreen,12,31,(int)w,7);
				g.Dispose();
				shown = btnLCD.Image;
				btnLCD.Image = new Bitmap(img);
				shown.Dispose();
				img.Dispose();
			}
			catch
			{
			}
		}	

		/// <summary>
		/// GetUpperBound(0) &gt; 0 means at least two processes share this name, this one included.
		/// </summary>
		public void PrevInstance()
		{
			string proName = System.Diagnostics.Process.GetCurrentProcess().ProcessName;
			if (System.Diagnostics.Process.GetProcessesByName(proName).GetUpperBound(0) > 0)
			{
				WebCamFunction=false;
			}
			else
			{
				WebCamFunction=true;
			}	
		}

		private void CheckDeviceTimer_Tick(object sender, System.EventArgs e)
		{
			CheckDeviceStatus();
			CheckDeviceTimer.Enabled = false;
		}

		/// <summary>
		/// The 500 ms pause separates the exist query (133) from the status query (134) and blocks
		/// the UI thread meanwhile.
		/// </summary>
		public void CheckDeviceStatus()
		{			
			serviceController1.ExecuteCommand(133);//SEND_EXIST
			System.Threading.Thread.Sleep(500);			
			serviceController1.ExecuteCommand(134);//SEND_STATUS
		}

		/// <summary>
		/// Success requires both writing the test entry and enabling EntryWritten; if either
		/// throws, Menu_Load tries again.
		/// </summary>
		private void OpenRaisingEvents()
		{
			try
			{
				eventLog1.WriteEntry("Hotkey Start");				
				eventLog1.EnableRaisingEvents = true;
				EventLogOK=true;
			}
			catch
			{
				EventLogOK=false;
			}
		}

		/// <summary>
		/// An empty log keeps the constructor waiting. If reading the entries throws, the whole log
		/// is cleared before the next attempt.
		/// </summary>
		private void OpenWMI()
		{
			try
			{
				if(eventLog2.Entries.Count == 0)
				{
					StartWMI=false;
				}
				else
				{
					StartWMI=true;
				}
			}
			catch
			{
				eventLog2.Clear();
				StartWMI=false;
			}
		}

		/// <summary>
		/// Replays only the last recorded toggle. An empty or unmatched DeviceName sends nothing,
		/// and the timer still disables itself.
		/// </summary>
		private void CheckDeviceError_Tick(object sender, System.EventArgs e)
		{
			if(DeviceName=="WLan_ON")
			{
				serviceController1.ExecuteCommand(130);//WLan_ON
			}
			else if(DeviceName=="WLan_OFF")
			{
				serviceController1.ExecuteCommand(131);//WLan_OFF
			}
			else if(DeviceName=="BT_ON")
			{
				serviceController1.ExecuteCommand(136);//BT_ON
			}
			else if(DeviceName=="BT_OFF")
			{
				serviceController1.ExecuteCommand(137);//BT_OFF
			}
			else if(DeviceName=="RFID_ON")
			{
				serviceController1.ExecuteCommand(138);//RFID_ON
			}
			else if(DeviceName=="RFID_OFF")
			{
				serviceController1.ExecuteCommand(139);//RFID_OFF
			}
			else if(DeviceName=="Camera_ON")
			{
				serviceController1.ExecuteCommand(142);//Camera_ON
			}
			else if(DeviceName=="Camera_OFF")
			{
				serviceController1.ExecuteCommand(143);//Camera_OFF
			}
			else if(DeviceName=="GPS_ON")
			{
				serviceController1.ExecuteCommand(144);//GPS_ON
			}
			else if(DeviceName=="GPS_OFF")
			{
				serviceController1.ExecuteCommand(145);//GPS_OFF
			}
			else if(DeviceName=="BarCode_ON")
			{
				serviceController1.ExecuteCommand(140);//BarCode_ON
			}
			else if(DeviceName=="BarCode_OFF")
			{
				serviceController1.ExecuteCommand(141);//BarCode_OFF
			}
			else if(DeviceName=="GSensor")
			{
				if(this.GSensor.Status == 0)
				{
					eventLog2.WriteEntry("4");
					serviceController1.ExecuteCommand(160);
				}
				else
				{
					eventLog2.WriteEntry("1");
					serviceController1.ExecuteCommand(160);
				}
				System.Threading.Thread.Sleep(100);
				serviceController1.ExecuteCommand(146);
			}
			CheckDeviceError.Enabled=false;
		}

		/// <summary>
		/// Double-clicking the tray icon toggles the panel the same way the show key codes do.
		/// </summary>
		private void notifyIcon1_MouseDoubleClick(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			Show();
		}

		/// <summary>
		/// One 3 s shot that closes the G-sensor popup opened by code 182.
		/// </summary>
		private void timer3_Tick(object sender, System.EventArgs e)
		{
			_gsensor.Hide();					
			timer3.Stop();
		}
		#endregion

		#region Filter Messages
		/// <summary>
		/// Replaces WM_SYSCOMMAND and WM_DESTROY with WM_NULL before the base handler sees them.
		/// System-menu commands such as Alt+F4 close therefore have no effect.
		/// </summary>
		protected override void WndProc(ref Message m)
		{ 
			if(m.Msg == 0x0112 || m.Msg == 0x0002) //WM_SYSCOMMAND, WM_DESTROY
			{  
				m.Msg = 0x0000;
			}
			base.WndProc(ref m);
		}
		#endregion

		/// <summary>
		/// After three 2 s ticks with no interaction, calls Show. Because the panel is out by then,
		/// that starts the slide back.
		/// </summary>
		private void CloseMainForm_Tick(object sender, System.EventArgs e)
		{
			CloseMainFormUse--;
			if(CloseMainFormUse<=0)
			{
				Show();
				CloseMainForm.Stop();
			}
		}

	}
}
