/* Stand-in for the Windows DLL functions the project declares from kernel32 (INI files, file
 * search), shlwapi (PathIsDirectoryA), shell32 (SHFileOperation, SHGetFileInfo, special folders)
 * and advapi32 (registry key and value listing), doing their work on this machine under Mono.
 * win32.targets builds it and maps those DLL names here. Strings arrive as Mono marshals each
 * declaration: UTF-8 for Declare Ansi/Unicode/Auto and CharSet.Ansi/Auto, UTF-16 only in
 * GetPrivateProfileSectionW, SHFILEOPSTRUCT (CharSet.Unicode) and SHGetFileInfoW. Paths may use
 * \ as separator. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dlfcn.h>
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/sendfile.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

/* ---- text helpers ---- */
static char *slashes(char *p) { for (char *q = p; *q; q++) if (*q == '\\') *q = '/'; return p; }
static char *upath(const char *s, char *out) { snprintf(out, PATH_MAX, "%s", s); return slashes(out); }

/* One code point of UTF-8; a byte that starts no valid sequence counts as itself (Latin-1). */
static uint32_t cp(const unsigned char **p, const unsigned char *e)
{
    const unsigned char *s = *p;
    uint32_t c = *s;
    int k = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0, i;
    *p = s + 1;
    if (!k || c >= 0xF8 || s + k >= e) return c;
    for (c &= 0x3F >> k, i = 1; i <= k; i++) {
        if ((s[i] & 0xC0) != 0x80) return *s;
        c = c << 6 | (s[i] & 0x3F);
    }
    *p = s + k + 1;
    return c;
}

static char *put8(char *o, uint32_t c)
{
    int k = c < 0x80 ? 0 : c < 0x800 ? 1 : c < 0x10000 ? 2 : 3;
    *o++ = k ? (0xF0 << (3 - k) & 0xFF) | c >> 6 * k : c;
    while (k--) *o++ = 0x80 | (c >> 6 * k & 0x3F);
    return o;
}

static char *from16(const uint16_t *s, char *o) /* o holds PATH_MAX bytes */
{
    char *end = o + PATH_MAX - 5;
    for (; *s && o < end; s++) {
        uint32_t c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000) c = 0x10000 + ((c - 0xD800) << 10) + (*++s - 0xDC00);
        o = put8(o, c);
    }
    *o = 0;
    return o;
}

static void to16(uint16_t *o, int n, const char *s) /* n units, NUL included */
{
    const unsigned char *p = (const unsigned char *)s, *e = p + strlen(s);
    while (p < e && n-- > 2) {
        uint32_t c = cp(&p, e);
        if (c > 0xFFFF) { *o++ = 0xD7C0 + (c >> 10); c = 0xDC00 | (c & 0x3FF); n--; }
        *o++ = c;
    }
    *o = 0;
}

/* Copies len bytes of s into buf (n bytes) as valid UTF-8 cut at a character boundary, and
 * returns the length in UTF-16 units: that is what the VB string Mono makes of it counts. */
static int out8(char *buf, int n, const char *s, int len)
{
    const unsigned char *p = (const unsigned char *)s, *e = p + len;
    char *o = buf, u[4];
    int units = 0;
    while (p < e) {
        uint32_t c = cp(&p, e);
        int k = put8(u, c) - u;
        if (o + k >= buf + n) break;
        memcpy(o, u, k), o += k, units += c > 0xFFFF ? 2 : 1;
    }
    *o = 0;
    return units;
}

static void trimmed(const char *s, const char *e, const char **t, int *len)
{
    while (s < e && (*s == ' ' || *s == '\t')) s++;
    while (e > s && (e[-1] == ' ' || e[-1] == '\t')) e--;
    *t = s, *len = e - s;
}

static int same(const char *a, int la, const char *b) { return b && (int)strlen(b) == la && !strncasecmp(a, b, la); }

/* ---- kernel32: INI files, read and written whole on every call (no cache to flush) ---- */
typedef struct { char **l; int n; } ini_t;

static void ini_ins(ini_t *f, int at, const char *line, int len)
{
    f->l = realloc(f->l, (f->n + 1) * sizeof *f->l);
    memmove(f->l + at + 1, f->l + at, (f->n++ - at) * sizeof *f->l);
    f->l[at] = strndup(line, len);
}

static void ini_del(ini_t *f, int from, int to)
{
    for (int i = from; i < to; i++) free(f->l[i]);
    memmove(f->l + from, f->l + to, (f->n - to) * sizeof *f->l);
    f->n -= to - from;
}

static void ini_load(ini_t *f, const char *file) /* a missing file reads as empty */
{
    char p[PATH_MAX], *s = NULL;
    size_t cap = 0;
    ssize_t len;
    FILE *fp = file ? fopen(upath(file, p), "rb") : NULL;
    f->l = NULL, f->n = 0;
    while (fp && (len = getline(&s, &cap, fp)) >= 0) {
        while (len && (s[len - 1] == '\n' || s[len - 1] == '\r')) len--;
        ini_ins(f, f->n, s, len);
    }
    free(s);
    if (fp) fclose(fp);
}

static int ini_done(ini_t *f, const char *file) /* saves when file is given, then frees */
{
    char p[PATH_MAX];
    FILE *fp = file ? fopen(upath(file, p), "wb") : NULL;
    for (int i = 0; i < f->n; i++) {
        if (fp) fprintf(fp, "%s\r\n", f->l[i]);
        free(f->l[i]);
    }
    free(f->l);
    return fp ? !fclose(fp) : 0;
}

/* Index of the [sec] line (sections match case-insensitively) or -1; *end is where it stops. */
static int ini_sect(ini_t *f, const char *sec, int *end)
{
    int at = -1, len;
    const char *nm, *l, *e;
    for (int i = 0; i < f->n; i++) {
        for (l = f->l[i]; *l == ' ' || *l == '\t'; l++) ;
        if (*l++ != '[') continue;
        if (at >= 0) { *end = i; return at; }
        e = strchr(l, ']');
        trimmed(l, e ? e : l + strlen(l), &nm, &len);
        if (same(nm, len, sec)) at = i;
    }
    *end = f->n;
    return at;
}

/* Line of key k (case-insensitive) in the section, with its trimmed value; -1 if absent. */
static int ini_key(ini_t *f, int at, int end, const char *k, const char **v, int *vl)
{
    const char *nm;
    int len;
    for (int i = at + 1; i < end; i++) {
        char *l = f->l[i], *q = strchr(l, '=');
        if (!q) continue;
        trimmed(l, q, &nm, &len);
        if (same(nm, len, k)) { trimmed(q + 1, q + strlen(q), v, vl); return i; }
    }
    return -1;
}

int GetPrivateProfileStringW(const char *sec, const char *key, const char *def, char *buf, int n, const char *file)
{
    ini_t f;
    int at, end, vl, r = 0;
    const char *v;
    ini_load(&f, file);
    if (sec && key && (at = ini_sect(&f, sec, &end)) >= 0 && ini_key(&f, at, end, key, &v, &vl) >= 0) {
        if (vl > 1 && (*v == '"' || *v == '\'') && v[vl - 1] == *v) v++, vl -= 2; /* quotes are dropped */
    } else {
        v = def ? def : "";
        for (vl = strlen(v); vl && v[vl - 1] == ' '; vl--) ; /* the default loses trailing blanks */
    }
    if (buf && n > 0) r = out8(buf, n, v, vl);
    ini_done(&f, NULL);
    return r;
}

int GetPrivateProfileIntA(const char *sec, const char *key, int def, const char *file)
{
    char v[32];
    return GetPrivateProfileStringW(sec, key, "", v, sizeof v, file) ? (int)strtol(v, NULL, 10) : def;
}

/* All NULL but the file is the flush call: nothing is cached here. Deleting through NULL key or
 * value is not used by the project. */
int WritePrivateProfileStringA(const char *sec, const char *key, const char *val, const char *file)
{
    ini_t f;
    int at, end, i, vl, len;
    const char *v;
    char *line;
    if (!sec || !key || !val) return !sec;
    ini_load(&f, file);
    len = asprintf(&line, "%s=%s", key, val);
    if ((at = ini_sect(&f, sec, &end)) < 0) {
        char *h;
        int hl = asprintf(&h, "[%s]", sec);
        ini_ins(&f, f.n, h, hl), free(h);
        i = f.n;
    } else if ((i = ini_key(&f, at, end, key, &v, &vl)) >= 0)
        ini_del(&f, i, i + 1);
    else
        for (i = end; i > at + 1 && !*f.l[i - 1]; i--) ; /* after the section's last line */
    ini_ins(&f, i, line, len), free(line);
    return ini_done(&f, file);
}

static int units(uint16_t *buf, unsigned *o, unsigned n, const char *s, int len)
{
    const unsigned char *p = (const unsigned char *)s, *e = p + len;
    while (p < e) {
        uint32_t c = cp(&p, e);
        if (*o + 2 + (c > 0xFFFF) >= n) return 0;
        if (c > 0xFFFF) buf[(*o)++] = 0xD7C0 + (c >> 10), c = 0xDC00 | (c & 0x3FF);
        buf[(*o)++] = c;
    }
    return 1;
}

/* Entries "key=value\0...\0\0" in UTF-16 units, as Windows' wide function (CharSet.Unicode:
 * names and buffer are UTF-16). */
unsigned GetPrivateProfileSectionW(const uint16_t *sec16, uint16_t *buf, unsigned n, const uint16_t *file16)
{
    ini_t f;
    int at, end, len;
    unsigned o = 0;
    const char *s;
    char sec[PATH_MAX], file[PATH_MAX];
    if (!buf || n < 2) return 0;
    if (sec16) from16(sec16, sec);
    ini_load(&f, file16 ? (from16(file16, file), file) : NULL);
    at = sec16 ? ini_sect(&f, sec, &end) : -1;
    for (int i = at + 1; at >= 0 && i < end; i++) {
        char *l = f.l[i], *q = strchr(l, '='), *e = l + strlen(l);
        trimmed(l, q ? q : e, &s, &len);
        if (!len && !q) continue;
        if (!units(buf, &o, n, s, len) || (q && (trimmed(q + 1, e, &s, &len), !units(buf, &o, n, "=", 1) || !units(buf, &o, n, s, len)))) {
            buf[n - 2] = buf[n - 1] = 0;
            ini_done(&f, NULL);
            return n - 2; /* did not fit */
        }
        buf[o++] = 0;
    }
    buf[o] = 0;
    ini_done(&f, NULL);
    return o;
}

/* Replaces the section's lines with the entries of list ("k=v\0k=v\0\0"). An entry holding line
 * breaks gives one line each, and one ending in a line break ends the list: the project passes
 * its entries as lines in one string. */
unsigned WritePrivateProfileSection(const char *sec, const char *list, const char *file)
{
    ini_t f;
    int at, end;
    if (!sec) return 0;
    ini_load(&f, file);
    if ((at = ini_sect(&f, sec, &end)) < 0) {
        char *h;
        int hl = asprintf(&h, "[%s]", sec);
        ini_ins(&f, f.n, h, hl), free(h);
        at = f.n - 1;
    } else
        ini_del(&f, at + 1, end);
    end = at + 1;
    for (const char *e = list; e && *e; e += strlen(e) + 1) {
        for (const char *s = e, *t; *s; s = t + (*t != 0)) {
            t = s + strcspn(s, "\r\n");
            if (t > s) ini_ins(&f, end++, s, t - s);
            if (*t == '\r' && t[1] == '\n') t++;
        }
        if (e[strlen(e) - 1] == '\n') break;
    }
    return ini_done(&f, file);
}

/* ---- kernel32: FindFirstFileW / FindNextFileW / FindClose, * and ? masks ---- */
typedef struct { uint32_t attr, created[2], accessed[2], written[2], hi, lo, r0, r1; char name[260], alt[14]; } FINDDATA;
typedef struct { DIR *d; int state; char dir[PATH_MAX], mask[256]; } finder;
static finder *finds[1024]; /* handle = index + 1, so it fits the Integer the code keeps */

static int wild(const char *m, const char *s) /* case-insensitive, as on Windows */
{
    if (!*m) return !*s;
    if (*m == '*') return wild(m + 1, s) || (*s && wild(m, s + 1));
    return *s && (*m == '?' || tolower((unsigned char)*m) == tolower((unsigned char)*s)) && wild(m + 1, s + 1);
}

static uint32_t attributes(const char *name, const struct stat *st) /* as Mono's File.GetAttributes */
{
    uint32_t a = (S_ISDIR(st->st_mode) ? 0x10 : 0) | (*name == '.' && strcmp(name, ".") && strcmp(name, "..") ? 0x2 : 0) | (st->st_mode & S_IWUSR ? 0 : 0x1);
    return a ? a : 0x80;
}

static void filetime(uint32_t *ft, struct timespec t)
{
    uint64_t v = ((uint64_t)t.tv_sec + 11644473600ULL) * 10000000 + t.tv_nsec / 100;
    ft[0] = (uint32_t)v, ft[1] = v >> 32;
}

static int find_next(finder *h, FINDDATA *fd)
{
    const char *nm;
    struct dirent *e;
    char p[PATH_MAX];
    struct stat st;
    for (;;) {
        if (h->state < 2) nm = h->state++ ? ".." : "."; /* first, as Windows gives them */
        else if (!(e = readdir(h->d))) return 0;
        else if (!strcmp(nm = e->d_name, ".") || !strcmp(nm, "..")) continue;
        if (!wild(strcmp(h->mask, "*.*") ? h->mask : "*", nm)) continue;
        snprintf(p, sizeof p, "%s/%s", h->dir, nm);
        if (stat(p, &st) && lstat(p, &st)) continue;
        memset(fd, 0, sizeof *fd);
        fd->attr = attributes(nm, &st);
        filetime(fd->created, st.st_mtim), filetime(fd->accessed, st.st_atim), filetime(fd->written, st.st_mtim); /* no birth time */
        fd->hi = (uint64_t)st.st_size >> 32, fd->lo = (uint32_t)st.st_size;
        snprintf(fd->name, sizeof fd->name, "%s", nm);
        return 1;
    }
}

int FindFirstFileW(const char *path, FINDDATA *fd)
{
    finder *h = calloc(1, sizeof *h);
    char *s;
    upath(path ? path : "", h->dir);
    s = strrchr(h->dir, '/');
    snprintf(h->mask, sizeof h->mask, "%s", s ? s + 1 : h->dir);
    if (s) *s = 0;
    if (!s) strcpy(h->dir, ".");
    else if (!*h->dir) strcpy(h->dir, "/");
    if ((h->d = opendir(h->dir)) && find_next(h, fd))
        for (int i = 0; i < 1024; i++)
            if (__sync_bool_compare_and_swap(&finds[i], NULL, h)) return i + 1;
    if (h->d) closedir(h->d);
    free(h);
    return -1; /* INVALID_HANDLE_VALUE */
}

int FindNextFileW(int hf, FINDDATA *fd) { return hf > 0 && hf <= 1024 && finds[hf - 1] && find_next(finds[hf - 1], fd); }

int FindClose(int hf)
{
    finder *h = hf > 0 && hf <= 1024 ? finds[hf - 1] : NULL;
    if (!h) return 0;
    finds[hf - 1] = NULL;
    closedir(h->d), free(h);
    return 1;
}

/* ---- shlwapi ---- */
int PathIsDirectoryA(const char *path)
{
    char p[PATH_MAX];
    struct stat st;
    return path && !stat(upath(path, p), &st) && S_ISDIR(st.st_mode) ? 0x10 : 0;
}

/* ---- shell32: SHFileOperation (Unicode SHFILEOPSTRUCT) ---- */
typedef struct { void *hwnd; unsigned wFunc; const uint16_t *pFrom, *pTo; unsigned short fFlags; int fAnyOperationsAborted; void *hNameMappings; const uint16_t *lpszProgressTitle; } SHFILEOPSTRUCTW;
enum { FO_MOVE = 1, FO_COPY, FO_DELETE, FO_RENAME, FOF_MULTIDESTFILES = 1, FOF_RENAMEONCOLLISION = 8, FOF_ALLOWUNDO = 0x40 };

static const uint16_t *next16(const uint16_t *s) { while (*s++) ; return s; }

static void mkdirs(const char *path)
{
    char p[PATH_MAX];
    snprintf(p, sizeof p, "%s", path);
    for (char *q = p + 1; *q; q++)
        if (*q == '/') *q = 0, mkdir(p, 0777), *q = '/';
    mkdir(p, 0777);
}

/* dir/name for n = 1, else dir/stem (n).ext: the name given on a collision */
static void numbered(char *out, const char *dir, const char *name, int n)
{
    const char *ext = strrchr(name, '.');
    if (n == 1) { snprintf(out, PATH_MAX, "%s/%s", dir, name); return; }
    if (!ext || ext == name) ext = name + strlen(name);
    snprintf(out, PATH_MAX, "%s/%.*s (%d)%s", dir, (int)(ext - name), name, n, ext);
}

static int rmtree(const char *p)
{
    struct stat st;
    if (lstat(p, &st)) return errno;
    if (S_ISDIR(st.st_mode)) {
        DIR *d = opendir(p);
        struct dirent *e;
        char c[PATH_MAX];
        int r = d ? 0 : errno;
        while (!r && d && (e = readdir(d)))
            if (strcmp(e->d_name, ".") && strcmp(e->d_name, ".."))
                snprintf(c, sizeof c, "%s/%s", p, e->d_name), r = rmtree(c);
        if (d) closedir(d);
        return r ? r : rmdir(p) ? errno : 0;
    }
    return unlink(p) ? errno : 0;
}

static int copy(const char *s, const char *d) /* folders recursively, merging into an existing one */
{
    struct stat st;
    int r = 0, in, out;
    if (stat(s, &st)) return errno;
    if (S_ISDIR(st.st_mode)) {
        DIR *dp;
        struct dirent *e;
        char a[PATH_MAX], b[PATH_MAX];
        if ((mkdir(d, 0777) && errno != EEXIST) || !(dp = opendir(s))) return errno;
        while (!r && (e = readdir(dp)))
            if (strcmp(e->d_name, ".") && strcmp(e->d_name, ".."))
                snprintf(a, sizeof a, "%s/%s", s, e->d_name), snprintf(b, sizeof b, "%s/%s", d, e->d_name), r = copy(a, b);
        closedir(dp);
        return r ? r : chmod(d, st.st_mode & 07777) ? errno : 0;
    }
    if ((in = open(s, O_RDONLY)) < 0) return errno;
    if ((out = open(d, O_WRONLY | O_CREAT | O_TRUNC, st.st_mode & 07777)) < 0) r = errno;
    for (ssize_t n = 1; !r && n > 0; ) if ((n = sendfile(out, in, NULL, 1 << 30)) < 0) r = errno;
    if (out >= 0) {
        struct timespec t[2] = { st.st_atim, st.st_mtim }; /* the copy keeps the modified time */
        futimens(out, t), close(out);
    }
    close(in);
    return r;
}

static int move(const char *s, const char *d)
{
    int r;
    if (!rename(s, d)) return 0;
    r = copy(s, d); /* across file systems or onto a folder: copy, then delete */
    return r ? r : rmtree(s);
}

/* FOF_ALLOWUNDO: into the freedesktop trash ($XDG_DATA_HOME or ~/.local/share/Trash), files/
 * plus info/<name>.trashinfo, the name numbered as on a collision when taken. */
static int trash(const char *src)
{
    char base[PATH_MAX], files[PATH_MAX], info[PATH_MAX], abs[PATH_MAX], nm[PATH_MAX], when[32], *x = getenv("XDG_DATA_HOME");
    const char *name = strrchr(src, '/') ? strrchr(src, '/') + 1 : src;
    struct stat st;
    time_t now = time(NULL);
    struct tm tm;
    FILE *fp = NULL;
    int r, fd = -1;
    if (lstat(src, &st)) return errno;
    snprintf(base, sizeof base, x && *x ? "%s/Trash" : "%s/.local/share/Trash", x && *x ? x : getenv("HOME"));
    snprintf(files, sizeof files, "%s/files", base), mkdirs(files);
    snprintf(info, sizeof info, "%s/info", base), mkdirs(info);
    for (int n = 1; fd < 0; n++) {
        numbered(nm, "", name, n);
        snprintf(files, sizeof files, "%s/files%s", base, nm);
        snprintf(info, sizeof info, "%s/info%s.trashinfo", base, nm);
        if (lstat(files, &st) && (fd = open(info, O_WRONLY | O_CREAT | O_EXCL, 0600)) < 0 && errno != EEXIST) return errno;
    }
    if (*src == '/' || !getcwd(abs, sizeof abs)) *abs = 0;
    snprintf(abs + strlen(abs), sizeof abs - strlen(abs), "%s%s", *abs ? "/" : "", src);
    fp = fdopen(fd, "w");
    fputs("[Trash Info]\nPath=", fp);
    for (const unsigned char *c = (unsigned char *)abs; *c; c++)
        fprintf(fp, isalnum(*c) || strchr("/-_.~", *c) ? "%c" : "%%%02X", *c);
    strftime(when, sizeof when, "%Y-%m-%dT%H:%M:%S", localtime_r(&now, &tm));
    fprintf(fp, "\nDeletionDate=%s\n", when);
    fclose(fp);
    if ((r = move(src, files))) unlink(info);
    return r;
}

/* FO_COPY/FO_MOVE put each pFrom item into the folder pTo (made if missing), or with
 * FOF_MULTIDESTFILES at the matching pTo path; FO_RENAME takes a pTo without a folder as a name
 * beside pFrom; FO_DELETE deletes, or with FOF_ALLOWUNDO moves into the trash. An existing
 * target is overwritten (folders merged) unless FOF_RENAMEONCOLLISION, which, like a copy onto
 * itself, names the new item "name (2).ext", "name (3).ext"... Returns 0 or the first errno;
 * fAnyOperationsAborted tells that some item failed. No dialogs are shown. */
int SHFileOperation(SHFILEOPSTRUCTW *op)
{
    char from[PATH_MAX], to[PATH_MAX], dst[PATH_MAX], dir[PATH_MAX], name[NAME_MAX + 1], *sl;
    const uint16_t *f, *t = op->pTo;
    int err = 0, r;
    size_t n;
    struct stat a, b;
    op->fAnyOperationsAborted = 0;
    for (f = op->pFrom; f && *f; f = next16(f)) {
        from16(f, from), slashes(from);
        for (n = strlen(from); n > 1 && from[n - 1] == '/'; ) from[--n] = 0;
        sl = strrchr(from, '/');
        if (op->wFunc == FO_DELETE) r = op->fFlags & FOF_ALLOWUNDO ? trash(from) : rmtree(from);
        else if (!t || !*t || op->wFunc < FO_MOVE || op->wFunc > FO_RENAME) r = EINVAL;
        else {
            from16(t, to), slashes(to);
            if (op->fFlags & FOF_MULTIDESTFILES) t = next16(t);
            if (op->wFunc == FO_RENAME && !strchr(to, '/') && sl) snprintf(dst, sizeof dst, "%.*s/%s", (int)(sl - from), from, to);
            else if (op->wFunc == FO_RENAME || op->fFlags & FOF_MULTIDESTFILES) snprintf(dst, sizeof dst, "%s", to);
            else snprintf(dst, sizeof dst, "%s/%s", to, sl ? sl + 1 : from);
            snprintf(dir, sizeof dir, "%s", dst);
            if (!(sl = strrchr(dir, '/'))) strcpy(dir, "."), snprintf(name, sizeof name, "%s", dst);
            else snprintf(name, sizeof name, "%s", sl + 1), sl[sl == dir] = 0, mkdirs(dir);
            if (!lstat(dst, &b) && (op->fFlags & FOF_RENAMEONCOLLISION || (op->wFunc == FO_COPY && !stat(from, &a) && a.st_dev == b.st_dev && a.st_ino == b.st_ino)))
                for (int k = 2; numbered(dst, dir, name, k), !lstat(dst, &b); k++) ;
            n = strlen(from);
            if (op->wFunc == FO_RENAME) r = !lstat(dst, &b) ? EEXIST : rename(from, dst) ? errno : 0;
            else if (!strncmp(dst, from, n) && (dst[n] == '/' || !dst[n])) r = EINVAL; /* into itself */
            else r = op->wFunc == FO_COPY ? copy(from, dst) : move(from, dst);
        }
        if (r) op->fAnyOperationsAborted = 1, err = err ? err : r;
    }
    return err;
}

/* ---- Mono's own runtime: registry and special folders come from it, so they agree with
 * Microsoft.Win32.Registry (whose values reach disk only seconds after SetValue) and with
 * Environment.GetFolderPath. ---- */
typedef struct _MonoObject MonoObject;
extern void *mono_get_corlib(void), *mono_domain_get(void), *mono_class_from_name(void *, const char *, const char *);
extern void *mono_class_get_method_from_name(void *, const char *, int);
extern MonoObject *mono_runtime_invoke(void *, void *, void **, MonoObject **), *mono_string_new(void *, const char *);
extern MonoObject *mono_gchandle_get_target(uint32_t);
extern uint32_t mono_gchandle_new(MonoObject *, int);
extern void mono_gchandle_free(uint32_t), mono_free(void *);
extern char *mono_string_to_utf8(MonoObject *), *mono_array_addr_with_size(MonoObject *, int, uintptr_t);
extern uintptr_t mono_array_length(MonoObject *);

static MonoObject *call(const char *ns, const char *cls, const char *fn, int n, void *self, void **args)
{
    MonoObject *exc = NULL, *r;
    void *m = mono_class_get_method_from_name(mono_class_from_name(mono_get_corlib(), ns, cls), fn, n);
    r = m ? mono_runtime_invoke(m, self, args, &exc) : NULL;
    return exc ? NULL : r;
}

/* this machine's folder for a CSIDL (the numbers of Environment.SpecialFolder); 0 if none */
static int special(int csidl, int create, char *out)
{
    if (csidl == 0x0C) csidl = 5; /* CSIDL_MYDOCUMENTS is the documents folder, as Personal */
    void *a[] = { &csidl };
    MonoObject *s = call("System", "Environment", "GetFolderPath", 1, NULL, a);
    char *p = s ? mono_string_to_utf8(s) : NULL;
    struct stat st;
    int ok = p && *p;
    if (ok) snprintf(out, PATH_MAX, "%s", p);
    if (ok && create) mkdirs(out);
    mono_free(p);
    return ok && !stat(out, &st) && S_ISDIR(st.st_mode);
}

int SHGetSpecialFolderPathA(void *hwnd, char *buf, int csidl, int create)
{
    char p[PATH_MAX];
    return buf && special(csidl, create, p) && snprintf(buf, 260, "%s", p) >= 0;
}

/* The PIDL is a malloc'd copy of the folder's path (Marshal.FreeCoTaskMem frees it). */
int SHGetSpecialFolderLocation(void *hwnd, int csidl, char **pidl)
{
    char p[PATH_MAX];
    if (!pidl) return 0x80070057; /* E_INVALIDARG */
    *pidl = special(csidl, 0, p) ? strdup(p) : NULL;
    return *pidl ? 0 : 0x80004005; /* E_FAIL: no folder here (My Computer, Network, ...) */
}

int SHGetPathFromIDList(const char *pidl, char *buf) { return pidl && buf && snprintf(buf, 260, "%s", pidl) >= 0; }

/* SHGetFileInfo: display name, a type name ("File folder", "TXT File", "File"), icon index 0 and
 * a blank icon when SHGFI_ICON asks for one. A PIDL is a path here, so both overloads read the same. Returns 0 for a missing path
 * unless SHGFI_USEFILEATTRIBUTES (0x10) says to go by the name and dwFileAttributes. */
typedef struct { void *hIcon; int iIcon; uint32_t dwAttributes; char szDisplayName[260], szTypeName[80]; } SHFILEINFOA;
typedef struct { void *hIcon; int iIcon; uint32_t dwAttributes; uint16_t szDisplayName[260], szTypeName[80]; } SHFILEINFOW;

static int info(const char *path, uint32_t attr, uint32_t flags, char *disp, char *type)
{
    char p[PATH_MAX], *b, *e;
    struct stat st;
    int dir;
    if (!path) return 0;
    upath(path, p);
    for (size_t l = strlen(p); l > 1 && p[l - 1] == '/'; ) p[--l] = 0;
    if (flags & 0x10) dir = attr & 0x10;
    else if (stat(p, &st)) return 0;
    else dir = S_ISDIR(st.st_mode);
    b = strrchr(p, '/') && strrchr(p, '/')[1] ? strrchr(p, '/') + 1 : p;
    snprintf(disp, 260, "%s", b);
    e = strrchr(b, '.');
    if (dir) strcpy(type, "File folder");
    else if (e && e[1]) {
        snprintf(type, 80, "%s File", e + 1);
        for (char *c = type; *c && *c != ' '; c++) *c = toupper((unsigned char)*c);
    } else strcpy(type, "File");
    return 1;
}

/* SHGFI_ICON (0x100): a blank icon, 16 or (large) 32 pixels. Under Mono an HICON is a libgdiplus
 * image, so this is a transparent libgdiplus bitmap. */
static void *blank_icon(uint32_t flags)
{
    static int (*startup)(uintptr_t *, const void *, void *), (*create)(int, int, int, int, void *, void **);
    struct { uint32_t version; void *callback; int nothread, nocodecs; } in = { 1, NULL, 0, 0 };
    uintptr_t token;
    void *h, *img = NULL;
    if (!create && (h = dlopen("libgdiplus.so.0", RTLD_LAZY)) && (startup = dlsym(h, "GdiplusStartup")) && !startup(&token, &in, NULL))
        create = dlsym(h, "GdipCreateBitmapFromScan0");
    if (!(flags & 0x100) || !create) return NULL;
    create(flags & 1 ? 16 : 32, flags & 1 ? 16 : 32, 0, 0x26200A /* 32bpp ARGB */, NULL, &img);
    return img;
}

void *SHGetFileInfo(const char *path, uint32_t attr, SHFILEINFOA *fi, uint32_t cb, uint32_t flags)
{
    char d[260], t[80];
    if (!fi || !info(path, attr, flags, d, t)) return NULL;
    fi->hIcon = blank_icon(flags), fi->iIcon = 0;
    if (flags & 0x200) strcpy(fi->szDisplayName, d);
    if (flags & 0x400) strcpy(fi->szTypeName, t);
    return (void *)1;
}

void *SHGetFileInfoW(const void *path, uint32_t attr, SHFILEINFOW *fi, uint32_t cb, uint32_t flags)
{
    char p[PATH_MAX], d[260], t[80];
    if (path && !(flags & 0x8)) from16(path, p); /* a path comes as UTF-16, a PIDL is ours */
    if (!fi || !info(path && !(flags & 0x8) ? p : path, attr, flags, d, t)) return NULL;
    fi->hIcon = NULL, fi->iIcon = 0;
    if (flags & 0x200) to16(fi->szDisplayName, 260, d);
    if (flags & 0x400) to16(fi->szTypeName, 80, t);
    return (void *)1;
}

/* ---- advapi32: a key handle is a GC handle of Mono's RegistryKey; the predefined roots
 * (HKEY_CLASSES_ROOT = &H80000000 ...) equal the RegistryHive numbers. ---- */
static MonoObject *regkey(int h)
{
    int view = 0;
    void *a[] = { &h, &view };
    if ((unsigned)h < 0x80000000u) return h ? mono_gchandle_get_target(h) : NULL;
    return call("Microsoft.Win32", "RegistryKey", "OpenBaseKey", 2, NULL, a);
}

static MonoObject *names(int h, const char *fn) { MonoObject *k = regkey(h); return k ? call("Microsoft.Win32", "RegistryKey", fn, 0, k, NULL) : NULL; }
static char *item(MonoObject *a, uintptr_t i) { return mono_string_to_utf8(*(MonoObject **)mono_array_addr_with_size(a, sizeof(void *), i)); }

int RegOpenKeyExA(int h, const char *sub, int opts, int sam, int *res)
{
    MonoObject *k = regkey(h), *r;
    void *a[] = { mono_string_new(mono_domain_get(), sub ? sub : "") };
    if (!k) return 6; /* ERROR_INVALID_HANDLE */
    if (!res || !(r = call("Microsoft.Win32", "RegistryKey", "OpenSubKey", 1, k, a))) return 2; /* ERROR_FILE_NOT_FOUND */
    *res = mono_gchandle_new(r, 0);
    return 0;
}

int RegCloseKey(int h)
{
    MonoObject *k = (unsigned)h < 0x80000000u && h ? mono_gchandle_get_target(h) : NULL;
    if ((unsigned)h >= 0x80000000u) return 0;
    if (!k) return 6;
    call("Microsoft.Win32", "RegistryKey", "Close", 0, k, NULL);
    mono_gchandle_free(h);
    return 0;
}

/* name i of a list into buf of cb bytes; *cch gets its length in characters */
static int enum_name(int h, const char *fn, int i, char *buf, int cb, int *cch)
{
    MonoObject *a = names(h, fn);
    char *s;
    int r;
    if (!a) return 6;
    if (i < 0 || (uintptr_t)i >= mono_array_length(a)) return 259; /* ERROR_NO_MORE_ITEMS */
    s = item(a, i);
    r = buf && (int)strlen(s) < cb ? 0 : 234; /* ERROR_MORE_DATA */
    if (!r && cch) *cch = out8(buf, cb, s, strlen(s));
    else if (!r) strcpy(buf, s);
    mono_free(s);
    return r;
}

int RegEnumKeyA(int h, int i, char *name, int cb) { return enum_name(h, "GetSubKeyNames", i, name, cb, NULL); }

int RegEnumValueA(int h, int i, char *name, int *cch, void *reserved, void *type, void *data, void *cbdata)
{
    return cch ? enum_name(h, "GetValueNames", i, name, *cch, cch) : 87; /* ERROR_INVALID_PARAMETER */
}

/* Counts and longest names (in bytes, as the name buffers Mono hands over are UTF-8); the class
 * is empty. The longest value data and the last write time (an 8-byte FILETIME) are not filled. */
int RegQueryInfoKeyA(int h, char *cls, int *ccls, void *reserved, int *nsub, int *maxsub, int *maxcls, int *nval, int *maxval, int *maxdata, int *sd, void *ft)
{
    MonoObject *l[] = { names(h, "GetSubKeyNames"), names(h, "GetValueNames") };
    int *count[] = { nsub, nval }, *longest[] = { maxsub, maxval };
    if (!l[0] || !l[1]) return 6;
    for (int j = 0; j < 2; j++) {
        uintptr_t n = mono_array_length(l[j]);
        if (count[j]) *count[j] = n;
        if (longest[j]) *longest[j] = 0;
        for (uintptr_t i = 0; longest[j] && i < n; i++) {
            char *s = item(l[j], i);
            if ((int)strlen(s) > *longest[j]) *longest[j] = strlen(s);
            mono_free(s);
        }
    }
    if (cls && ccls && *ccls > 0) *cls = 0;
    if (ccls) *ccls = 0;
    if (maxcls) *maxcls = 0;
    if (sd) *sd = 0;
    return 0;
}
