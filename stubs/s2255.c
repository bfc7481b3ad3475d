/* Stand-in for s2255.dll, the capture board's driver: not the real driver. It pretends to be one
   board with four channels and makes up its pictures (a moving bar and a frame count), so that the
   program's capture jobs run where neither the board nor its driver can be had. Only the calls the
   program makes are here. Built with windows.c into libs2255.so (see Makefile). */
#include <pthread.h>
#include <stdint.h>
#include <string.h>
#include <unistd.h>

int stub_event_new(void);
void stub_event_set(int handle, int state);

typedef struct {
    int32_t biSize, biWidth, biHeight;
    int16_t biPlanes, biBitCount;
    int32_t biCompression, biSizeImage, biXPelsPerMeter, biYPelsPerMeter, biClrUsed, biClrImportant;
} BITMAPINFOHEADER;

typedef struct { int32_t format, scaling, color, fdec, bright, contrast, saturation, hue, reserved; } MODE2255;

enum { CHANNELS = 4, MAX_FRAMES = 64, NTSC = 1, PAL = 2, SCALE_4CIFS = 1, SCALE_1CIFS = 3, COLOR_RGB = 3 };

struct channel {
    MODE2255 mode;
    int nframes;
    const int32_t *buffer;       /* the registered BUFFER2255, read again for each frame */
    int held[MAX_FRAMES];        /* filled, and not yet given back by S2255_DqBuf */
    int event, running;
    unsigned count;              /* pictures made so far */
    pthread_t thread;
};

static struct { int open, handle, opens; struct channel chn[CHANNELS]; } board;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t given_back = PTHREAD_COND_INITIALIZER;

static struct channel *channel(int hdev, int chn)
{
    return board.open && hdev == board.handle && chn >= 1 && chn <= CHANNELS ? &board.chn[chn - 1] : 0;
}

/* A channel whose mode has been set: its pictures have a size. */
static struct channel *set_channel(int hdev, int chn)
{
    struct channel *c = channel(hdev, chn);
    return c && c->mode.format ? c : 0;
}

static int width(const MODE2255 *m) { return (m->format == PAL ? 768 : 640) / (m->scaling == SCALE_1CIFS ? 2 : 1); }
static int height(const MODE2255 *m) { return (m->format == PAL ? 576 : 480) / (m->scaling == SCALE_4CIFS ? 1 : 2); }
static int image_size(const MODE2255 *m) { return width(m) * height(m) * 3; }

static void fill_header(BITMAPINFOHEADER *h, const MODE2255 *m)
{
    memset(h, 0, sizeof *h);
    h->biSize = sizeof *h;
    h->biWidth = width(m);
    h->biHeight = height(m);
    h->biPlanes = 1;
    h->biBitCount = 24;
    h->biSizeImage = image_size(m);
}

/* One made-up picture, 24-bit and bottom-up: a blue gradient, a white bar that moves right from
   frame to frame, and the frame count in large digits at the top left. */
static void paint(uint8_t *p, const MODE2255 *m, unsigned count)
{
    /* Digits of three by five dots, read from the top left, one bit a dot. */
    static const uint16_t font[10] = { 0x7b6f, 0x2c97, 0x73e7, 0x73cf, 0x5bc9, 0x79cf, 0x79ef, 0x7249, 0x7bef, 0x7bcf };
    enum { DIGITS = 6, SCALE = 8, LEFT = 16, TOP = 16 };
    int w = width(m), h = height(m), bar = count * 8 % w;
    for (int y = 0; y < h; y++) {
        uint8_t *row = p + (size_t)(h - 1 - y) * w * 3;
        for (int x = 0; x < w; x++) {
            int lit = x >= bar && x < bar + w / 16, dx = (x - LEFT) / SCALE, dy = (y - TOP) / SCALE;
            if (x >= LEFT && y >= TOP && dx < DIGITS * 4 && dy < 5 && dx % 4 < 3) {
                unsigned digit = count;
                for (int i = dx / 4; i < DIGITS - 1; i++) digit /= 10;
                lit |= font[digit % 10] >> (14 - dy * 3 - dx % 4) & 1;
            }
            row[3 * x] = lit ? 255 : 64 + 128 * y / h;
            row[3 * x + 1] = row[3 * x + 2] = lit ? 255 : 32;
        }
    }
}

/* Fills the registered buffers in turn at the mode's frame rate, each again only once given back. */
static void *acquire(void *arg)
{
    struct channel *c = arg;
    for (int i = 0;; i = (i + 1) % c->nframes) {
        pthread_mutex_lock(&lock);
        while (c->running && c->held[i]) pthread_cond_wait(&given_back, &lock);
        int running = c->running;
        pthread_mutex_unlock(&lock);
        if (!running) return 0;
        paint((uint8_t *)(uintptr_t)(uint32_t)c->buffer[1 + i], &c->mode, c->count++);
        pthread_mutex_lock(&lock);
        c->held[i] = 1;
        pthread_mutex_unlock(&lock);
        stub_event_set(c->event, 1);
        usleep(1000000 * c->mode.fdec / (c->mode.format == PAL ? 25 : 30));
    }
}

static int stop(struct channel *c)
{
    pthread_mutex_lock(&lock);
    int running = c->running;
    c->running = 0;
    pthread_cond_broadcast(&given_back);
    pthread_mutex_unlock(&lock);
    if (running) pthread_join(c->thread, 0);
    return running ? 0 : -1;
}

int S2255_DeviceOpen(int number, int *hdev)
{
    if (number != 0 || board.open) return -1;
    for (int i = 0; i < CHANNELS; i++) {
        memset(&board.chn[i].mode, 0, sizeof board.chn[i].mode);
        board.chn[i].nframes = 0;
    }
    board.open = 1;
    *hdev = board.handle = ++board.opens;
    return 0;
}

int S2255_DeviceClose(int hdev)
{
    if (!board.open || hdev != board.handle) return -1;
    for (int i = 0; i < CHANNELS; i++) stop(&board.chn[i]);
    board.open = 0;
    return 0;
}

int S2255_SetMode(int hdev, int chn, const MODE2255 *mode)
{
    struct channel *c = channel(hdev, chn);
    int f = mode->fdec;
    if (!c || c->running || (mode->format != NTSC && mode->format != PAL) || mode->scaling < SCALE_4CIFS
        || mode->scaling > SCALE_1CIFS || (mode->color & 0xff) != COLOR_RGB || (f != 1 && f != 2 && f != 3 && f != 5))
        return -1;
    c->mode = *mode;
    return 0;
}

/* pbuf is a BUFFER2255: the number of frames, then each frame's address as 32 bits. It is kept, not
   copied: each frame's address is read from it when that frame is filled. */
int S2255_RegBuffer(int hdev, int chn, const int32_t *pbuf, int size)
{
    struct channel *c = set_channel(hdev, chn);
    if (!c || c->running || pbuf[0] < 1 || pbuf[0] > MAX_FRAMES || size < image_size(&c->mode)) return -1;
    c->nframes = pbuf[0];
    c->buffer = pbuf;
    return 0;
}

int S2255_fill_bmi_vbhelper(int hdev, BITMAPINFOHEADER *bmi, int chn, int frm)
{
    struct channel *c = set_channel(hdev, chn);
    if (!c) return -1;
    fill_header(bmi, &c->mode);
    return 0;
}

int S2255_StartAcquire(int hdev, int chn, int *hevent)
{
    struct channel *c = channel(hdev, chn);
    if (!c || c->running || c->nframes == 0) return -1;
    if (!c->event) c->event = stub_event_new();
    stub_event_set(c->event, 0);    /* clears an earlier start's signal that no one waited for */
    memset(c->held, 0, sizeof c->held);
    c->running = 1;
    if (pthread_create(&c->thread, 0, acquire, c) != 0) {
        c->running = 0;
        return -1;
    }
    *hevent = c->event;
    return 0;
}

int S2255_DqBuf(int hdev, int chn, int frm)
{
    struct channel *c = channel(hdev, chn);
    if (!c || frm < 0 || frm >= c->nframes) return -1;
    pthread_mutex_lock(&lock);
    c->held[frm] = 0;
    pthread_cond_broadcast(&given_back);
    pthread_mutex_unlock(&lock);
    return 0;
}

int S2255_StopAcquire(int hdev, int chn)
{
    struct channel *c = channel(hdev, chn);
    return c ? stop(c) : -1;
}

int S2255_GrabFrame(int hdev, int chn, uint8_t *frame, int size, int timeout, BITMAPINFOHEADER *bmi)
{
    struct channel *c = set_channel(hdev, chn);
    if (!c || size < image_size(&c->mode)) return -1;
    paint(frame, &c->mode, c->count++);
    if (bmi) fill_header(bmi, &c->mode);
    return 0;
}
