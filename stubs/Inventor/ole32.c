/* Stand-in for the COM running-object table (ole32 / oleaut32) so that a host program
   and its add-ins in one process find each other by ProgId. Built as libole32.so and
   liboleaut32.so beside the program. */
#include <stdint.h>
#include <string.h>

typedef struct { uint32_t a; uint16_t b, c; uint8_t d[8]; } GUID;
typedef struct IUnknown IUnknown;
typedef struct {
    int32_t (*QueryInterface)(IUnknown *, const GUID *, void **);
    uint32_t (*AddRef)(IUnknown *);
    uint32_t (*Release)(IUnknown *);
} IUnknownVtbl;
struct IUnknown { IUnknownVtbl *vtbl; };

#define MK_E_UNAVAILABLE ((int32_t)0x800401E3)
#define MAX_OBJECTS 64

static struct { GUID clsid; IUnknown *obj; } table[MAX_OBJECTS];

/* The CLSID is derived from the ProgId text (UTF-16), so one ProgId always gives one GUID. */
int32_t CLSIDFromProgIDEx(const uint16_t *progId, GUID *clsid)
{
    uint64_t h1 = 1469598103934665603ULL, h2 = 1099511628211ULL;
    for (; progId && *progId; progId++) {
        h1 = (h1 ^ *progId) * 1099511628211ULL;
        h2 = (h2 ^ *progId) * 6364136223846793005ULL + 1;
    }
    memcpy(clsid, &h1, 8);
    memcpy((uint8_t *)clsid + 8, &h2, 8);
    return 0;
}

int32_t RegisterActiveObject(IUnknown *obj, const GUID *clsid, uint32_t flags, uint32_t *token)
{
    for (int i = 0; i < MAX_OBJECTS; i++) {
        if (!table[i].obj || memcmp(&table[i].clsid, clsid, sizeof(GUID)) == 0) {
            if (table[i].obj) table[i].obj->vtbl->Release(table[i].obj);
            obj->vtbl->AddRef(obj);
            table[i].clsid = *clsid;
            table[i].obj = obj;
            if (token) *token = (uint32_t)(i + 1);
            return 0;
        }
    }
    return MK_E_UNAVAILABLE;
}

int32_t RevokeActiveObject(uint32_t token, void *reserved)
{
    if (token < 1 || token > MAX_OBJECTS || !table[token - 1].obj) return MK_E_UNAVAILABLE;
    table[token - 1].obj->vtbl->Release(table[token - 1].obj);
    table[token - 1].obj = 0;
    return 0;
}

int32_t GetActiveObject(const GUID *clsid, void *reserved, IUnknown **obj)
{
    for (int i = 0; i < MAX_OBJECTS; i++) {
        if (table[i].obj && memcmp(&table[i].clsid, clsid, sizeof(GUID)) == 0) {
            table[i].obj->vtbl->AddRef(table[i].obj);
            *obj = table[i].obj;
            return 0;
        }
    }
    *obj = 0;
    return MK_E_UNAVAILABLE;
}
