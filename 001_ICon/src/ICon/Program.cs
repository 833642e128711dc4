/*
 * Starts the message loop with a new Menu form as the main window.
 */
using System.Windows.Forms;

namespace ICon
{
	internal static class Program
	{
		private static void Main()
		{
			Application.Run(new Menu());
		}
	}
}
