/* Stand-in for Windows' user32.dll / User32.dll, which this machine lacks.
 * DestroyIcon disposes an HICON that the Shell32 stand-in made with libgdiplus (icon command).
 * ShowWindow really shows the panel's forms without activating them: it sets
 * Control.FromHandle(hWnd).Visible through the embedding API that the mono binary exports.
 * FindWindow and SendMessage stand in for the Garnelia_Tray camera program: FindWindow finds
 * its window by that title, and each WM_COPYDATA string sent to it is printed. */
#include <stdio.h>
#include <string.h>
#include <stdint.h>

#define WM_COPYDATA 74
#define GARNELIA_TRAY 0x7a11

typedef struct { intptr_t dwData; int cbData; const char *lpData; } COPYDATASTRUCT;

int GdipDisposeImage(void *image);
void *mono_image_loaded(const char *name);
void *mono_class_from_name(void *image, const char *space, const char *name);
void *mono_class_get_method_from_name(void *klass, const char *name, int params);
void *mono_class_get_property_from_name(void *klass, const char *name);
void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);
void mono_property_set_value(void *prop, void *obj, void **params, void **exc);

int DestroyIcon(void *hIcon)
{
	return GdipDisposeImage(hIcon) == 0;
}

int ShowWindow(intptr_t hWnd, int nCmdShow)
{
	void *control = mono_class_from_name(mono_image_loaded("System.Windows.Forms"), "System.Windows.Forms", "Control");
	void *args[1] = { &hWnd };
	void *form = mono_runtime_invoke(mono_class_get_method_from_name(control, "FromHandle", 1), NULL, args, NULL);
	int visible = nCmdShow != 0; /* SW_HIDE */
	if (!form)
		return 0;
	args[0] = &visible;
	mono_property_set_value(mono_class_get_property_from_name(control, "Visible"), form, args, NULL);
	return 1;
}

int FindWindow(const char *className, const char *windowName)
{
	(void)className;
	return windowName && strcmp(windowName, "Garnelia_Tray") == 0 ? GARNELIA_TRAY : 0;
}

int SendMessage(int hWnd, int msg, int wParam, COPYDATASTRUCT *lParam)
{
	(void)wParam;
	if (hWnd != GARNELIA_TRAY || msg != WM_COPYDATA)
		return 0;
	printf("Garnelia_Tray: %s\n", lParam->lpData);
	fflush(stdout);
	return 1;
}
