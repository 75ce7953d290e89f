/* Stand-in for the Windows user32.dll system-menu calls (GetSystemMenu, GetMenuItemCount,
   RemoveMenu, DrawMenuBar), for Mono on machines without Windows. Each window's system menu
   is the standard list of seven entries: Restore, Move, Size, Minimize, Maximize, a separator
   and Close. */
#include <stdlib.h>
#include <stdint.h>
#include <pthread.h>

#define MF_BYPOSITION 0x400
#define SC_CLOSE 0xF060

static const unsigned standard_menu[] = { 0xF120, 0xF010, 0xF000, 0xF020, 0xF030, 0, SC_CLOSE };
#define STANDARD_COUNT (sizeof standard_menu / sizeof standard_menu[0])

struct menu {
    void *hwnd;
    unsigned items[STANDARD_COUNT];
    int count;
    struct menu *next;
};

static struct menu *menus;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static void reset(struct menu *m)
{
    for (int i = 0; i < (int)STANDARD_COUNT; i++)
        m->items[i] = standard_menu[i];
    m->count = STANDARD_COUNT;
}

/* bRevert resets the window's menu to the standard one and returns no handle. */
void *GetSystemMenu(void *hwnd, int bRevert)
{
    struct menu *m;
    if (!hwnd)
        return NULL;
    pthread_mutex_lock(&lock);
    for (m = menus; m && m->hwnd != hwnd; m = m->next)
        ;
    if (!m && (m = malloc(sizeof *m))) {
        m->hwnd = hwnd;
        reset(m);
        m->next = menus;
        menus = m;
    } else if (m && bRevert)
        reset(m);
    pthread_mutex_unlock(&lock);
    return bRevert ? NULL : m;
}

int GetMenuItemCount(void *hmenu)
{
    return hmenu ? ((struct menu *)hmenu)->count : -1;
}

/* Removes the entry at uPosition (MF_BYPOSITION) or the entry whose command is uPosition. */
int RemoveMenu(void *hmenu, unsigned uPosition, unsigned uFlags)
{
    struct menu *m = hmenu;
    int at = -1;
    if (!m)
        return 0;
    pthread_mutex_lock(&lock);
    if (uFlags & MF_BYPOSITION)
        at = uPosition < (unsigned)m->count ? (int)uPosition : -1;
    else
        for (int i = 0; i < m->count; i++)
            if (m->items[i] == uPosition && uPosition != 0)
                at = i;
    if (at >= 0) {
        for (int i = at; i < m->count - 1; i++)
            m->items[i] = m->items[i + 1];
        m->count--;
    }
    pthread_mutex_unlock(&lock);
    return at >= 0;
}

int DrawMenuBar(void *hwnd)
{
    return hwnd != NULL;
}
