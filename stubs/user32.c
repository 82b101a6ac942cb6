/*
 * Stand-in for user32.dll, so that the program runs under Mono on Linux: only the functions that
 * Forms/Controls/ListView.vb and Utility/SystemMenu.vb call. There is no native window or menu
 * here; each function returns the success value that Windows documents for it. Mono loads it
 * as libuser32.so.
 */
#include <stdint.h>

#define LVM_SETGROUPINFO 0x1093

static uintptr_t last_menu = 0x1000;

/* Returns what the messages the program sends give on success: the group's ID for
   LVM_SETGROUPINFO, and the previous (here empty) style or spacing for the others. */
intptr_t SendMessage(void *window, uint32_t message, intptr_t wParam, intptr_t lParam)
{
    return message == LVM_SETGROUPINFO ? wParam : 0;
}

/* A menu handle, never NULL; a new one for each call. */
void *GetSystemMenu(void *window, int revert) { return (void *)++last_menu; }
void *CreatePopupMenu(void) { return (void *)++last_menu; }

/* Nonzero is success. */
int InsertMenu(void *menu, int position, int flags, intptr_t id, const char *text) { return 1; }
int RemoveMenu(void *menu, uint32_t position, int flags) { return 1; }
int SetMenuItemBitmaps(void *menu, int position, int flags, void *unchecked, void *checked) { return 1; }

/* Both return the item's previous state: MF_UNCHECKED and MF_ENABLED are 0. */
uint32_t CheckMenuItem(void *menu, uint32_t id, int check) { return 0; }
intptr_t EnableMenuItem(void *menu, uint32_t id, int enable) { return 0; }
