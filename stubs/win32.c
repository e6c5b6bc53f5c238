/* Stand-in for the parts of Windows' user32.dll and gdi32.dll that Form1 declares, and of
   GetGuiResources for the tests, working on the X display that the program runs on. Bitmaps
   are libgdiplus GpBitmaps, which Mono's Image.FromHbitmap takes. Device
   contexts are small numbers, as GetDeviceCaps wants 32 bits. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <stdint.h>

typedef struct { int x, y, width, height; } GpRect;
/* libgdiplus fills fields of its own past the public ones. */
typedef struct { unsigned width, height; int stride, format; void *scan0; void *rest[16]; } BitmapData;
int GdipCreateBitmapFromScan0(int, int, int, int, void *, void **);
int GdipBitmapLockBits(void *, const GpRect *, unsigned, int, BitmapData *);
int GdipBitmapUnlockBits(void *, BitmapData *);
int GdipDisposeImage(void *);
#define PixelFormat32bppARGB 0x26200A
#define ImageLockModeWrite 2

static Display *display;
static struct { Drawable drawable; void *selected; } dcs[64];
static int dcCount;
/* DCs and bitmaps not yet freed, as GetGuiResources counts them. */
static int objects;

static Display *Open(void)
{
    if (!display)
        display = XOpenDisplay(NULL);
    return display;
}

/* Each DC is used only within one capture, so slots are reused in turn. */
static intptr_t NewDC(Drawable drawable)
{
    objects++;
    int slot = dcCount++ % 64;
    dcs[slot].drawable = drawable;
    dcs[slot].selected = NULL;
    return slot + 1;
}

Window GetDesktopWindow(void) { return DefaultRootWindow(Open()); }

intptr_t GetWindowDC(Window hWnd) { return NewDC(hWnd); }

intptr_t CreateCompatibleDC(intptr_t hDC) { return NewDC(0); }

int GetSystemMetrics(int which)
{
    return which == 0 ? DisplayWidth(Open(), 0) : which == 1 ? DisplayHeight(Open(), 0) : 0;
}

int GetDeviceCaps(int hdc, int index) { return GetSystemMetrics(index == 8 ? 0 : index == 10 ? 1 : -1); }

void *CreateCompatibleBitmap(intptr_t hDC, int width, int height)
{
    void *bitmap = NULL;
    GdipCreateBitmapFromScan0(width, height, 0, PixelFormat32bppARGB, NULL, &bitmap);
    objects++;
    return bitmap;
}

int ReleaseDC(Window hWnd, intptr_t hDC) { objects--; return 1; }

int DeleteDC(intptr_t hDC) { objects--; return 1; }

int DeleteObject(void *object)
{
    objects--;
    return GdipDisposeImage(object) == 0;
}

unsigned GetGuiResources(void *process, unsigned flags) { return objects; }

void *SelectObject(intptr_t hDC, void *object)
{
    void *old = dcs[hDC - 1].selected;
    dcs[hDC - 1].selected = object;
    return old;
}

int BitBlt(intptr_t dest, int x, int y, int width, int height, intptr_t source, int sourceX, int sourceY, int rop)
{
    XImage *image = XGetImage(Open(), dcs[source - 1].drawable, sourceX, sourceY, width, height, AllPlanes, ZPixmap);
    GpRect rect = { x, y, width, height };
    BitmapData data;
    if (!image)
        return 0;
    GdipBitmapLockBits(dcs[dest - 1].selected, &rect, ImageLockModeWrite, PixelFormat32bppARGB, &data);
    for (int row = 0; row < height; row++)
        for (int column = 0; column < width; column++)
            ((uint32_t *)((char *)data.scan0 + row * data.stride))[column] = 0xFF000000 | XGetPixel(image, column, row);
    GdipBitmapUnlockBits(dcs[dest - 1].selected, &data);
    XDestroyImage(image);
    return 1;
}

/* Control.Handle on Mono is a child of the form's top-level X window, which is the one moved. */
int SetWindowPos(Window hWnd, Window after, int x, int y, int cx, int cy, unsigned flags)
{
    Window root, parent, *children;
    unsigned count;
    while (XQueryTree(Open(), hWnd, &root, &parent, &children, &count)) {
        XFree(children);
        if (parent == root)
            break;
        hWnd = parent;
    }
    XMoveResizeWindow(display, hWnd, x, y, cx, cy);
    XMapRaised(display, hWnd);
    XFlush(display);
    return 1;
}
