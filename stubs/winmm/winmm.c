/*
 * Stand-in for winmm.dll, the Windows sound API: it is not the real library. Mono loads it as
 * libwinmm.so from beside the .exe. It offers one playback device and, instead of playing, appends
 * every block written to it to a raw 16-bit PCM file: the file that the environment variable
 * WINMM_OUTPUT names, else waveout.pcm in the working directory. Opening the device starts the
 * file anew. Only the functions that the program calls are here, with the signatures of its
 * Declare lines.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MMSYSERR_NOERROR 0
#define MMSYSERR_ERROR 1
#define MMSYSERR_BADDEVICEID 2
#define MMSYSERR_INVALHANDLE 5
#define WAVERR_BADFORMAT 32
#define WAVE_FORMAT_PCM 1
#define WHDR_DONE 1
#define WHDR_PREPARED 2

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
} WAVEOUT;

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
    *handle = malloc(sizeof **handle);
    (*handle)->file = file;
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
    fwrite(header->lpData, 1, header->dwBufferLength, handle->file);
    fflush(handle->file);
    header->dwFlags |= WHDR_DONE;
    return MMSYSERR_NOERROR;
}

int waveOutReset(WAVEOUT *handle) { return handle ? MMSYSERR_NOERROR : MMSYSERR_INVALHANDLE; }

int waveOutClose(WAVEOUT *handle) {
    if (!handle) return MMSYSERR_INVALHANDLE;
    fclose(handle->file);
    free(handle);
    return MMSYSERR_NOERROR;
}
