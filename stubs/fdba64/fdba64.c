/* Stand-in for fdba64.dll, the native key-value store that vbfdb (002_talviTia) calls.
 * It hands the storing on to GDBM: the file is a plain GDBM file, and opt and the password
 * change nothing. A handle is a pointer to the file's slot (0 means failure).
 * A '\' in a file name is read as '/', as MONO_IOMAP=all does on the managed side. */
#include <gdbm.h>
#include <stdlib.h>
#include <string.h>

#define MAX_FILES 64

typedef struct { char *dptr; int dsize; } vbdatum;

typedef struct {
    GDBM_FILE db;
    datum cursor;   /* firstkey/nextkey position, valid until the next call */
    datum value;    /* last fetched value, valid until the next fetch */
} slot;

static slot slots[MAX_FILES + 1];

static slot *get(long h)
{
    slot *s = (slot *)h;
    return (s > slots && s <= &slots[MAX_FILES] && s->db) ? s : NULL;
}

static vbdatum out(datum d)
{
    vbdatum r = { d.dptr, d.dptr ? d.dsize : 0 };
    return r;
}

static datum key_of(const char *k, int klen)
{
    datum d = { (char *)k, klen };
    return d;
}

long vbfdb_open(const char *file, int flags, int mode, int opt, void *fatal_func, int *error_no,
                const char *pwd)
{
    /* 666 is written in decimal but meant as rw-rw-rw- */
    int perm = (mode / 100 % 10) << 6 | (mode / 10 % 10) << 3 | mode % 10;
    char *path = strdup(file);
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';
    long h = 1;
    while (h <= MAX_FILES && slots[h].db) h++;
    GDBM_FILE db = h <= MAX_FILES ? gdbm_open(path, 0, flags, perm, NULL) : NULL;
    free(path);
    if (!db) {
        *error_no = h <= MAX_FILES ? gdbm_errno : -1;
        return 0;
    }
    slots[h].db = db;
    return (long)&slots[h];
}

int vbfdb_close(long h)
{
    slot *s = get(h);
    if (!s) return 0;
    gdbm_close(s->db);
    free(s->cursor.dptr);
    free(s->value.dptr);
    memset(s, 0, sizeof *s);
    return 1;
}

vbdatum vbfdb_fetch(long h, const char *k, int klen)
{
    slot *s = get(h);
    datum none = { NULL, 0 };
    if (!s) return out(none);
    free(s->value.dptr);
    s->value = gdbm_fetch(s->db, key_of(k, klen));
    return out(s->value);
}

int vbfdb_store(long h, const char *k, int klen, const char *v, int vlen)
{
    slot *s = get(h);
    datum value = { (char *)v, vlen };
    return s && gdbm_store(s->db, key_of(k, klen), value, GDBM_REPLACE) == 0;
}

int vbfdb_delete(long h, const char *k, int klen)
{
    slot *s = get(h);
    return s && gdbm_delete(s->db, key_of(k, klen)) == 0;
}

int vbfdb_exists(long h, const char *k, int klen)
{
    slot *s = get(h);
    return s && gdbm_exists(s->db, key_of(k, klen));
}

vbdatum vbfdb_firstkey(long h)
{
    slot *s = get(h);
    datum none = { NULL, 0 };
    if (!s) return out(none);
    free(s->cursor.dptr);
    s->cursor = gdbm_firstkey(s->db);
    return out(s->cursor);
}

vbdatum vbfdb_nextkey(long h)
{
    slot *s = get(h);
    datum none = { NULL, 0 };
    if (!s || !s->cursor.dptr) return out(none);
    datum next = gdbm_nextkey(s->db, s->cursor);
    free(s->cursor.dptr);
    s->cursor = next;
    return out(s->cursor);
}

int vbfdb_bufcopy(char *buf, const vbdatum *src)
{
    if (!src->dptr) return 0;
    memcpy(buf, src->dptr, src->dsize);
    return src->dsize;
}
