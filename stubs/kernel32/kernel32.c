/*
 * Stand-in for the Windows API functions that the program's Declare lines name
 * (kernel32 and shell32), for running under Mono on Linux.  Built with gcc as
 * libkernel32.so and libshell32.so beside App.exe.
 *
 * Mono hands the plain strings of these Declare lines over as UTF-8 char*, both
 * ways, so they are read and written as UTF-8 and lengths are returned in
 * characters.  The INI functions take their input texts as UTF-16 (LPWStr).
 */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/statvfs.h>
#include <sys/vfs.h>
#include <unistd.h>

/* ---- INI files ---------------------------------------------------------- */

/* UTF-16 text as UTF-8, in a new buffer (NULL stays NULL) */
static char *utf8(const uint16_t *w)
{
    size_t n = 0, i, o = 0;
    char *s;
    if (!w) return NULL;
    while (w[n]) n++;
    s = malloc(n * 3 + 1);
    for (i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n) c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c < 0x80) s[o++] = c;
        else if (c < 0x800) { s[o++] = 0xC0 | c >> 6; s[o++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { s[o++] = 0xE0 | c >> 12; s[o++] = 0x80 | ((c >> 6) & 0x3F); s[o++] = 0x80 | (c & 0x3F); }
        else { s[o++] = 0xF0 | c >> 18; s[o++] = 0x80 | ((c >> 12) & 0x3F); s[o++] = 0x80 | ((c >> 6) & 0x3F); s[o++] = 0x80 | (c & 0x3F); }
    }
    s[o] = 0;
    return s;
}

static char *read_file(const char *path, long *len)
{
    FILE *f = fopen(path, "rb");
    char *buf;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    *len = ftell(f);
    fseek(f, 0, SEEK_SET);
    buf = malloc(*len + 1);
    *len = (long)fread(buf, 1, *len, f);
    buf[*len] = 0;
    fclose(f);
    return buf;
}

/* bounds of the text without spaces around it */
static void trim(const char **b, const char **e)
{
    while (*b < *e && isspace((unsigned char)**b)) (*b)++;
    while (*e > *b && isspace((unsigned char)(*e)[-1])) (*e)--;
}

static int same(const char *b, const char *e, const char *name)
{
    size_t n = strlen(name);
    return (size_t)(e - b) == n && strncasecmp(b, name, n) == 0;
}

/*
 * Finds section and key in the text.  Gives the value's bounds, the end of the
 * key's line (with its line break) and the end of the section's last line.
 * Returns 0 none, 1 section only, 2 section and key.
 */
static int ini_find(const char *txt, const char *sect, const char *key,
                    const char **vb, const char **ve, const char **lb, const char **le,
                    const char **sect_end)
{
    const char *p = txt;
    int in = 0, found = 0;
    while (*p) {
        const char *line = p, *eol = strchr(p, '\n'), *b = p, *e;
        const char *next = eol ? eol + 1 : p + strlen(p);
        e = eol ? eol : next;
        trim(&b, &e);
        if (b < e && *b == '[') {
            const char *cb = b + 1, *ce = memchr(cb, ']', e - cb);
            if (!ce) ce = e;
            trim(&cb, &ce);
            if (in) return found;
            in = same(cb, ce, sect);
            if (in) { found = 1; *sect_end = next; }
        } else if (in) {
            const char *eq = e > b ? memchr(b, '=', (size_t)(e - b)) : NULL;
            if (b < e) *sect_end = next;
            if (eq && *b != ';') {
                const char *kb = b, *ke = eq, *xb = eq + 1, *xe = e;
                trim(&kb, &ke);
                trim(&xb, &xe);
                if (key && same(kb, ke, key)) {
                    *vb = xb; *ve = xe; *lb = line; *le = next;
                    return 2;
                }
            }
        }
        p = next;
    }
    return found;
}

static int utf8_chars(const char *s, size_t n)
{
    int c = 0;
    for (size_t i = 0; i < n; i++)
        if (((unsigned char)s[i] & 0xC0) != 0x80) c++;
    return c;
}

/* copies at most size-1 bytes without cutting a character; returns characters */
static int copy_out(char *dst, int size, const char *src, size_t n)
{
    if (size <= 0) return 0;
    if (n > (size_t)size - 1) {
        n = size - 1;
        while (n > 0 && ((unsigned char)src[n] & 0xC0) == 0x80) n--;
    }
    memcpy(dst, src, n);
    dst[n] = 0;
    return utf8_chars(dst, n);
}

int GetPrivateProfileStringW(const uint16_t *wsect, const uint16_t *wkey, const uint16_t *wdef,
                             char *ret, int size, const uint16_t *wfile)
{
    char *sect = utf8(wsect), *key = utf8(wkey), *def = utf8(wdef), *file = utf8(wfile);
    long len;
    char *txt = file ? read_file(file, &len) : NULL;
    const char *vb, *ve, *lb, *le, *se;
    int n;
    if (txt && sect && ini_find(txt, sect, key, &vb, &ve, &lb, &le, &se) == 2) {
        if (ve - vb >= 2 && (*vb == '"' || *vb == '\'') && ve[-1] == *vb) { vb++; ve--; }   /* quotes go */
        n = copy_out(ret, size, vb, ve - vb);
    }
    else
        n = copy_out(ret, size, def ? def : "", def ? strlen(def) : 0);
    free(txt); free(sect); free(key); free(def); free(file);
    return n;
}

static int write_ini(const char *sect, const char *key, const char *val, const char *file)
{
    long len = 0;
    char *txt = read_file(file, &len);
    const char *vb, *ve, *lb, *le, *se = NULL;
    FILE *f;
    int r;
    if (!txt) { txt = calloc(1, 1); len = 0; }
    r = ini_find(txt, sect, key, &vb, &ve, &lb, &le, &se);
    f = fopen(file, "wb");
    if (!f) { free(txt); return 0; }
    if (r == 2) {                       /* replace (or, with no value, remove) the key's line */
        fwrite(txt, 1, lb - txt, f);
        if (val) fprintf(f, "%s=%s\r\n", key, val);
        fputs(le, f);
    } else if (r == 1) {                /* add the key at the end of its section */
        fwrite(txt, 1, se - txt, f);
        if (se > txt && se[-1] != '\n') fputs("\r\n", f);
        if (val) fprintf(f, "%s=%s\r\n", key, val);
        fputs(se, f);
    } else {                            /* new section at the end of the file */
        fputs(txt, f);
        if (len > 0 && txt[len - 1] != '\n') fputs("\r\n", f);
        if (val) fprintf(f, "[%s]\r\n%s=%s\r\n", sect, key, val);
    }
    fclose(f);
    free(txt);
    return 1;
}

int WritePrivateProfileStringW(const uint16_t *wsect, const uint16_t *wkey, const uint16_t *wval, const uint16_t *wfile)
{
    char *sect = utf8(wsect), *key = utf8(wkey), *val = utf8(wval), *file = utf8(wfile);
    int r = sect && key && file ? write_ini(sect, key, val, file) : 0;
    free(sect); free(key); free(val); free(file);
    return r;
}

/* ---- disks and volumes -------------------------------------------------- */

/* "C:\..." stands for the root; backslashes become slashes */
static void unix_path(const char *in, char *out, size_t size)
{
    size_t i;
    if (!in || !*in || (isalpha((unsigned char)in[0]) && in[1] == ':')) {
        snprintf(out, size, "/");
        return;
    }
    snprintf(out, size, "%s", in);
    for (i = 0; out[i]; i++) if (out[i] == '\\') out[i] = '/';
}

int GetVolumeInformationA(const char *root, char *name, int name_size, int *serial,
                          int *max_comp, int *flags, char *fs_name, int fs_size)
{
    char p[4096];
    struct statvfs v;
    struct statfs s;
    unix_path(root, p, sizeof p);
    if (statvfs(p, &v) != 0 || statfs(p, &s) != 0) return 0;
    if (name && name_size > 0) name[0] = 0;
    if (serial) *serial = (int)(v.f_fsid ^ (v.f_fsid >> 32));
    if (max_comp) *max_comp = (int)v.f_namemax;
    if (flags) *flags = 0;
    if (fs_name && fs_size > 0) snprintf(fs_name, fs_size, "%lx", (unsigned long)s.f_type);
    return 1;
}

int64_t GetDiskFreeSpaceExA(const char *dir, int64_t *free_caller, int64_t *total, int64_t *total_free)
{
    char p[4096];
    struct statvfs v;
    unix_path(dir, p, sizeof p);
    if (statvfs(p, &v) != 0) return 0;
    if (free_caller) *free_caller = (int64_t)v.f_bavail * v.f_frsize;
    if (total) *total = (int64_t)v.f_blocks * v.f_frsize;
    if (total_free) *total_free = (int64_t)v.f_bfree * v.f_frsize;
    return 1;
}

int64_t GetDiskFreeSpaceA(const char *root, int64_t *sect_per_clus, int64_t *bytes_per_sect,
                          int64_t *free_clus, int64_t *total_clus)
{
    char p[4096];
    struct statvfs v;
    unix_path(root, p, sizeof p);
    if (statvfs(p, &v) != 0) return 0;
    *sect_per_clus = 1;
    *bytes_per_sect = v.f_frsize;
    *free_clus = v.f_bfree;
    *total_clus = v.f_blocks;
    return 1;
}

/* 1 no root, 3 fixed, 4 remote, 5 CD-ROM, 6 RAM disk */
int64_t GetDriveTypeA(const char *root)
{
    char p[4096];
    struct statfs s;
    unix_path(root, p, sizeof p);
    if (statfs(p, &s) != 0) return 1;
    switch ((unsigned long)s.f_type) {
    case 0x6969: case 0xFF534D42: case 0x517B: case 0xFE534D42: return 4; /* nfs, cifs, smb */
    case 0x9660: return 5;                                             /* iso9660 */
    case 0x01021994: case 0x858458F6: return 6;                        /* tmpfs, ramfs */
    default: return 3;
    }
}

/* ---- shell32 ------------------------------------------------------------ */

/* The program that opens files here: xdg-open, found on PATH. */
int64_t FindExecutableA(const char *file, const char *dir, char *result)
{
    char full[4096], cand[4096];
    const char *path = getenv("PATH");
    struct stat st;
    result[0] = 0;
    if (!file) return 2;
    if (file[0] == '/' || !dir || !*dir) unix_path(file, full, sizeof full);
    else {
        char d[4096], f[2048];
        unix_path(dir, d, sizeof d);
        unix_path(file, f, sizeof f);
        snprintf(full, sizeof full, "%s%s%s", d, d[strlen(d) - 1] == '/' ? "" : "/", f);
    }
    if (stat(full, &st) != 0) return 2;            /* SE_ERR_FNF */
    while (path && *path) {
        const char *c = strchr(path, ':');
        size_t n = c ? (size_t)(c - path) : strlen(path);
        while (n > 1 && path[n - 1] == '/') n--;
        snprintf(cand, sizeof cand, "%.*s/xdg-open", (int)n, path);
        if (access(cand, X_OK) == 0) {
            strcpy(result, cand);
            return 42;
        }
        path = c ? c + 1 : NULL;
    }
    return 31;                                     /* SE_ERR_NOASSOC */
}
