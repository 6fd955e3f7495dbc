/*
 * Stand-in for the Windows DLL functions that Tetris declares (user32 and winmm.dll), which Mono
 * can't load here. Tetris.exe.config maps both names to this library. Only the functions that
 * the Declare lines name, with their signatures:
 *   GetAsyncKeyState        - the real state of a key on the X display the program runs on
 *   timeGetTime             - milliseconds from a monotonic clock
 *   timeBeginPeriod         - succeeds
 *   mciSendStringA          - the sound device is not rebuilt: each command goes to standard error
 *   EnumDisplaySettingsA    - the display is not rebuilt: succeeds, leaving the mode as given
 *   ChangeDisplaySettingsA  - the display is not rebuilt: reports the requested size on standard
 *                             error and succeeds; the screen is not changed
 */
#include <stdio.h>
#include <time.h>
#include <X11/Xlib.h>
#include <X11/keysym.h>

/* The fields of frmGame's DEVMODE structure, in its order. */
typedef struct {
    char dmDeviceName[32];
    short dmSpecVersion, dmDriverVersion, dmSize, dmDriverExtra;
    int dmFields;
    short dmOrientation, dmPaperSize, dmPaperLength, dmPaperWidth, dmScale, dmCopies,
        dmDefaultSource, dmPrintQuality, dmColor, dmDuplex, dmYResolution, dmTTOption, dmCollate;
    char dmFormName[32];
    short dmUnusedPadding;
    int dmBitsPerPel, dmPelsWidth, dmPelsHeight, dmDisplayFlags, dmDisplayFrequency;
} DEVMODE;

short GetAsyncKeyState(int vkey)
{
    static Display *display;
    char keys[32];
    KeySym sym;
    KeyCode code;

    switch (vkey) {
    case 32: sym = XK_space; break;
    case 37: sym = XK_Left; break;
    case 38: sym = XK_Up; break;
    case 39: sym = XK_Right; break;
    case 40: sym = XK_Down; break;
    default: return 0;
    }
    if (!display && !(display = XOpenDisplay(NULL)))
        return 0;
    code = XKeysymToKeycode(display, sym);
    XQueryKeymap(display, keys);
    return (keys[code / 8] >> (code % 8)) & 1 ? (short)0x8000 : 0;
}

int timeGetTime(void)
{
    struct timespec now;

    clock_gettime(CLOCK_MONOTONIC, &now);
    return (int)((unsigned)now.tv_sec * 1000u + (unsigned)(now.tv_nsec / 1000000));
}

int timeBeginPeriod(int period)
{
    (void)period;
    return 0;
}

int mciSendStringA(const char *command, char *returnString, int returnLength, int callback)
{
    (void)returnString; (void)returnLength; (void)callback;
    fprintf(stderr, "mciSendString: %s\n", command);
    return 0;
}

int EnumDisplaySettingsA(int deviceName, int modeNum, DEVMODE *mode)
{
    (void)deviceName; (void)modeNum; (void)mode;
    return 1;
}

int ChangeDisplaySettingsA(DEVMODE *mode, int flags)
{
    (void)flags;
    fprintf(stderr, "ChangeDisplaySettings: %d x %d\n", mode->dmPelsWidth, mode->dmPelsHeight);
    return 0;
}
