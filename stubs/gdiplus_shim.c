/* Stand-in for GDI+ functions that libgdiplus (Mono's System.Drawing) lacks or gets wrong here.
 * Mono routes just these functions to this library (MONO_CONFIG, see the README); every other
 * GDI+ call, and the work these hand on, goes to libgdiplus.
 *  - GdipSaveAddImage / GdipSaveAdd (Image.SaveAdd), not implemented by libgdiplus: each added
 *    image becomes a new page of the TIFF file that the image's first Save wrote, through libtiff.
 *  - GdipSaveImageToFile: the file name is kept for the SaveAdd calls. A TIFF is written through
 *    libtiff too, since libgdiplus can't save an 8-bit indexed bitmap as TIFF; other formats are
 *    handed on.
 *  - GdipDrawString: libgdiplus places text in device units (points on a printer page, pixels on
 *    a bitmap) whatever page unit is set, and sizes a font in points on a bitmap as if it had
 *    96 dpi; the layout box is turned into device units, and the font scaled, for the call. */
#include <dlfcn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <tiffio.h>

typedef int GpStatus;
typedef struct { float X, Y, Width, Height; } RectF;
typedef unsigned short WCHAR;
enum { Ok = 0, GenericError = 1, InvalidParameter = 2, UnitPoint = 3 };
#define GRAPHICS_TYPE_OFFSET 0x60 /* GpGraphics.type in libgdiplus 6.1 (x86_64) */
#define GRAPHICS_BITMAP 2
#define GRAPHICS_POSTSCRIPT 4

static void *gdiplus;
static void *real(const char *name)
{
	if (!gdiplus)
		gdiplus = dlopen("libgdiplus.so.0", RTLD_NOW);
	return dlsym(gdiplus, name);
}

/* The files that images were saved to, by image. */
static struct { void *image; char file[4096]; } saved[64];

static char *file_of(void *image)
{
	for (int i = 0; i < 64; i++)
		if (saved[i].image == image)
			return saved[i].file;
	return NULL;
}

typedef struct { unsigned int Width, Height; int Stride, PixelFormat; unsigned char *Scan0; void *Reserved; } BitmapData;
typedef struct { int X, Y, Width, Height; } Rect;
#define PIXEL_8BPP_INDEXED 0x00030803
#define PIXEL_24BPP_RGB 0x00021808
static const unsigned char tiff_clsid[16] = {0x05, 0xf4, 0x7c, 0x55, 0x04, 0x1a, 0xd3, 0x11,
                                             0x9a, 0x73, 0x00, 0x00, 0xf8, 0x1e, 0xf3, 0x2e};

/* Writes the bitmap as one page of the TIFF file: a new file with mode "w", a page added with "a". */
static GpStatus write_page(void *image, const char *file, const char *mode)
{
	GpStatus (*get_format)(void *, int *) = real("GdipGetImagePixelFormat");
	GpStatus (*get_width)(void *, unsigned int *) = real("GdipGetImageWidth");
	GpStatus (*get_height)(void *, unsigned int *) = real("GdipGetImageHeight");
	GpStatus (*get_resolution)(void *, float *) = real("GdipGetImageHorizontalResolution");
	GpStatus (*lock)(void *, const Rect *, unsigned int, int, BitmapData *) = real("GdipBitmapLockBits");
	GpStatus (*unlock)(void *, BitmapData *) = real("GdipBitmapUnlockBits");
	GpStatus (*palette_size)(void *, int *) = real("GdipGetImagePaletteSize");
	GpStatus (*get_palette)(void *, void *, int) = real("GdipGetImagePalette");
	int format, size;
	unsigned int width, height;
	float resolution;
	BitmapData data;
	if (get_format(image, &format) != Ok || get_width(image, &width) != Ok || get_height(image, &height) != Ok)
		return InvalidParameter;
	get_resolution(image, &resolution);
	int indexed = format == PIXEL_8BPP_INDEXED;
	Rect all = {0, 0, (int)width, (int)height};
	if (lock(image, &all, 1, indexed ? PIXEL_8BPP_INDEXED : PIXEL_24BPP_RGB, &data) != Ok)
		return GenericError;
	TIFF *out = TIFFOpen(file, mode);
	int ok = out != NULL;
	if (ok) {
		TIFFSetField(out, TIFFTAG_IMAGEWIDTH, width);
		TIFFSetField(out, TIFFTAG_IMAGELENGTH, height);
		TIFFSetField(out, TIFFTAG_BITSPERSAMPLE, 8);
		TIFFSetField(out, TIFFTAG_SAMPLESPERPIXEL, indexed ? 1 : 3);
		TIFFSetField(out, TIFFTAG_PLANARCONFIG, PLANARCONFIG_CONTIG);
		TIFFSetField(out, TIFFTAG_PHOTOMETRIC, indexed ? PHOTOMETRIC_PALETTE : PHOTOMETRIC_RGB);
		TIFFSetField(out, TIFFTAG_COMPRESSION, COMPRESSION_LZW);
		TIFFSetField(out, TIFFTAG_SUBFILETYPE, FILETYPE_PAGE);
		TIFFSetField(out, TIFFTAG_XRESOLUTION, resolution);
		TIFFSetField(out, TIFFTAG_YRESOLUTION, resolution);
		TIFFSetField(out, TIFFTAG_RESOLUTIONUNIT, RESUNIT_INCH);
		if (indexed) {
			static uint16_t map[3][256];
			unsigned int *palette = calloc(1, 8 + 4 * 256);
			if (palette_size(image, &size) == Ok && size <= 8 + 4 * 256)
				get_palette(image, palette, size);
			for (unsigned int i = 0; i < 256; i++) {
				unsigned int argb = i < palette[1] ? palette[2 + i] : 0;
				map[0][i] = ((argb >> 16) & 255) * 257;
				map[1][i] = ((argb >> 8) & 255) * 257;
				map[2][i] = (argb & 255) * 257;
			}
			free(palette);
			TIFFSetField(out, TIFFTAG_COLORMAP, map[0], map[1], map[2]);
		}
		unsigned char *line = malloc(width * 3);
		for (unsigned int y = 0; ok && y < height; y++) {
			unsigned char *row = data.Scan0 + (long)y * data.Stride;
			if (indexed) {
				memcpy(line, row, width);
			} else {
				for (unsigned int x = 0; x < width; x++) {
					line[3 * x] = row[3 * x + 2];
					line[3 * x + 1] = row[3 * x + 1];
					line[3 * x + 2] = row[3 * x];
				}
			}
			ok = TIFFWriteScanline(out, line, y, 0) >= 0;
		}
		free(line);
		ok = ok && TIFFWriteDirectory(out);
		TIFFClose(out);
	}
	unlock(image, &data);
	return ok ? Ok : GenericError;
}

GpStatus GdipSaveImageToFile(void *image, const WCHAR *file, const void *clsid, const void *params)
{
	GpStatus (*save)(void *, const WCHAR *, const void *, const void *) = real("GdipSaveImageToFile");
	char *name = file_of(image);
	for (int i = 0; !name && i < 64; i++)
		if (!saved[i].image) {
			saved[i].image = image;
			name = saved[i].file;
		}
	if (!name)
		return save(image, file, clsid, params);
	int n = 0;
	while (file[n] && n < 4095) {
		name[n] = (char)file[n];
		n++;
	}
	name[n] = 0;
	if (clsid && !memcmp(clsid, tiff_clsid, 16))
		return write_page(image, name, "w");
	return save(image, file, clsid, params);
}

GpStatus GdipSaveAddImage(void *image, void *added, const void *params)
{
	char *target = file_of(image);
	if (!target || !added)
		return InvalidParameter;
	return write_page(added, target, "a");
}

GpStatus GdipSaveAdd(void *image, const void *params)
{
	return file_of(image) ? Ok : InvalidParameter;
}

GpStatus GdipDrawString(void *graphics, const WCHAR *text, int length, void *font, const RectF *layout,
                        void *format, void *brush)
{
	GpStatus (*draw)(void *, const WCHAR *, int, void *, const RectF *, void *, void *) = real("GdipDrawString");
	GpStatus (*get_unit)(void *, int *) = real("GdipGetPageUnit");
	GpStatus (*set_unit)(void *, int) = real("GdipSetPageUnit");
	GpStatus (*get_scale)(void *, float *) = real("GdipGetPageScale");
	GpStatus (*set_scale)(void *, float) = real("GdipSetPageScale");
	GpStatus (*get_dpi)(void *, float *) = real("GdipGetDpiX");
	GpStatus (*font_unit)(void *, int *) = real("GdipGetFontUnit");
	GpStatus (*font_size)(void *, float *) = real("GdipGetFontSize");
	GpStatus (*font_style)(void *, int *) = real("GdipGetFontStyle");
	GpStatus (*font_family)(void *, void **) = real("GdipGetFamily");
	GpStatus (*create_font)(void *, float, int, int, void **) = real("GdipCreateFont");
	GpStatus (*delete_font)(void *) = real("GdipDeleteFont");
	int type = graphics ? *(int *)((char *)graphics + GRAPHICS_TYPE_OFFSET) : 0;
	int unit, style, given_unit;
	float scale, dpi, size, device;
	void *family, *scaled = NULL;
	if (!layout || (type != GRAPHICS_POSTSCRIPT && type != GRAPHICS_BITMAP) || get_unit(graphics, &unit) != Ok)
		return draw(graphics, text, length, font, layout, format, brush);
	get_scale(graphics, &scale);
	get_dpi(graphics, &dpi);
	/* The device unit: a point on a printer page, a pixel on a bitmap. */
	if (type == GRAPHICS_POSTSCRIPT)
		dpi = 72.0f;
	switch (unit) {
	case 3: device = dpi / 72.0f; break;    /* point */
	case 4: device = dpi; break;            /* inch */
	case 5: device = dpi / 300.0f; break;   /* document */
	case 6: device = dpi / 25.4f; break;    /* millimeter */
	case 2: device = type == GRAPHICS_POSTSCRIPT ? dpi / 300.0f : 1.0f; break; /* pixel */
	default: device = type == GRAPHICS_POSTSCRIPT ? 0.72f : 1.0f; break; /* world, display */
	}
	device *= scale;
	RectF box = {layout->X * device, layout->Y * device, layout->Width * device, layout->Height * device};
	/* On a bitmap a font in points is drawn as if the bitmap had 96 dpi. */
	if (type == GRAPHICS_BITMAP && font_unit(font, &given_unit) == Ok && given_unit == UnitPoint &&
	    font_size(font, &size) == Ok && font_style(font, &style) == Ok && font_family(font, &family) == Ok)
		create_font(family, size * dpi / 72.0f, style, 2, &scaled);
	set_unit(graphics, type == GRAPHICS_POSTSCRIPT ? UnitPoint : 2);
	set_scale(graphics, 1);
	GpStatus status = draw(graphics, text, length, scaled ? scaled : font, &box, format, brush);
	set_unit(graphics, unit);
	set_scale(graphics, scale);
	if (scaled)
		delete_font(scaled);
	return status;
}
