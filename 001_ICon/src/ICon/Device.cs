using System.Drawing;

namespace ICon
{
	/// <summary>
	/// One device of the panel: its Status (0 off, 1 on; the display's mode 0 LCD, 1 CRT, 2
	/// both; the speaker's 1 muted), its Value (brightness, volume) and a picture for each status.
	/// </summary>
	public class Device
	{
		public readonly string Name;
		public int Status;
		public int Value;
		public Bitmap _picture0;
		public Bitmap _picture1;
		public Bitmap _picture2;

		public Device(string name)
		{
			Name = name;
		}

		/// <summary>
		/// The picture of the current Status.
		/// </summary>
		public Bitmap Picture
		{
			get
			{
				switch(Status)
				{
					case 1:
						return _picture1;
					case 2:
						return _picture2;
					default:
						return _picture0;
				}
			}
		}
	}
}
