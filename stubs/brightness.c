/* Stand-in for the tablet's display driver brightness.dll: keeps the brightness level (0-7)
 * that is set, and answers it back. */
static int brightness = 4;

int GetBrightness(void) { return brightness; }

int SetBrightness(int value)
{
	if (value < 0 || value > 7)
		return 0;
	brightness = value;
	return 1;
}
