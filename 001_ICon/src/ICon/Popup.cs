using System.Drawing;
using System.Windows.Forms;

namespace ICon
{
	/// <summary>
	/// The pop-ups that Menu shows and sizes: borderless, top-most, not in the taskbar, with one
	/// label saying what they show.
	/// </summary>
	public class Popup : System.Windows.Forms.Form
	{
		public Popup(string text)
		{
			this.FormBorderStyle = FormBorderStyle.None;
			this.TopMost = true;
			this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.CenterScreen;
			this.Controls.Add(new Label { Text = text, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
		}
	}

	public class Page : Popup
	{
		public Page() : base("Page keys") { }
	}

	public class Zoom : Popup
	{
		public Zoom() : base("Zoom keys") { }
	}

	public class GSensor : Popup
	{
		public GSensor() : base("G-sensor") { }
	}

	public class BatteryStatus1 : Popup
	{
		public BatteryStatus1() : base("Bridge battery charge") { }
	}

	public class BatteryLow : Popup
	{
		public BatteryLow() : base("Battery low") { }
	}
}
