/* Stand-in for the Windows shell's Shell32.dll (SHGetFileInfo), used by the icon command.
 * It does the shell's work on this machine: the extension's MIME type from shared-mime-info
 * (globs2), that type's icon in the installed theme (the type's own icon, then generic-icons,
 * then the media's x-generic icon, then the generic file icon), 32x32 or 16x16 as
 * SHGFI_SMALLICON asks, loaded with libgdiplus and handed back as the HICON that
 * GdipCreateHICONFromBitmap makes. User32's DestroyIcon (user32.c) disposes it. */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <stdint.h>

#define SHGFI_SMALLICON 0x1

typedef struct { void *hIcon; int iIcon; } SHFILEINFO;
typedef struct { uint32_t version; void *debug; int noThread; int noCodecs; } GdiplusStartupInput;

int GdiplusStartup(uintptr_t *token, const GdiplusStartupInput *input, void *output);
int GdipCreateBitmapFromFile(const uint16_t *file, void **bitmap);
int GdipCreateHICONFromBitmap(void *bitmap, void **hicon);
int GdipDisposeImage(void *image);

static const char *themes[] = { "Adwaita", "hicolor" };

/* Copies field 1 of the first line of a colon-separated file whose key field matches. */
static int lookup(const char *file, const char *key, int keyField, char *out, size_t size)
{
	char line[512];
	FILE *f = fopen(file, "r");
	if (!f)
		return 0;
	while (fgets(line, sizeof line, f)) {
		char *fields[4] = { 0 };
		int n = 0;
		line[strcspn(line, "\r\n")] = 0;
		if (line[0] == '#')
			continue;
		for (char *p = line; p && n < 4; n++) {
			fields[n] = p;
			p = strchr(p, ':');
			if (p)
				*p++ = 0;
		}
		if (n > keyField && strcasecmp(fields[keyField], key) == 0) {
			snprintf(out, size, "%s", fields[1]);
			fclose(f);
			return 1;
		}
	}
	fclose(f);
	return 0;
}

/* Looks for NAME.png of the given size in the themes; builds the path into out. */
static int findIcon(const char *name, int size, char *out, size_t len)
{
	for (size_t i = 0; i < sizeof themes / sizeof *themes; i++) {
		snprintf(out, len, "/usr/share/icons/%s/%dx%d/mimetypes/%s.png", themes[i], size, size, name);
		FILE *f = fopen(out, "r");
		if (f) {
			fclose(f);
			return 1;
		}
	}
	return 0;
}

void *SHGetFileInfo(const char *path, uint32_t attributes, SHFILEINFO *info, uint32_t infoSize, uint32_t flags)
{
	char glob[256], mime[256] = "", candidate[256], icon[512];
	const char *dot = strrchr(path, '.');
	int size = (flags & SHGFI_SMALLICON) ? 16 : 32;
	int found = 0;
	(void)attributes;
	(void)infoSize;

	snprintf(glob, sizeof glob, "*.%s", dot ? dot + 1 : path);
	/* globs2 lines are weight:type:glob, highest weight first. */
	if (lookup("/usr/share/mime/globs2", glob, 2, mime, sizeof mime)) {
		char *slash;
		snprintf(candidate, sizeof candidate, "%s", mime);
		slash = strchr(candidate, '/');
		if (slash)
			*slash = '-';
		found = findIcon(candidate, size, icon, sizeof icon);
		if (!found && lookup("/usr/share/mime/generic-icons", mime, 0, candidate, sizeof candidate))
			found = findIcon(candidate, size, icon, sizeof icon);
		if (!found && slash) {
			snprintf(candidate + (slash - candidate), sizeof candidate - (slash - candidate), "-x-generic");
			found = findIcon(candidate, size, icon, sizeof icon);
		}
	}
	if (!found)
		found = findIcon("application-x-generic", size, icon, sizeof icon);

	info->hIcon = NULL;
	info->iIcon = 0;
	if (found) {
		uintptr_t token;
		GdiplusStartupInput input = { 1, NULL, 0, 0 };
		uint16_t wide[512];
		void *bitmap = NULL;
		size_t i;
		for (i = 0; icon[i] && i < 511; i++)
			wide[i] = (unsigned char)icon[i];
		wide[i] = 0;
		GdiplusStartup(&token, &input, NULL);
		if (GdipCreateBitmapFromFile(wide, &bitmap) == 0) {
			GdipCreateHICONFromBitmap(bitmap, &info->hIcon);
			GdipDisposeImage(bitmap);
		}
	}
	return info->hIcon;
}
