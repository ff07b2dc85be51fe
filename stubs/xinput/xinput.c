/*
 * STAND-IN: not Windows' xinput1_4.dll, and no game controller. SpectrumGameController polls
 * controller 0 through XInputGetState, a Windows DLL that Mono does not have, and these machines
 * have no game controller. This library exports that one call and answers for controller 0 from
 * the real X keyboard state (XQueryKeymap) of the numeric keypad, used as a pad: keypad 8 / 2 /
 * 4 / 6 = D-pad up / down / left / right, keypad 0 = button A (fire), keypad 5 = button X
 * (space). Triggers and sticks stay at rest. Any other controller, or no X display, answers
 * "not connected". Built by the project's build as libxinput1_4.dll.so beside the exe, where
 * Mono looks for "xinput1_4.dll".
 */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <stdint.h>
#include <string.h>

#define ERROR_SUCCESS 0u
#define ERROR_DEVICE_NOT_CONNECTED 1167u

typedef struct {
    uint16_t buttons;
    uint8_t left_trigger;
    uint8_t right_trigger;
    int16_t thumb_lx, thumb_ly, thumb_rx, thumb_ry;
} gamepad;

typedef struct {
    uint32_t packet_number;
    gamepad pad;
} controller_state;

static Display *display;

static const struct { KeySym key; uint16_t button; } pad_keys[] = {
    { XK_KP_8, 0x0001 },  /* D-pad up */
    { XK_KP_2, 0x0002 },  /* D-pad down */
    { XK_KP_4, 0x0004 },  /* D-pad left */
    { XK_KP_6, 0x0008 },  /* D-pad right */
    { XK_KP_0, 0x1000 },  /* A */
    { XK_KP_5, 0x4000 },  /* X */
};

uint32_t XInputGetState(uint32_t user_index, controller_state *state)
{
    char keymap[32];
    size_t i;

    if (user_index != 0 || (display == NULL && (display = XOpenDisplay(NULL)) == NULL))
        return ERROR_DEVICE_NOT_CONNECTED;

    memset(state, 0, sizeof *state);
    XQueryKeymap(display, keymap);
    for (i = 0; i < sizeof pad_keys / sizeof pad_keys[0]; i++) {
        KeyCode code = XKeysymToKeycode(display, pad_keys[i].key);
        if (code != 0 && (keymap[code >> 3] & (1 << (code & 7))) != 0)
            state->pad.buttons |= pad_keys[i].button;
    }
    return ERROR_SUCCESS;
}
