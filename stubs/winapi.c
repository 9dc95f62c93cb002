/* Stand-in for the few calls of Windows' user32, shell32 and ole32 that the extension and the
   example host make; this machine has no Windows. gcc builds it into libuser32.so,
   libshell32.so and libole32.so (stubs/winapi.targets), which Mono loads for those DLLs.
   Strings are UTF-16, as Mono passes them; structures are laid out as on 64-bit Windows. */
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef uint16_t WCHAR;

enum { MIIM_STATE = 0x1, MIIM_ID = 0x2, MIIM_SUBMENU = 0x4, MIIM_TYPE = 0x10, MIIM_STRING = 0x40,
       MIIM_FTYPE = 0x100, MFT_SEPARATOR = 0x800, MFT_BITMAP = 0x4, MFT_OWNERDRAW = 0x100 };
enum { ERROR_INVALID_PARAMETER = 87, ERROR_INVALID_MENU_HANDLE = 1401, TYMED_HGLOBAL = 1 };

typedef struct {
    uint32_t cbSize, fMask, fType, fState, wID;
    void *hSubMenu, *hbmpChecked, *hbmpUnchecked;
    uintptr_t dwItemData;
    WCHAR *dwTypeData;
    uint32_t cch;
    void *hbmpItem;
} MENUITEMINFOW;

typedef struct { uint32_t id, type, state; void *sub; WCHAR *text; } Item;
typedef struct Menu { struct Menu *next; uint32_t count; Item *items; } Menu;

static Menu *menus;

static Menu *find_menu(void *handle)
{
    for (Menu *m = menus; m; m = m->next)
        if (m == handle)
            return m;
    errno = ERROR_INVALID_MENU_HANDLE;
    return NULL;
}

static uint32_t wlen(const WCHAR *s)
{
    uint32_t n = 0;
    while (s && s[n])
        n++;
    return n;
}

/* Copies at most cch - 1 characters and a NUL; returns the characters copied. */
static uint32_t wcopy(WCHAR *dst, const WCHAR *src, uint32_t cch)
{
    uint32_t n = wlen(src);
    if (cch == 0)
        return 0;
    if (n > cch - 1)
        n = cch - 1;
    if (n)
        memcpy(dst, src, n * sizeof(WCHAR));
    dst[n] = 0;
    return n;
}

static int has_text(uint32_t mask, uint32_t type)
{
    return (mask & MIIM_STRING) ||
           ((mask & MIIM_TYPE) && !(type & (MFT_SEPARATOR | MFT_BITMAP | MFT_OWNERDRAW)));
}

void *CreatePopupMenu(void)
{
    Menu *m = calloc(1, sizeof *m);
    m->next = menus;
    menus = m;
    return m;
}

/* Items are addressed by position, the way every caller here addresses them. */
int InsertMenuItemW(void *hMenu, uint32_t uItem, int fByPosition, const MENUITEMINFOW *mii)
{
    Menu *m = find_menu(hMenu);
    if (!m)
        return 0;
    if (!fByPosition || mii->cbSize != sizeof *mii) {
        errno = ERROR_INVALID_PARAMETER;
        return 0;
    }
    if (uItem > m->count)
        uItem = m->count;
    m->items = realloc(m->items, (m->count + 1) * sizeof(Item));
    memmove(&m->items[uItem + 1], &m->items[uItem], (m->count - uItem) * sizeof(Item));
    m->count++;
    Item *it = &m->items[uItem];
    memset(it, 0, sizeof *it);
    if (mii->fMask & MIIM_ID)
        it->id = mii->wID;
    if (mii->fMask & MIIM_STATE)
        it->state = mii->fState;
    if (mii->fMask & MIIM_SUBMENU)
        it->sub = mii->hSubMenu;
    if (mii->fMask & (MIIM_TYPE | MIIM_FTYPE))
        it->type = mii->fType;
    if (has_text(mii->fMask, it->type) && mii->dwTypeData) {
        uint32_t n = wlen(mii->dwTypeData) + 1;
        it->text = malloc(n * sizeof(WCHAR));
        wcopy(it->text, mii->dwTypeData, n);
    }
    return 1;
}

int GetMenuItemCount(void *hMenu)
{
    Menu *m = find_menu(hMenu);
    return m ? (int)m->count : -1;
}

/* A NULL dwTypeData (or cch 0) asks for the text's length in cch. */
int GetMenuItemInfoW(void *hMenu, uint32_t uItem, int fByPosition, MENUITEMINFOW *mii)
{
    Menu *m = find_menu(hMenu);
    if (!m)
        return 0;
    if (!fByPosition || uItem >= m->count || mii->cbSize != sizeof *mii) {
        errno = ERROR_INVALID_PARAMETER;
        return 0;
    }
    Item *it = &m->items[uItem];
    if (mii->fMask & MIIM_ID)
        mii->wID = it->id;
    if (mii->fMask & MIIM_STATE)
        mii->fState = it->state;
    if (mii->fMask & MIIM_SUBMENU)
        mii->hSubMenu = it->sub;
    if (mii->fMask & (MIIM_TYPE | MIIM_FTYPE))
        mii->fType = it->type;
    if (has_text(mii->fMask, it->type)) {
        if (!mii->dwTypeData || !mii->cch)
            mii->cch = wlen(it->text);
        else
            mii->cch = wcopy(mii->dwTypeData, it->text, mii->cch);
    }
    return 1;
}

typedef struct { uint32_t pFiles; int32_t x, y, fNC, fWide; } DROPFILES;

/* Reads the UTF-16 list (fWide set) that follows a DROPFILES header. */
uint32_t DragQueryFileW(void *hDrop, uint32_t iFile, WCHAR *lpszFile, uint32_t cch)
{
    const WCHAR *name = (const WCHAR *)((char *)hDrop + ((DROPFILES *)hDrop)->pFiles);
    uint32_t i = 0;
    for (; *name; name += wlen(name) + 1, i++)
        if (i == iFile)
            return lpszFile ? wcopy(lpszFile, name, cch) : wlen(name);
    return iFile == 0xFFFFFFFF ? i : 0;
}

typedef struct IUnknown { struct { void *QueryInterface, *AddRef; uint32_t (*Release)(struct IUnknown *); } *vtbl; } IUnknown;
/* Mono lays out ComTypes.STGMEDIUM with pUnkForRelease first (Windows has it last), and this
   library only ever receives Mono's. */
typedef struct { IUnknown *pUnkForRelease; uint32_t tymed; void *hGlobal; } STGMEDIUM;

/* Without pUnkForRelease the medium's memory is freed (Mono's HGLOBALs come from malloc);
   with it, that object is released instead and frees the medium itself. */
void ReleaseStgMedium(STGMEDIUM *pmedium)
{
    if (pmedium->pUnkForRelease)
        pmedium->pUnkForRelease->vtbl->Release(pmedium->pUnkForRelease);
    else if (pmedium->tymed == TYMED_HGLOBAL)
        free(pmedium->hGlobal);
}
