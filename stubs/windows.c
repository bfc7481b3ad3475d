/* Stand-ins for the two Windows calls that the program makes, kernel32's WaitForSingleObject and
   gdi32's SetDIBitsToDevice, with the events that s2255.c sets; and a wrapper of mmap that keeps
   Mono's heap under 2 GiB, so that the 32-bit addresses the program hands on stay valid. Not
   Windows: libs2255.so holds them, and is preloaded (LD_PRELOAD) for the mmap wrapper. */
#define _GNU_SOURCE
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <sys/mman.h>
#include <sys/syscall.h>
#include <time.h>
#include <unistd.h>

enum { EVENTS = 16, FIRST_HANDLE = 0x100, WAIT_TIMEOUT = 0x102, WAIT_FAILED = -1, INFINITE = -1 };

static int signalled[EVENTS], events;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t changed = PTHREAD_COND_INITIALIZER;

int stub_event_new(void)
{
    pthread_mutex_lock(&lock);
    int handle = events < EVENTS ? FIRST_HANDLE + events++ : 0;
    pthread_mutex_unlock(&lock);
    return handle;
}

void stub_event_set(int handle, int state)
{
    pthread_mutex_lock(&lock);
    signalled[handle - FIRST_HANDLE] = state;
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
}

/* The events reset themselves: a wait that returns 0 takes the signal. */
int WaitForSingleObject(int handle, int ms)
{
    int i = handle - FIRST_HANDLE, result = WAIT_TIMEOUT;
    struct timespec end;
    clock_gettime(CLOCK_REALTIME, &end);
    end.tv_sec += ms / 1000;
    end.tv_nsec += ms % 1000 * 1000000L;
    if (end.tv_nsec >= 1000000000L) end.tv_sec++, end.tv_nsec -= 1000000000L;
    pthread_mutex_lock(&lock);
    if (i < 0 || i >= events) result = WAIT_FAILED;
    else {
        int waited = 0;
        while (!signalled[i] && waited != ETIMEDOUT)
            waited = ms == INFINITE ? pthread_cond_wait(&changed, &lock) : pthread_cond_timedwait(&changed, &lock, &end);
        if (signalled[i]) signalled[i] = 0, result = 0;
    }
    pthread_mutex_unlock(&lock);
    return result;
}

typedef struct {
    int32_t biSize, biWidth, biHeight;
    int16_t biPlanes, biBitCount;
    int32_t biCompression;
} BITMAPINFOHEADER;

int GdipGetDC(void *graphics, void **hdc);
int GdipReleaseDC(void *graphics, void *hdc);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);
int GdipDrawImageI(void *graphics, void *image, int x, int y);
int GdipDisposeImage(void *image);

/* Under Mono the device context is libgdiplus's graphics, busy while the program holds its device
   context: released to draw on, then taken again. Draws the given scan lines of a 24-bit BI_RGB
   DIB, their whole width, with their top left corner at XDest, YDest; the source rectangle's
   arguments are not used. Returns the number of lines drawn. */
int SetDIBitsToDevice(void *hdc, int x, int y, int cx, int cy, int xsrc, int ysrc, int start, int lines,
                      const uint8_t *bits, const BITMAPINFOHEADER *bmi, int use)
{
    int w = bmi->biWidth, h = abs(bmi->biHeight), stride = (w * 3 + 3) & ~3, drawn = 0;
    if (bmi->biBitCount != 24 || bmi->biCompression != 0 || w <= 0 || lines <= 0 || start < 0 || start + lines > h)
        return 0;
    uint32_t *argb = malloc((size_t)w * lines * 4);
    for (int j = 0; j < lines; j++) {
        const uint8_t *s = bits + (size_t)stride * (bmi->biHeight > 0 ? lines - 1 - j : j);
        for (int i = 0; i < w; i++)
            argb[j * w + i] = 0xff000000u | s[3 * i + 2] << 16 | s[3 * i + 1] << 8 | s[3 * i];
    }
    void *bitmap, *again;
    GdipReleaseDC(hdc, hdc);
    if (GdipCreateBitmapFromScan0(w, lines, w * 4, 0x26200a, argb, &bitmap) == 0) {
        if (GdipDrawImageI(hdc, bitmap, x, y + (bmi->biHeight > 0 ? h - start - lines : start)) == 0) drawn = lines;
        GdipDisposeImage(bitmap);
    }
    GdipGetDC(hdc, &again);
    free(argb);
    return drawn;
}

/* Anonymous mappings with no address asked for go under 2 GiB (x86-64's MAP_32BIT), else anywhere. */
void *mmap(void *addr, size_t length, int prot, int flags, int fd, off_t offset)
{
#ifdef MAP_32BIT
    if (!addr && flags & MAP_ANONYMOUS) {
        void *low = (void *)syscall(SYS_mmap, addr, length, prot, flags | MAP_32BIT, fd, offset);
        if (low != MAP_FAILED) return low;
    }
#endif
    return (void *)syscall(SYS_mmap, addr, length, prot, flags, fd, offset);
}
void *mmap64(void *, size_t, int, int, int, off_t) __attribute__((alias("mmap")));
