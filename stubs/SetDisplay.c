/* Stand-in for the tablet's display switch SetDisplay.dll: keeps the output mode that is set
 * (0 LCD, 1 CRT, 2 both) and answers it back; another mode is refused with 99. */
static int display;

int GetDisplay(void) { return display; }

int SetSwitch(int mode)
{
	if (mode < 0 || mode > 2)
		return 99;
	display = mode;
	return mode;
}
