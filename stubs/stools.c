/*
 * Stand-in for the native libraries the game calls through Declare (see README):
 *  - stools.dll, the sound device: keeps, per handle, the bytes it was given, the volume and
 *    whether the sound plays, so STNumPlaying answers from STPlay / STLoop / STStop. It makes
 *    no sound.
 *  - gdi32 CreateRoundRectRgn and user32 SetWindowRgn: window shaping, which is not done here.
 * Mapped to by the dllmap entries in src/App.config.
 */
#include <stdlib.h>
#include <string.h>

#define MAX_HANDLES 256

struct track {
    unsigned char *bytes;
    int length;
    int volume;
    int playing;
    int looping;
};

static struct track tracks[MAX_HANDLES];

static struct track *get(int handle)
{
    return (handle >= 0 && handle < MAX_HANDLES) ? &tracks[handle] : NULL;
}

static int keep(int handle, const unsigned char *data, int length)
{
    struct track *t = get(handle);
    if (t == NULL || length < 0) return -1;
    free(t->bytes);
    t->bytes = malloc(length > 0 ? length : 1);
    if (length > 0) memcpy(t->bytes, data, length);
    t->length = length;
    t->volume = 100;
    t->playing = 0;
    t->looping = 0;
    return 0;
}

int STInit(int window, int flags) { (void)window; (void)flags; return 0; }

int STEnd(void)
{
    for (int i = 0; i < MAX_HANDLES; i++) {
        free(tracks[i].bytes);
        memset(&tracks[i], 0, sizeof tracks[i]);
    }
    return 0;
}

/* Raw data carries no length: a RIFF header gives it, anything else is kept empty. */
int STReadBytes(int handle, const unsigned char *data, int mode)
{
    int length = 0;
    (void)mode;
    if (memcmp(data, "RIFF", 4) == 0)
        length = 8 + (data[4] | data[5] << 8 | data[6] << 16 | data[7] << 24);
    return keep(handle, data, length);
}

int STReadOggBytes(int handle, const unsigned char *data, int length, int flags)
{
    (void)flags;
    return keep(handle, data, length);
}

int STPlay(int handle)
{
    struct track *t = get(handle);
    if (t == NULL) return -1;
    t->playing = 1;
    t->looping = 0;
    return 0;
}

int STLoop(int handle)
{
    struct track *t = get(handle);
    if (t == NULL) return -1;
    t->playing = 1;
    t->looping = 1;
    return 0;
}

int STStop(int handle, int fade)
{
    struct track *t = get(handle);
    (void)fade;
    if (t == NULL) return -1;
    t->playing = 0;
    return 0;
}

int STSetVolume(int handle, int volume)
{
    struct track *t = get(handle);
    if (t == NULL) return -1;
    t->volume = volume;
    return 0;
}

int STNumPlaying(int handle)
{
    struct track *t = get(handle);
    return (t != NULL && t->playing) ? 1 : 0;
}

int CreateRoundRectRgn(int left, int top, int right, int bottom, int width, int height)
{
    (void)left; (void)top; (void)right; (void)bottom; (void)width; (void)height;
    return 1;
}

int SetWindowRgn(int window, int region, int redraw)
{
    (void)window; (void)region; (void)redraw;
    return 1;
}
