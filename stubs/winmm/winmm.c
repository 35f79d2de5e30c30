/*
 * Stand-in for winmm.dll, the Windows sound API: it is not the real library. Mono loads it as
 * libwinmm.so from beside the .exe. It offers one playback device and, instead of playing, appends
 * every block written to it to a raw 16-bit PCM file: the file that the environment variable
 * WINMM_OUTPUT names, else waveout.pcm in the working directory. Opening the device starts the
 * file anew. As a device does, it takes the blocks in turn, each for as long as it would play:
 * a block stays queued (WHDR_INQUEUE) until its time is up, and only then is it read from its
 * buffer, appended to the file and marked WHDR_DONE. Only the functions that the program calls
 * are here, with the signatures of its Declare lines.
 */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MMSYSERR_NOERROR 0
#define MMSYSERR_ERROR 1
#define MMSYSERR_BADDEVICEID 2
#define MMSYSERR_INVALHANDLE 5
#define WAVERR_BADFORMAT 32
#define WAVERR_STILLPLAYING 33
#define WAVE_FORMAT_PCM 1
#define WHDR_DONE 1
#define WHDR_PREPARED 2
#define WHDR_INQUEUE 16
#define QUEUE_SIZE 1024

typedef struct {
    short wMid, wPid;
    int vDriverVersion;
    char szPname[32];
    int dwFormats;
    short wChannels;
    int dwSupport;
} WAVEOUTCAPS;

typedef struct {
    short wFormatTag, nChannels;
    int nSamplesPerSec, nAvgBytesPerSec;
    short nBlockAlign, wBitsPerSample;
} WAVEFORMATEX;

typedef struct {
    char *lpData;
    int dwBufferLength, dwBytesRecorded;
    void *dwUser;
    int dwFlags, dwLoops;
    void *lpNext;
    int reserved;
} WAVEHDR;

typedef struct {
    FILE *file;
    int bytesPerSec, head, count, open;
    WAVEHDR *queue[QUEUE_SIZE];
    double due[QUEUE_SIZE], end;   /* when each queued block, and the last one, has played */
    pthread_mutex_t lock;
    pthread_t player;
} WAVEOUT;

static double now(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

/* Takes the block at the head of the queue off it and marks it done. */
static void finish(WAVEOUT *w) {
    WAVEHDR *header = w->queue[w->head];
    header->dwFlags = (header->dwFlags & ~WHDR_INQUEUE) | WHDR_DONE;
    w->head = (w->head + 1) % QUEUE_SIZE;
    w->count--;
}

static void *play(void *arg) {
    WAVEOUT *w = arg;
    struct timespec tick = {0, 1000000};
    pthread_mutex_lock(&w->lock);
    while (w->open) {
        while (w->count && now() >= w->due[w->head]) {
            fwrite(w->queue[w->head]->lpData, 1, w->queue[w->head]->dwBufferLength, w->file);
            fflush(w->file);
            finish(w);
        }
        pthread_mutex_unlock(&w->lock);
        nanosleep(&tick, NULL);
        pthread_mutex_lock(&w->lock);
    }
    pthread_mutex_unlock(&w->lock);
    return NULL;
}

int waveOutGetNumDevs(void) { return 1; }

int waveOutGetDevCapsA(int device, WAVEOUTCAPS *caps, int size) {
    if (device != 0) return MMSYSERR_BADDEVICEID;
    memset(caps, 0, sizeof *caps);
    strcpy(caps->szPname, "PCM File Output (stand-in)");
    caps->wChannels = 2;
    return MMSYSERR_NOERROR;
}

int waveOutOpen(WAVEOUT **handle, int device, WAVEFORMATEX *format, void *callback, int instance, int flags) {
    const char *path = getenv("WINMM_OUTPUT");
    if (device != -1 && device != 0) return MMSYSERR_BADDEVICEID;
    if (format->wFormatTag != WAVE_FORMAT_PCM) return WAVERR_BADFORMAT;
    FILE *file = fopen(path && *path ? path : "waveout.pcm", "wb");
    if (!file) return MMSYSERR_ERROR;
    *handle = calloc(1, sizeof **handle);
    (*handle)->file = file;
    (*handle)->bytesPerSec = format->nAvgBytesPerSec;
    (*handle)->open = 1;
    pthread_mutex_init(&(*handle)->lock, NULL);
    pthread_create(&(*handle)->player, NULL, play, *handle);
    return MMSYSERR_NOERROR;
}

int waveOutPrepareHeader(WAVEOUT *handle, WAVEHDR *header, int size) {
    if (!handle) return MMSYSERR_INVALHANDLE;
    header->dwFlags |= WHDR_PREPARED;
    return MMSYSERR_NOERROR;
}

int waveOutUnprepareHeader(WAVEOUT *handle, WAVEHDR *header, int size) {
    if (!handle) return MMSYSERR_INVALHANDLE;
    header->dwFlags &= ~WHDR_PREPARED;
    return MMSYSERR_NOERROR;
}

int waveOutWrite(WAVEOUT *handle, WAVEHDR *header, int size) {
    if (!handle) return MMSYSERR_INVALHANDLE;
    if (header->dwFlags & WHDR_INQUEUE) return WAVERR_STILLPLAYING;
    pthread_mutex_lock(&handle->lock);
    if (handle->count == QUEUE_SIZE) {
        pthread_mutex_unlock(&handle->lock);
        return MMSYSERR_ERROR;
    }
    double start = now();
    if (handle->end < start) handle->end = start;
    handle->end += (double)header->dwBufferLength / handle->bytesPerSec;
    int last = (handle->head + handle->count++) % QUEUE_SIZE;
    handle->queue[last] = header;
    handle->due[last] = handle->end;
    header->dwFlags = (header->dwFlags & ~WHDR_DONE) | WHDR_INQUEUE;
    pthread_mutex_unlock(&handle->lock);
    return MMSYSERR_NOERROR;
}

/* Stops playing: the queued blocks are marked done without being played. */
int waveOutReset(WAVEOUT *handle) {
    if (!handle) return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&handle->lock);
    while (handle->count) finish(handle);
    handle->end = 0;
    pthread_mutex_unlock(&handle->lock);
    return MMSYSERR_NOERROR;
}

int waveOutClose(WAVEOUT *handle) {
    if (!handle) return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&handle->lock);
    handle->open = 0;
    pthread_mutex_unlock(&handle->lock);
    pthread_join(handle->player, NULL);
    fclose(handle->file);
    free(handle);
    return MMSYSERR_NOERROR;
}
