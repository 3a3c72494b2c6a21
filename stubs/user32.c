/*
 * Stand-in for the few Windows user32 functions that the widgets call, for Mono on Linux, where
 * there is no user32. The .config file beside each calling assembly maps "user32" to this
 * library. A window's system menu is kept here as a plain list of items, so that WidgetForm can
 * empty and rebuild it; there is no real menu to draw.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define MF_BYPOSITION 0x400u
#define MAX_MENUS 1024

typedef struct { uint32_t id; uint32_t flags; char *text; } item_t;
typedef struct { intptr_t hwnd; int count, capacity; item_t *items; } menu_t;

static menu_t menus[MAX_MENUS];
static int menu_count;

static menu_t *menu_of(intptr_t hmenu) {
    return (hmenu >= 1 && hmenu <= menu_count) ? &menus[hmenu - 1] : NULL;
}

/* The handle of the window's system menu (1-based index of its list), made on first use. */
intptr_t GetSystemMenu(intptr_t hwnd, int revert) {
    int i;
    for (i = 0; i < menu_count; i++)
        if (menus[i].hwnd == hwnd) break;
    if (i == menu_count) {
        if (menu_count == MAX_MENUS) return 0;
        menus[menu_count++].hwnd = hwnd;
    }
    if (revert) menus[i].count = 0;
    return i + 1;
}

int AppendMenu(intptr_t hmenu, uint32_t flags, uint32_t id, const char *text) {
    menu_t *m = menu_of(hmenu);
    if (!m) return 0;
    if (m->count == m->capacity) {
        int capacity = m->capacity ? m->capacity * 2 : 8;
        item_t *items = realloc(m->items, capacity * sizeof(item_t));
        if (!items) return 0;
        m->items = items;
        m->capacity = capacity;
    }
    m->items[m->count].id = id;
    m->items[m->count].flags = flags;
    m->items[m->count].text = text ? strdup(text) : NULL;
    m->count++;
    return 1;
}

/* Removes the item at a position (MF_BYPOSITION) or with a command id; 0 when there is none. */
int DeleteMenu(intptr_t hmenu, uint32_t position, uint32_t flags) {
    menu_t *m = menu_of(hmenu);
    int i = -1, j;
    if (!m) return 0;
    if (flags & MF_BYPOSITION) {
        if (position < (uint32_t)m->count) i = (int)position;
    } else {
        for (j = 0; j < m->count; j++)
            if (m->items[j].id == position) { i = j; break; }
    }
    if (i < 0) return 0;
    free(m->items[i].text);
    memmove(&m->items[i], &m->items[i + 1], (m->count - i - 1) * sizeof(item_t));
    m->count--;
    return 1;
}

int DrawMenuBar(intptr_t hwnd) {
    int i;
    for (i = 0; i < menu_count; i++)
        if (menus[i].hwnd == hwnd) return 1;
    return 0;
}

/* The combo box's parts are Mono's own controls, not native windows: only its handle is known. */
typedef struct { int left, top, right, bottom; } rect_t;
typedef struct {
    int cbSize; rect_t rcItem, rcButton; int stateButton; intptr_t hwndCombo, hwndEdit, hwndList;
} comboboxinfo_t;

int GetComboBoxInfo(intptr_t hwnd, comboboxinfo_t *info) {
    if (!info) return 0;
    memset(&info->rcItem, 0, sizeof(*info) - sizeof(info->cbSize));
    info->hwndCombo = hwnd;
    return 1;
}

/* Mono draws its own scroll bars and caret: there is nothing native to show or hide. */
int ShowScrollBar(intptr_t hwnd, int bar, int show) { return hwnd != 0; }

int HideCaret(intptr_t hwnd) { return 1; }

/* There is no WinHelp engine here. */
int WinHelp(intptr_t hwnd, const char *file, uint32_t command, const char *data) { return 0; }
