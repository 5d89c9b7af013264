/*
 * Stand-in for the Windows DLLs that CPanelCfg.GaugeBlt calls: CreateCompatibleDC, SelectObject,
 * DeleteDC and DeleteObject (gdi32) and TransparentBlt (msimg32.dll), for Mono on Linux, where pug.dll.config sends
 * both DLLs here. Mono's System.Drawing hands libgdiplus objects for the handles: Graphics.GetHdc
 * gives the GpGraphics and Bitmap.GetHbitmap a GpBitmap. A memory DC only holds its bitmap.
 */
#include <stdlib.h>

typedef struct {
	void *bitmap;
} MemoryDC;

/* The libgdiplus flat API used here. */
int GdipDisposeImage(void *image);
int GdipGetDC(void *graphics, void **hdc);
int GdipReleaseDC(void *graphics, void *hdc);
int GdipCreateImageAttributes(void **attributes);
int GdipSetImageAttributesColorKeys(void *attributes, int type, int enable, unsigned int low, unsigned int high);
int GdipDisposeImageAttributes(void *attributes);
int GdipDrawImageRectRectI(void *graphics, void *image, int dstx, int dsty, int dstwidth, int dstheight,
	int srcx, int srcy, int srcwidth, int srcheight, int unit, void *attributes, void *callback, void *data);

void *CreateCompatibleDC(void *hdc)
{
	return calloc(1, sizeof(MemoryDC));
}

/* Selects the bitmap into the memory DC and returns the one it held. */
void *SelectObject(void *hdc, void *object)
{
	MemoryDC *dc = hdc;
	void *previous = dc->bitmap;
	dc->bitmap = object;
	return previous;
}

int DeleteDC(void *hdc)
{
	free(hdc);
	return 1;
}

/* Frees the bitmap copy that Bitmap.GetHbitmap made. */
int DeleteObject(void *object)
{
	return GdipDisposeImage(object) == 0;
}

/*
 * Draws the source DC's bitmap onto the destination graphics, leaving out every pixel of the colour
 * crTransparent, a COLORREF (0x00BBGGRR). The graphics is busy while its HDC is out, so it is
 * released for the draw and taken back after.
 */
int TransparentBlt(void *hdcDest, int xDest, int yDest, int wDest, int hDest, void *hdcSrc,
	int xSrc, int ySrc, int wSrc, int hSrc, unsigned int crTransparent)
{
	unsigned int key = 0xFF000000u | (crTransparent & 0xFF) << 16 | (crTransparent & 0xFF00) | (crTransparent >> 16 & 0xFF);
	void *attributes, *hdc;
	int status;

	if (GdipCreateImageAttributes(&attributes) != 0)
		return 0;
	GdipSetImageAttributesColorKeys(attributes, 0 /* ColorAdjustTypeDefault */, 1, key, key);
	GdipReleaseDC(hdcDest, hdcDest);
	status = GdipDrawImageRectRectI(hdcDest, ((MemoryDC *)hdcSrc)->bitmap, xDest, yDest, wDest, hDest,
		xSrc, ySrc, wSrc, hSrc, 2 /* UnitPixel */, attributes, NULL, NULL);
	GdipGetDC(hdcDest, &hdc);
	GdipDisposeImageAttributes(attributes);
	return status == 0;
}
