/* Stand-in for winmm's joyGetPosEx, which GtaJoypad declares and Mono lacks: one joypad, number 0,
   reports the state that the host sets with joySetState (centred, no button, by default); any other
   number answers JOYERR_UNPLUGGED and leaves the structure as it was. */
#include <string.h>

typedef struct {
    int dwSize, dwFlags, dwXpos, dwYpos, dwZpos, dwRpos, dwUpos, dwVpos;
    int dwButtons, dwButtonNumber, dwPOV, dwReserved1, dwReserved2;
} JOYINFOEX;

static JOYINFOEX state = { sizeof(JOYINFOEX), 255, 32767, 32767, 32767, 32767, 32767, 32767, 0, 0, 65535, 0, 0 };

/* For the host: the buttons' mask, the D-pad (hundredths of a degree, 65535 centred) and the axes. */
void joySetState(int buttons, int pov, int x, int y, int z, int r)
{
    state.dwButtons = buttons;
    state.dwButtonNumber = __builtin_popcount((unsigned)buttons);
    state.dwPOV = pov;
    state.dwXpos = x;
    state.dwYpos = y;
    state.dwZpos = z;
    state.dwRpos = r;
}

int joyGetPosEx(unsigned id, JOYINFOEX *info)
{
    int size = info->dwSize, flags = info->dwFlags;
    if (id != 0)
        return 167;
    memcpy(info, &state, sizeof state);
    info->dwSize = size;
    info->dwFlags = flags;
    return 0;
}
