/*
 * STAND-IN: not Windows' user32.dll. frmSpectrum polls the keyboard with user32's
 * GetAsyncKeyState, a Windows DLL that Mono does not have. This library exports that one call
 * and answers it from the real X keyboard state (XQueryKeymap): the high bit (0x8000) is set
 * while the key is down. It knows the virtual-key codes the emulator asks for: letters, digits,
 * Enter, Space, Backspace, Shift and Control (with their left/right codes) and the cursor keys.
 * Built by the project's build as libuser32.dll.so beside the exe, where Mono looks for
 * "user32.dll".
 */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <stdint.h>

static Display *display;

static int keysym_down(const char keymap[32], KeySym sym)
{
    KeyCode code = XKeysymToKeycode(display, sym);
    return code != 0 && (keymap[code >> 3] & (1 << (code & 7))) != 0;
}

int16_t GetAsyncKeyState(int vKey)
{
    char keymap[32];
    KeySym first = NoSymbol, second = NoSymbol;

    if (display == NULL && (display = XOpenDisplay(NULL)) == NULL)
        return 0;

    if (vKey >= 'A' && vKey <= 'Z')
        first = XK_a + (vKey - 'A');
    else if (vKey >= '0' && vKey <= '9')
        first = XK_0 + (vKey - '0');
    else
        switch (vKey) {
        case 0x08: first = XK_BackSpace; break;
        case 0x0D: first = XK_Return; second = XK_KP_Enter; break;
        case 0x10: first = XK_Shift_L; second = XK_Shift_R; break;   /* VK_SHIFT */
        case 0x11: first = XK_Control_L; second = XK_Control_R; break; /* VK_CONTROL */
        case 0x20: first = XK_space; break;
        case 0x25: first = XK_Left; break;
        case 0x26: first = XK_Up; break;
        case 0x27: first = XK_Right; break;
        case 0x28: first = XK_Down; break;
        case 0xA0: first = XK_Shift_L; break;
        case 0xA1: first = XK_Shift_R; break;
        case 0xA2: first = XK_Control_L; break;
        case 0xA3: first = XK_Control_R; break;
        default: return 0;
        }

    XQueryKeymap(display, keymap);
    if (keysym_down(keymap, first) || (second != NoSymbol && keysym_down(keymap, second)))
        return (int16_t)0x8000;
    return 0;
}
