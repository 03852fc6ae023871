/*
 * Stand-in for the Windows DLLs the show code calls (kernel32, user32, gdi32, winmm), for Mono on
 * Linux. Mono finds it through the <dllmap> entries of SolreBex.dll.config and GM2Player.exe.config.
 *
 * Under Mono an HDC from Graphics.GetHdc() is libgdiplus' GpGraphics and Bitmap.GetHbitmap() hands a
 * GpBitmap, so the GDI calls are done with libgdiplus' flat API: a memory DC holds the bitmap that
 * SelectObject put in it, BitBlt draws from it, and regions are GDI+ regions.
 * A BitBlt whose source is not a memory DC (a window's or a bitmap's DC) cannot read pixels through
 * GDI+, so it leaves its target as it is.
 * SendMessageA answers LB_ERR: Mono's list controls are not Win32 windows.
 * waveOutGetNumDevs reports the one device that the DirectShow stand-in plays on.
 */
#include <stdint.h>
#include <stdlib.h>
#include <time.h>
#include <X11/Xlib.h>

typedef void GpGraphics;
typedef void GpImage;
typedef void GpRegion;
typedef void GpPath;
typedef struct { int X, Y, Width, Height; } GpRect;
typedef struct { int X, Y; } GpPoint;

int GdipGetDC(GpGraphics *g, void **hdc);
int GdipReleaseDC(GpGraphics *g, void *hdc);
int GdipGetImageWidth(GpImage *i, unsigned *w);
int GdipGetImageHeight(GpImage *i, unsigned *h);
int GdipDisposeImage(GpImage *i);
int GdipDrawImageRectRectI(GpGraphics *g, GpImage *i, int dx, int dy, int dw, int dh, int sx, int sy,
                           int sw, int sh, int unit, void *attributes, void *callback, void *data);
int GdipSetClipRegion(GpGraphics *g, GpRegion *r, int mode);
int GdipResetClip(GpGraphics *g);
int GdipCreateRegionRectI(const GpRect *rect, GpRegion **r);
int GdipCreateRegionPath(GpPath *p, GpRegion **r);
int GdipCloneRegion(GpRegion *r, GpRegion **clone);
int GdipCombineRegionRegion(GpRegion *r, GpRegion *r2, int mode);
int GdipIsEmptyRegion(GpRegion *r, GpGraphics *g, int *empty);
int GdipDeleteRegion(GpRegion *r);
int GdipCreatePath(int fillMode, GpPath **p);
int GdipAddPathEllipseI(GpPath *p, int x, int y, int w, int h);
int GdipAddPathPolygonI(GpPath *p, const GpPoint *points, int count);
int GdipDeletePath(GpPath *p);

#define MEMDC_MAGIC 0x4d454d44
#define REGION_MAGIC 0x5247494e
typedef struct { int magic; GpImage *bitmap; } MemDC;
typedef struct { int magic; GpRegion *region; } Region;

/* kernel32 */
static int64_t now_ns(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (int64_t)ts.tv_sec * 1000000000 + ts.tv_nsec;
}
int QueryPerformanceCounter(int64_t *count) { *count = now_ns(); return 1; }
int QueryPerformanceFrequency(int64_t *freq) { *freq = 1000000000; return 1; }
int GetTickCount(void) { return (int)(uint32_t)(now_ns() / 1000000); }

/* user32 */
static Display *display(void)
{
    static Display *d;
    if (!d) d = XOpenDisplay(NULL);
    return d;
}
int GetSystemMetrics(int index)
{
    Display *d = display();
    if (!d) return 0;
    if (index == 0) return DisplayWidth(d, DefaultScreen(d));
    if (index == 1) return DisplayHeight(d, DefaultScreen(d));
    return 0;
}
int ShowCursor(int show)
{
    static int counter = 0;
    counter += show ? 1 : -1;
    return counter;
}
int SendMessageA(void *hwnd, int msg, int wparam, void *lparam) { return -1; }

/* winmm */
int waveOutGetNumDevs(void) { return 1; }

/* gdi32 */
int GetDeviceCaps(void *hdc, int index)
{
    Display *d = display();
    if (index == 14) return 1;                                          /* PLANES */
    if (index == 12) return d ? DefaultDepth(d, DefaultScreen(d)) : 0;  /* BITSPIXEL */
    return 0;
}
void *CreateCompatibleDC(void *hdc)
{
    MemDC *dc = calloc(1, sizeof(MemDC));
    dc->magic = MEMDC_MAGIC;
    return dc;
}
void *SelectObject(void *hdc, void *obj)
{
    MemDC *dc = hdc;
    void *old;
    if (!dc || dc->magic != MEMDC_MAGIC) return NULL;
    old = dc->bitmap;
    dc->bitmap = obj;
    return old;
}
int DeleteDC(void *hdc)
{
    MemDC *dc = hdc;
    if (!dc || dc->magic != MEMDC_MAGIC) return 0;
    dc->magic = 0;
    free(dc);
    return 1;
}
int DeleteObject(void *obj)
{
    Region *rgn = obj;
    if (!obj) return 0;
    if (rgn->magic == REGION_MAGIC) {
        rgn->magic = 0;
        GdipDeleteRegion(rgn->region);
        free(rgn);
        return 1;
    }
    return GdipDisposeImage(obj) == 0;
}
/* libgdiplus refuses to draw on a Graphics whose HDC is held: let it go around the call. */
static int unlocked(void **hdc, int (*op)(GpGraphics *, void *), void *arg)
{
    int status;
    GdipReleaseDC(*hdc, *hdc);
    status = op(*hdc, arg);
    GdipGetDC(*hdc, hdc);
    return status;
}
typedef struct { GpImage *bitmap; int x, y, w, h, sx, sy; } Blit;
static int draw(GpGraphics *g, void *arg)
{
    Blit *b = arg;
    return GdipDrawImageRectRectI(g, b->bitmap, b->x, b->y, b->w, b->h, b->sx, b->sy, b->w, b->h,
                                  2 /* UnitPixel */, NULL, NULL, NULL);
}
int BitBlt(void *hdc, int x, int y, int w, int h, void *src, int sx, int sy, int rop)
{
    MemDC *dc = src;
    unsigned bw, bh;
    Blit b;
    if (!hdc || !dc || dc->magic != MEMDC_MAGIC || !dc->bitmap) return 1;
    GdipGetImageWidth(dc->bitmap, &bw);
    GdipGetImageHeight(dc->bitmap, &bh);
    if (sx < 0) { x -= sx; w += sx; sx = 0; }
    if (sy < 0) { y -= sy; h += sy; sy = 0; }
    if (sx + w > (int)bw) w = (int)bw - sx;
    if (sy + h > (int)bh) h = (int)bh - sy;
    if (w <= 0 || h <= 0) return 1;
    b.bitmap = dc->bitmap; b.x = x; b.y = y; b.w = w; b.h = h; b.sx = sx; b.sy = sy;
    return unlocked(&hdc, draw, &b) == 0;
}
static int set_clip(GpGraphics *g, void *region)
{
    return region ? GdipSetClipRegion(g, region, 0 /* Replace */) : GdipResetClip(g);
}
int SelectClipRgn(void *hdc, void *hrgn)
{
    Region *rgn = hrgn;
    if (!hdc) return 0;
    unlocked(&hdc, set_clip, rgn ? rgn->region : NULL);
    return 2; /* SIMPLEREGION */
}
static void *wrap(GpRegion *region)
{
    Region *rgn = calloc(1, sizeof(Region));
    rgn->magic = REGION_MAGIC;
    rgn->region = region;
    return rgn;
}
void *CreateRectRgn(int x1, int y1, int x2, int y2)
{
    GpRect rect = { x1, y1, x2 - x1, y2 - y1 };
    GpRegion *region = NULL;
    GdipCreateRegionRectI(&rect, &region);
    return wrap(region);
}
static void *path_region(GpPath *path)
{
    GpRegion *region = NULL;
    GdipCreateRegionPath(path, &region);
    GdipDeletePath(path);
    return wrap(region);
}
void *CreateEllipticRgn(int x1, int y1, int x2, int y2)
{
    GpPath *path = NULL;
    GdipCreatePath(0, &path);
    GdipAddPathEllipseI(path, x1, y1, x2 - x1, y2 - y1);
    return path_region(path);
}
void *CreatePolygonRgn(const GpPoint *points, int count, int fillMode)
{
    GpPath *path = NULL;
    GdipCreatePath(fillMode == 2 ? 1 : 0, &path);  /* WINDING : ALTERNATE */
    GdipAddPathPolygonI(path, points, count);
    return path_region(path);
}
/* RGN_AND 1, RGN_OR 2, RGN_XOR 3, RGN_DIFF 4 match GDI+'s Intersect, Union, Xor, Exclude;
   RGN_COPY 5 copies the first source. The destination may be one of the sources. */
int CombineRgn(void *dest, void *src1, void *src2, int mode)
{
    Region *d = dest, *s1 = src1, *s2 = src2;
    GpRegion *result = NULL;
    int empty = 0;
    GdipCloneRegion(s1->region, &result);
    if (mode != 5) GdipCombineRegionRegion(result, s2->region, mode);
    GdipCombineRegionRegion(d->region, result, 0);
    GdipDeleteRegion(result);
    GdipIsEmptyRegion(d->region, NULL, &empty);
    return empty ? 1 : 3; /* NULLREGION : COMPLEXREGION */
}
