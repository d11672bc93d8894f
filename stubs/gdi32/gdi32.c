/*
 * Stand-in for the gdi32.dll and user32.dll functions that TiffDLL200 declares (flood() and
 * convertto8bit()). Windows DLLs do not exist under Mono; TiffDLL200.dll.config maps both names
 * to this library. Only the functions TiffDLL200 calls are here, and they do the work on
 * libgdiplus bitmaps:
 *  - an HBITMAP is a libgdiplus GpBitmap* (what Bitmap.GetHbitmap returns under Mono, and what
 *    Bitmap.FromHbitmap copies back);
 *  - DCs and brushes are small handle numbers, because flood() keeps them in 32-bit Integers.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef void GpBitmap;
typedef uint32_t ARGB;
typedef struct { uint32_t Flags, Count; ARGB Entries[256]; } ColorPalette;

extern int GdipBitmapGetPixel(GpBitmap *bitmap, int x, int y, ARGB *color);
extern int GdipBitmapSetPixel(GpBitmap *bitmap, int x, int y, ARGB color);
extern int GdipGetImageWidth(GpBitmap *image, uint32_t *width);
extern int GdipGetImageHeight(GpBitmap *image, uint32_t *height);
extern int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, uint8_t *scan0, GpBitmap **bitmap);
extern int GdipSetImagePalette(GpBitmap *image, const ColorPalette *palette);
extern int GdipDisposeImage(GpBitmap *image);

#define PixelFormat8bppIndexed 0x00030803
#define FLOODFILLSURFACE 1
#define SRCCOPY 0x00CC0020
#define MAXHANDLES 64
/* Windows allows a process 10000 GDI objects. */
#define MAXBRUSHES 10000
#define DCBASE 0x100
#define BRUSHBASE 0x10000

typedef struct { int used; GpBitmap *bitmap; intptr_t brush; } DC;
typedef struct { int used; uint32_t colorref; } BRUSH;
/* An 8-bit DIB section: a libgdiplus bitmap over pixel memory of our own, and its palette. */
typedef struct { GpBitmap *bitmap; uint8_t *bits; int stride; ColorPalette palette; } DIB;

typedef struct {
    uint32_t biSize; int32_t biWidth, biHeight; int16_t biPlanes, biBitCount;
    uint32_t biCompression, biSizeImage; int32_t biXPelsPerMeter, biYPelsPerMeter;
    uint32_t biClrUsed, biClrImportant; uint32_t colors[256];
} BITMAPINFO;

static DC dcs[MAXHANDLES];
static BRUSH brushes[MAXBRUSHES];
static DIB dibs[MAXHANDLES];

static DC *dc_of(intptr_t h) {
    intptr_t i = h - DCBASE;
    return (i >= 0 && i < MAXHANDLES && dcs[i].used) ? &dcs[i] : NULL;
}

static BRUSH *brush_of(intptr_t h) {
    intptr_t i = h - BRUSHBASE;
    return (i >= 0 && i < MAXBRUSHES && brushes[i].used) ? &brushes[i] : NULL;
}

static DIB *dib_of(GpBitmap *bitmap) {
    for (int i = 0; i < MAXHANDLES; i++)
        if (bitmap && dibs[i].bitmap == bitmap) return &dibs[i];
    return NULL;
}

/* COLORREF is 0x00BBGGRR, ARGB 0xAARRGGBB. */
static ARGB argb_of(uint32_t colorref) {
    return 0xFF000000u | ((colorref & 0xFF) << 16) | (colorref & 0xFF00) | ((colorref >> 16) & 0xFF);
}

static intptr_t new_dc(void) {
    for (int i = 0; i < MAXHANDLES; i++)
        if (!dcs[i].used) {
            memset(&dcs[i], 0, sizeof(DC));
            dcs[i].used = 1;
            return DCBASE + i;
        }
    return 0;
}

/* user32 */
intptr_t GetDC(intptr_t hwnd) { return new_dc(); }

int ReleaseDC(intptr_t hwnd, intptr_t hdc) {
    DC *dc = dc_of(hdc);
    if (!dc) return 0;
    dc->used = 0;
    return 1;
}

/* gdi32 */
intptr_t CreateCompatibleDC(intptr_t hdc) { return new_dc(); }

int DeleteDC(intptr_t hdc) { return ReleaseDC(0, hdc); }

intptr_t CreateSolidBrush(uint32_t colorref) {
    for (int i = 0; i < MAXBRUSHES; i++)
        if (!brushes[i].used) {
            brushes[i].used = 1;
            brushes[i].colorref = colorref;
            return BRUSHBASE + i;
        }
    return 0;
}

intptr_t SelectObject(intptr_t hdc, intptr_t object) {
    DC *dc = dc_of(hdc);
    intptr_t previous;
    if (!dc || !object) return 0;
    if (brush_of(object)) {
        previous = dc->brush;
        dc->brush = object;
    } else {
        previous = (intptr_t)dc->bitmap;
        dc->bitmap = (GpBitmap *)object;
    }
    return previous;
}

int DeleteObject(intptr_t object) {
    BRUSH *brush = brush_of(object);
    DIB *dib;
    if (brush) {
        brush->used = 0;
        return 1;
    }
    if (!object) return 0;
    dib = dib_of((GpBitmap *)object);
    GdipDisposeImage((GpBitmap *)object);
    if (dib) {
        free(dib->bits);
        memset(dib, 0, sizeof(DIB));
    }
    return 1;
}

/* Fills the 4-connected area of colour `colorref` around (x, y) with the DC's brush colour. */
int ExtFloodFill(int hdc, int x, int y, uint32_t colorref, int type) {
    DC *dc = dc_of(hdc);
    BRUSH *brush = dc ? brush_of(dc->brush) : NULL;
    uint32_t w, h;
    ARGB surface, fill, c;
    uint8_t *seen;
    int *stack, top = 0;
    if (!brush || !dc->bitmap || type != FLOODFILLSURFACE) return 0;
    GdipGetImageWidth(dc->bitmap, &w);
    GdipGetImageHeight(dc->bitmap, &h);
    if (x < 0 || y < 0 || (uint32_t)x >= w || (uint32_t)y >= h) return 0;
    surface = argb_of(colorref) & 0xFFFFFF;
    fill = argb_of(brush->colorref);
    GdipBitmapGetPixel(dc->bitmap, x, y, &c);
    if ((c & 0xFFFFFF) != surface) return 0;
    seen = calloc((size_t)w * h, 1);
    stack = malloc(sizeof(int) * 2 * ((size_t)w * h + 1));
    if (!seen || !stack) { free(seen); free(stack); return 0; }
    stack[top++] = x; stack[top++] = y;
    seen[(size_t)y * w + x] = 1;
    while (top > 0) {
        int py = stack[--top], px = stack[--top];
        int nx[4] = { px - 1, px + 1, px, px }, ny[4] = { py, py, py - 1, py + 1 };
        GdipBitmapSetPixel(dc->bitmap, px, py, fill);
        for (int k = 0; k < 4; k++) {
            if (nx[k] < 0 || ny[k] < 0 || (uint32_t)nx[k] >= w || (uint32_t)ny[k] >= h) continue;
            if (seen[(size_t)ny[k] * w + nx[k]]) continue;
            seen[(size_t)ny[k] * w + nx[k]] = 1;
            GdipBitmapGetPixel(dc->bitmap, nx[k], ny[k], &c);
            if ((c & 0xFFFFFF) != surface) continue;
            stack[top++] = nx[k]; stack[top++] = ny[k];
        }
    }
    free(seen);
    free(stack);
    return 1;
}

/* An 8-bit bitmap of the header's size whose palette is the colour table after the header. */
intptr_t CreateDIBSection(intptr_t hdc, const BITMAPINFO *bmi, uint32_t usage, void **bits, intptr_t section, uint32_t offset) {
    int w = bmi->biWidth, h = abs(bmi->biHeight), stride = (w + 3) & ~3;
    uint32_t count = bmi->biClrUsed ? bmi->biClrUsed : 256;
    if (bmi->biBitCount != 8 || w <= 0 || h <= 0 || count > 256) return 0;
    for (int i = 0; i < MAXHANDLES; i++) {
        DIB *dib = &dibs[i];
        if (dib->bitmap) continue;
        dib->bits = calloc((size_t)stride * h, 1);
        if (!dib->bits) return 0;
        if (GdipCreateBitmapFromScan0(w, h, stride, PixelFormat8bppIndexed, dib->bits, &dib->bitmap) != 0) {
            free(dib->bits);
            memset(dib, 0, sizeof(DIB));
            return 0;
        }
        dib->stride = stride;
        dib->palette.Count = count;
        /* RGBQUAD in memory is blue, green, red, reserved: 0x00RRGGBB as a little-endian word. */
        for (uint32_t k = 0; k < count; k++)
            dib->palette.Entries[k] = 0xFF000000u | (bmi->colors[k] & 0xFFFFFF);
        GdipSetImagePalette(dib->bitmap, &dib->palette);
        if (bits) *bits = dib->bits;
        return (intptr_t)dib->bitmap;
    }
    return 0;
}

static uint8_t nearest(const ColorPalette *palette, ARGB c) {
    int r = (c >> 16) & 0xFF, g = (c >> 8) & 0xFF, b = c & 0xFF, best = 0;
    long bestdistance = -1;
    for (uint32_t k = 0; k < palette->Count; k++) {
        ARGB p = palette->Entries[k];
        long dr = r - (int)((p >> 16) & 0xFF), dg = g - (int)((p >> 8) & 0xFF), db = b - (int)(p & 0xFF);
        long distance = dr * dr + dg * dg + db * db;
        if (bestdistance < 0 || distance < bestdistance) { bestdistance = distance; best = (int)k; }
    }
    return (uint8_t)best;
}

/* Copies the source DC's bitmap into the destination's; a palette DIB gets the nearest colours. */
int BitBlt(intptr_t hdcDst, int xDst, int yDst, int w, int h, intptr_t hdcSrc, int xSrc, int ySrc, uint32_t rop) {
    DC *dst = dc_of(hdcDst), *src = dc_of(hdcSrc);
    DIB *dib;
    uint32_t dw, dh, sw, sh;
    ARGB c, cached = 0;
    uint8_t index = 0;
    int havecache = 0;
    if (!dst || !src || !dst->bitmap || !src->bitmap || rop != SRCCOPY) return 0;
    dib = dib_of(dst->bitmap);
    GdipGetImageWidth(dst->bitmap, &dw);
    GdipGetImageHeight(dst->bitmap, &dh);
    GdipGetImageWidth(src->bitmap, &sw);
    GdipGetImageHeight(src->bitmap, &sh);
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            int sx = xSrc + x, sy = ySrc + y, tx = xDst + x, ty = yDst + y;
            if (sx < 0 || sy < 0 || (uint32_t)sx >= sw || (uint32_t)sy >= sh) continue;
            if (tx < 0 || ty < 0 || (uint32_t)tx >= dw || (uint32_t)ty >= dh) continue;
            GdipBitmapGetPixel(src->bitmap, sx, sy, &c);
            if (!dib) {
                GdipBitmapSetPixel(dst->bitmap, tx, ty, c);
                continue;
            }
            if (!havecache || c != cached) {
                index = nearest(&dib->palette, c);
                cached = c;
                havecache = 1;
            }
            dib->bits[(size_t)ty * dib->stride + tx] = index;
        }
    return 1;
}
