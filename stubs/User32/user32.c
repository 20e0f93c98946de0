/* Stand-in for the two user32.dll keyboard calls of 005's KeypadDevice (keybd_event, GetKeyState):
   it keeps the toggle state of each virtual key, flipped by a key press that keybd_event sends,
   and GetKeyState reports it in its low bit as Windows does. No keyboard is driven. Built as
   libuser32.so beside Evsator.dll, where Mono looks for "user32.dll". */
#include <stdint.h>

#define KEYEVENTF_KEYUP 0x2

static unsigned char toggled[256];

void keybd_event(unsigned char vk, unsigned char scan, int32_t flags, int32_t extra)
{
    (void)scan; (void)extra;
    if (!(flags & KEYEVENTF_KEYUP))
        toggled[vk] ^= 1;
}

uint16_t GetKeyState(int32_t key)
{
    return toggled[key & 0xff];
}
