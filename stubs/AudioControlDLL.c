/* Stand-in for the tablet's audio driver AudioControlDLL.dll: keeps the mute state and the
 * volume (0-100) that are set, and answers them back. */
static int mute, volume = 50;

int OpenAdu(void) { return 1; }
int CloseAdu(void) { return 1; }
int GetMute(void) { return mute; }
int SetMute(int value) { mute = value != 0; return 1; }
int GetVolume(void) { return volume; }

int SetVolume(int value)
{
	if (value < 0 || value > 100)
		return 0;
	volume = value;
	return 1;
}
