/*
 * UnLHA32.DLL (LHA 書庫の DLL) の代替 (stand-in)。024_CALNONOR (NDLC020) と 016_NAA99 が呼ぶエントリポイントだけ。
 *   Unlha(hwnd, コマンド行, 出力バッファ, サイズ)  コマンド e (展開) と u (格納)
 *   UnlhaCheckArchive, UnlhaOpenArchive / UnlhaFindFirst / UnlhaFindNext / UnlhaCloseArchive (INDIVIDUALINFO)
 *   UnlhaSetBackGroundMode, UnlhaSetCursorMode (画面の無いここでは値を覚えるだけ)
 * 書庫の読み出しと展開は Debian の liblhasa、格納は Debian の jlha-utils (jlha コマンド) が行う。
 * jlha は失敗しても 0 で終わるので、格納の後で書庫を liblhasa で読み、渡したファイルがすべて入ったかを確かめる。
 * 書庫の中のファイル名は Shift_JIS (jlha には -Dlha.encoding=MS932)、Mono とディスクのファイル名は UTF-8。
 * 効くスイッチ: -x1 パスを格納/展開、-x0 ファイル名だけ、-d1 パスごと展開、-r2 フォルダをたどる、
 *   -c1 展開先の同名ファイルを上書き (無ければ同名ファイルで 0x8010)。そのほかのスイッチ (-+ -a1 -n1 -jse2 等) は読み飛ばす。
 * ファイル名の '\' は '/' にする (MONO_IOMAP はネイティブコードに届かない)。
 * ビルド: layout/Layout.csproj が out/libunlha32.so にする ("unlha32" はそのまま、"UnLHA32.DLL" は NDLC020.dll.config の dllmap)。
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <fnmatch.h>
#include <iconv.h>
#include <lhasa.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

#define ERROR_NOT_EXIST 0x800F
#define ERROR_ALREADY_EXIST 0x8010
#define ERROR_MAKEDIRECTORY 0x8012
#define ERROR_CANNOT_WRITE 0x8013
#define ERROR_FILE_CRC 0x800C
#define ERROR_FILE_STYLE 0x801B
#define ERROR_COMMAND_NAME 0x801C
#define ERROR_NOT_FIND_ARC_FILE 0x8029
#define MAX_ARGS 256
#define MAX_HANDLES 16

/* NDLC020.cs の INDIVIDUALINFO と同じ並び */
typedef struct {
    unsigned int dwOriginalSize, dwCompressedSize, dwCRC, uFlag, uOSType;
    unsigned short wRatio, wDate, wTime;
    char szFileName[513];
    char dummy1[3];
    char szAttribute[8];
    char szMode[8];
} INDIVIDUALINFO;

typedef struct {
    FILE *fp;
    LHAInputStream *stream;
    LHAReader *reader;
    char path[4096];
    char wild[512];
} arc_t;

static arc_t *g_arcs[MAX_HANDLES];
static int g_background, g_cursor;

/* 出力バッファ (呼出し側のメッセージ) */
typedef struct { char *buf; size_t size, len; } out_t;

static void out_printf(out_t *o, const char *fmt, ...)
{
    va_list ap;
    int n;
    if (!o->buf || o->size == 0 || o->len + 1 >= o->size) return;
    va_start(ap, fmt);
    n = vsnprintf(o->buf + o->len, o->size - o->len, fmt, ap);
    va_end(ap);
    if (n > 0) o->len = o->len + n < o->size ? o->len + n : o->size - 1;
}

static void unix_path(char *p)
{
    for (; *p; p++)
        if (*p == '\\') *p = '/';
}

/* Shift_JIS の名前を UTF-8 に (変換できなければそのまま) */
static void sjis_to_utf8(const char *src, char *dst, size_t n)
{
    iconv_t cd = iconv_open("UTF-8", "CP932");
    char *in = (char *)src, *out = dst;
    size_t il = strlen(src), ol = n - 1;
    if (cd == (iconv_t)-1 || iconv(cd, &in, &il, &out, &ol) == (size_t)-1) {
        snprintf(dst, n, "%s", src);
    } else {
        *out = '\0';
    }
    if (cd != (iconv_t)-1) iconv_close(cd);
}

/* 書庫の中の名前 (パス込み、'/' 区切り、UTF-8) */
static void entry_name(LHAFileHeader *h, char *dst, size_t n)
{
    char raw[1024];
    snprintf(raw, sizeof(raw), "%s%s", h->path ? h->path : "", h->filename ? h->filename : "");
    sjis_to_utf8(raw, dst, n);
}

/* コマンド行を区切る: 空白で区切り、'"' は区切りの中で開け閉めするだけ */
static int split_args(const char *cmd, char **argv)
{
    int argc = 0;
    const char *p = cmd;
    while (*p && argc < MAX_ARGS) {
        char *a, *q;
        int quoted = 0;
        while (*p == ' ' || *p == '\t') p++;
        if (!*p) break;
        a = q = malloc(strlen(p) + 1);
        while (*p && (quoted || (*p != ' ' && *p != '\t'))) {
            if (*p == '"') quoted = !quoted;
            else *q++ = *p;
            p++;
        }
        *q = '\0';
        argv[argc++] = a;
    }
    return argc;
}

static int is_dir(const char *p)
{
    struct stat st;
    return stat(p, &st) == 0 && S_ISDIR(st.st_mode);
}

static int is_file(const char *p)
{
    struct stat st;
    return stat(p, &st) == 0 && S_ISREG(st.st_mode);
}

/* "*.*" はドットの無い名前にも当たる (Windows のワイルドカード) */
static int wild_match(const char *pat, const char *name)
{
    if (strcmp(pat, "*.*") == 0 || strcmp(pat, "*") == 0) return 1;
    return fnmatch(pat, name, FNM_CASEFOLD) == 0;
}

static int matches(char **specs, int nspec, const char *name)
{
    const char *base = strrchr(name, '/');
    int i;
    if (nspec == 0) return 1;
    for (i = 0; i < nspec; i++)
        if (wild_match(specs[i], name) || wild_match(specs[i], base ? base + 1 : name)) return 1;
    return 0;
}

static int make_dirs(const char *path)
{
    char tmp[4096], *p;
    snprintf(tmp, sizeof(tmp), "%s", path);
    for (p = tmp + 1; *p; p++) {
        if (*p != '/') continue;
        *p = '\0';
        if (mkdir(tmp, 0777) != 0 && errno != EEXIST) return 0;
        *p = '/';
    }
    return mkdir(tmp, 0777) == 0 || errno == EEXIST;
}

static LHAReader *open_reader(const char *path, FILE **fp, LHAInputStream **stream)
{
    LHAReader *r;
    *fp = fopen(path, "rb");
    if (!*fp) return NULL;
    *stream = lha_input_stream_from_FILE(*fp);
    r = *stream ? lha_reader_new(*stream) : NULL;
    if (r) {
        lha_reader_set_dir_policy(r, LHA_READER_DIR_PLAIN);
        return r;
    }
    if (*stream) lha_input_stream_free(*stream);
    fclose(*fp);
    return NULL;
}

static void close_reader(LHAReader *r, FILE *fp, LHAInputStream *stream)
{
    lha_reader_free(r);
    lha_input_stream_free(stream);
    fclose(fp);
}

/* e: 書庫 [展開先\] [@応答ファイル] [ファイル...] */
static int cmd_extract(const char *arc, const char *dir, char **specs, int nspec, int keep_path, int overwrite, out_t *o)
{
    FILE *fp;
    LHAInputStream *stream;
    LHAReader *r;
    LHAFileHeader *h;
    int rc = 0, found = 0;
    if (!is_file(arc)) return ERROR_NOT_FIND_ARC_FILE;
    r = open_reader(arc, &fp, &stream);
    if (!r) return ERROR_FILE_STYLE;
    while (rc == 0 && (h = lha_reader_next_file(r)) != NULL) {
        char name[2048], dst[4096], *slash;
        found = 1;
        if (strcmp(h->compress_method, LHA_COMPRESS_TYPE_DIR) == 0) continue;
        entry_name(h, name, sizeof(name));
        if (!matches(specs, nspec, name)) continue;
        slash = strrchr(name, '/');
        snprintf(dst, sizeof(dst), "%s/%s", dir, keep_path || !slash ? name : slash + 1);
        if ((slash = strrchr(dst, '/')) != NULL) {
            *slash = '\0';
            if (!make_dirs(dst)) rc = ERROR_MAKEDIRECTORY;
            *slash = '/';
        }
        if (rc) break;
        if (!overwrite && access(dst, F_OK) == 0) {
            out_printf(o, "%s\n", dst);
            rc = ERROR_ALREADY_EXIST;
        } else if (!lha_reader_extract(r, dst, NULL, NULL)) {
            rc = access(dst, F_OK) == 0 ? ERROR_FILE_CRC : ERROR_CANNOT_WRITE;
        } else {
            out_printf(o, "%s\n", name);
        }
    }
    close_reader(r, fp, stream);
    if (rc == 0 && !found) rc = ERROR_FILE_STYLE;
    return rc;
}

typedef struct { char **dir, **name; int n, cap; } files_t;

static void files_add(files_t *f, const char *dir, const char *name)
{
    if (f->n == f->cap) {
        f->cap = f->cap ? f->cap * 2 : 16;
        f->dir = realloc(f->dir, f->cap * sizeof(char *));
        f->name = realloc(f->name, f->cap * sizeof(char *));
    }
    f->dir[f->n] = strdup(dir);
    f->name[f->n] = strdup(name);
    f->n++;
}

/* base/rel (ファイルかフォルダ) を加える。-x0 はファイルのフォルダから名前だけ、-x1 は base からのパスで格納する */
static void add_path(files_t *f, const char *base, const char *rel, int keep_path, int recurse)
{
    char full[4096];
    snprintf(full, sizeof(full), "%s/%s", base, rel);
    if (is_file(full)) {
        const char *slash = strrchr(rel, '/');
        if (keep_path || !slash) {
            files_add(f, base, rel);
        } else {
            char dir[4096];
            snprintf(dir, sizeof(dir), "%s/%.*s", base, (int)(slash - rel), rel);
            files_add(f, dir, slash + 1);
        }
    } else if (recurse && is_dir(full)) {
        DIR *d = opendir(full);
        struct dirent *e;
        while (d && (e = readdir(d)) != NULL) {
            char sub[4096];
            if (strcmp(e->d_name, ".") == 0 || strcmp(e->d_name, "..") == 0) continue;
            snprintf(sub, sizeof(sub), "%s/%s", rel, e->d_name);
            add_path(f, base, sub, keep_path, recurse);
        }
        if (d) closedir(d);
    }
}

/* base からの spec (ワイルドカード可) に当たるものを加える */
static void add_spec(files_t *f, const char *base, const char *spec, int keep_path, int recurse)
{
    const char *slash = strrchr(spec, '/');
    const char *pat = slash ? slash + 1 : spec;
    char dir[4096], prefix[2048];
    DIR *d;
    struct dirent *e;
    if (!strpbrk(pat, "*?")) {
        add_path(f, base, spec, keep_path, recurse);
        return;
    }
    snprintf(prefix, sizeof(prefix), "%.*s", slash ? (int)(slash - spec + 1) : 0, spec);
    snprintf(dir, sizeof(dir), "%s/%s", base, prefix);
    d = opendir(dir);
    while (d && (e = readdir(d)) != NULL) {
        char rel[4096];
        if (strcmp(e->d_name, ".") == 0 || strcmp(e->d_name, "..") == 0 || !wild_match(pat, e->d_name)) continue;
        snprintf(rel, sizeof(rel), "%s%s", prefix, e->d_name);
        snprintf(dir, sizeof(dir), "%s/%s", base, rel);
        if (is_file(dir) || recurse) add_path(f, base, rel, keep_path, recurse);
    }
    if (d) closedir(d);
}

/* jlha を dir で走らせる。その出力は呼出し側の出力バッファへ */
static int run_jlha(const char *cmd, const char *arc, const char *dir, char **names, int n, out_t *o)
{
    int pfd[2], status, i;
    pid_t pid;
    char **argv = calloc(n + 4, sizeof(char *)), buf[512];
    ssize_t r;
    argv[0] = "jlha";
    argv[1] = (char *)cmd;
    argv[2] = (char *)arc;
    for (i = 0; i < n; i++) argv[3 + i] = names[i];
    if (pipe(pfd) != 0) { free(argv); return 0; }
    pid = fork();
    if (pid == 0) {
        dup2(pfd[1], 1);
        dup2(pfd[1], 2);
        close(pfd[0]);
        close(pfd[1]);
        if (chdir(dir) != 0) _exit(127);
        setenv("LANG", "C.UTF-8", 1);
        setenv("JAVA_TOOL_OPTIONS", "-Dlha.encoding=MS932", 1);
        execvp("jlha", argv);
        _exit(127);
    }
    close(pfd[1]);
    while ((r = read(pfd[0], buf, sizeof(buf) - 1)) > 0) {
        buf[r] = '\0';
        if (strncmp(buf, "Picked up JAVA_TOOL_OPTIONS", 27) != 0) out_printf(o, "%s", buf);
    }
    close(pfd[0]);
    free(argv);
    return pid > 0 && waitpid(pid, &status, 0) == pid && WIFEXITED(status) && WEXITSTATUS(status) == 0;
}

/* 格納した名前が書庫にすべてあるか */
static int archive_has_all(const char *arc, files_t *f)
{
    FILE *fp;
    LHAInputStream *stream;
    LHAReader *r = open_reader(arc, &fp, &stream);
    LHAFileHeader *h;
    char *seen;
    int i, ok = 1;
    if (!r) return 0;
    seen = calloc(f->n, 1);
    while ((h = lha_reader_next_file(r)) != NULL) {
        char name[2048];
        entry_name(h, name, sizeof(name));
        for (i = 0; i < f->n; i++)
            if (strcmp(name, f->name[i]) == 0) seen[i] = 1;
    }
    close_reader(r, fp, stream);
    for (i = 0; i < f->n; i++) ok = ok && seen[i];
    free(seen);
    return ok;
}

/* u: 書庫 [基準フォルダ\] [ファイル...] (書庫名に拡張子が無ければ .lzh) */
static int cmd_pack(const char *cmd, const char *arc_in, const char *base, char **specs, int nspec, int keep_path, int recurse, out_t *o)
{
    char arc[4096], cwd[4096], bak[4096];
    const char *slash = strrchr(arc_in, '/');
    files_t f = {0};
    int i, start, rc = 0, had_bak;
    if (arc_in[0] == '/' || !getcwd(cwd, sizeof(cwd))) snprintf(arc, sizeof(arc), "%s", arc_in);
    else snprintf(arc, sizeof(arc), "%s/%s", cwd, arc_in);
    if (!strchr(slash ? slash : arc_in, '.')) strncat(arc, ".lzh", sizeof(arc) - strlen(arc) - 1);
    /* jlha は既存の書庫を更新するとき拡張子を .bak にした控えを残す。UnLHA32.DLL は残さない */
    snprintf(bak, sizeof(bak), "%s", arc);
    strcpy(strrchr(bak, '.'), ".bak");
    had_bak = access(bak, F_OK) == 0;
    for (i = 0; i < nspec; i++) {
        int before = f.n;
        add_spec(&f, base, specs[i], keep_path, recurse);
        if (f.n == before) {
            out_printf(o, "%s/%s\n", base, specs[i]);
            rc = ERROR_NOT_EXIST;
        }
    }
    if (rc == 0 && f.n == 0) rc = ERROR_NOT_EXIST;
    /* 同じフォルダから格納するものをまとめて jlha に渡す */
    for (start = 0; rc == 0 && start < f.n;) {
        int end = start;
        while (end < f.n && strcmp(f.dir[end], f.dir[start]) == 0) end++;
        run_jlha(cmd, arc, f.dir[start], f.name + start, end - start, o);
        start = end;
    }
    if (!had_bak) unlink(bak);
    if (rc == 0 && !archive_has_all(arc, &f)) rc = ERROR_CANNOT_WRITE;
    for (i = 0; i < f.n; i++) { free(f.dir[i]); free(f.name[i]); }
    free(f.dir);
    free(f.name);
    return rc;
}

/* @応答ファイル: 1 行に 1 つのファイル指定 (空行は読み飛ばす) */
static int read_response(const char *file, char **specs, int nspec)
{
    char line[2048], path[4096];
    FILE *fp;
    snprintf(path, sizeof(path), "%s", file);
    unix_path(path);
    fp = fopen(path, "r");
    while (fp && nspec < MAX_ARGS && fgets(line, sizeof(line), fp)) {
        line[strcspn(line, "\r\n")] = '\0';
        if (line[0]) { unix_path(line); specs[nspec++] = strdup(line); }
    }
    if (fp) fclose(fp);
    return nspec;
}

int Unlha(int hwnd, const char *szCmdLine, char *szOutput, int dwSize)
{
    char *argv[MAX_ARGS], *specs[MAX_ARGS], *arc = NULL, *dir = NULL;
    int argc, i, nspec = 0, rc, keep_path = 0, recurse = 0, overwrite = 0, nresp = 0;
    out_t o = {szOutput, dwSize > 0 ? (size_t)dwSize : 0, 0};
    (void)hwnd;
    if (o.buf && o.size) o.buf[0] = '\0';
    argc = split_args(szCmdLine ? szCmdLine : "", argv);
    for (i = 1; i < argc; i++) {
        char *a = argv[i];
        size_t len = strlen(a);
        if (a[0] == '-') {
            if (strcmp(a, "-x1") == 0 || strcmp(a, "-d1") == 0) keep_path = 1;
            else if (strcmp(a, "-x0") == 0) keep_path = 0;
            else if (strncmp(a, "-r", 2) == 0 && a[2] != '0') recurse = 1;
            else if (strcmp(a, "-c1") == 0) overwrite = 1;
            continue;
        }
        unix_path(a);
        if (a[0] == '@') { nspec = read_response(a + 1, specs, nspec); nresp = nspec; continue; }
        if (!arc) arc = a;
        else if (!dir && nspec == nresp && len > 0 && a[len - 1] == '/') { a[len - 1] = '\0'; dir = len > 1 ? a : "/"; }
        else if (nspec < MAX_ARGS) specs[nspec++] = strdup(a);
    }
    if (argc == 0 || !arc) rc = ERROR_COMMAND_NAME;
    else if (strcmp(argv[0], "e") == 0) rc = cmd_extract(arc, dir ? dir : ".", specs, nspec, keep_path, overwrite, &o);
    else if (strcmp(argv[0], "u") == 0) rc = cmd_pack("u", arc, dir ? dir : ".", specs, nspec, keep_path, recurse, &o);
    else rc = ERROR_COMMAND_NAME;
    for (i = 0; i < argc; i++) free(argv[i]);
    for (i = 0; i < nspec; i++) free(specs[i]);
    return rc;
}

/* LZH 書庫として読めれば 1 */
int UnlhaCheckArchive(const char *szFileName, int iMode)
{
    char path[4096];
    FILE *fp;
    LHAInputStream *stream;
    LHAReader *r;
    int ok;
    (void)iMode;
    snprintf(path, sizeof(path), "%s", szFileName ? szFileName : "");
    unix_path(path);
    r = open_reader(path, &fp, &stream);
    if (!r) return 0;
    ok = lha_reader_next_file(r) != NULL;
    close_reader(r, fp, stream);
    return ok;
}

int UnlhaOpenArchive(int hwnd, const char *szFileName, int dwMode)
{
    int i;
    (void)hwnd;
    (void)dwMode;
    for (i = 0; i < MAX_HANDLES; i++) {
        if (g_arcs[i]) continue;
        g_arcs[i] = calloc(1, sizeof(arc_t));
        snprintf(g_arcs[i]->path, sizeof(g_arcs[i]->path), "%s", szFileName ? szFileName : "");
        unix_path(g_arcs[i]->path);
        if (!is_file(g_arcs[i]->path)) break;
        return i + 1;
    }
    if (i < MAX_HANDLES) { free(g_arcs[i]); g_arcs[i] = NULL; }
    return 0;
}

static arc_t *handle(int harc)
{
    return harc >= 1 && harc <= MAX_HANDLES ? g_arcs[harc - 1] : NULL;
}

/* 次に当たる項目を INDIVIDUALINFO に入れて 0、無ければ -1 */
int UnlhaFindNext(int harc, INDIVIDUALINFO *info)
{
    arc_t *a = handle(harc);
    LHAFileHeader *h;
    if (!a || !a->reader) return -1;
    while ((h = lha_reader_next_file(a->reader)) != NULL) {
        char name[2048], *p;
        struct tm tm;
        time_t t = h->timestamp;
        unsigned char attr;
        if (strcmp(h->compress_method, LHA_COMPRESS_TYPE_DIR) == 0) continue;
        entry_name(h, name, sizeof(name));
        if (!matches(a->wild[0] ? (char *[]){a->wild} : NULL, a->wild[0] ? 1 : 0, name)) continue;
        memset(info, 0, sizeof(*info));
        info->dwOriginalSize = h->length;
        info->dwCompressedSize = h->compressed_length;
        info->dwCRC = h->crc;
        info->uOSType = h->os_type;
        info->wRatio = h->length ? (unsigned short)(h->compressed_length * 1000 / h->length) : 0;
        localtime_r(&t, &tm);
        info->wDate = (unsigned short)(((tm.tm_year - 80) << 9) | ((tm.tm_mon + 1) << 5) | tm.tm_mday);
        info->wTime = (unsigned short)((tm.tm_hour << 11) | (tm.tm_min << 5) | (tm.tm_sec / 2));
        snprintf(info->szFileName, sizeof(info->szFileName), "%s", name);
        for (p = info->szFileName; *p; p++)
            if (*p == '/') *p = '\\';
        /* MS-DOS 属性 (ヘッダの 20 バイト目): r 読取り専用、h 隠し、s システム、a アーカイブ */
        attr = h->raw_data_len > 19 ? h->raw_data[19] : 0;
        snprintf(info->szAttribute, sizeof(info->szAttribute), "%c%c%c%c", attr & 0x01 ? 'R' : '-',
                 attr & 0x02 ? 'H' : '-', attr & 0x04 ? 'S' : '-', attr & 0x20 ? 'A' : '-');
        snprintf(info->szMode, sizeof(info->szMode), "%s", h->compress_method);
        return 0;
    }
    return -1;
}

int UnlhaFindFirst(int harc, const char *szWildName, INDIVIDUALINFO *info)
{
    arc_t *a = handle(harc);
    if (!a) return -1;
    if (a->reader) close_reader(a->reader, a->fp, a->stream);
    a->reader = open_reader(a->path, &a->fp, &a->stream);
    snprintf(a->wild, sizeof(a->wild), "%s", szWildName ? szWildName : "");
    unix_path(a->wild);
    return UnlhaFindNext(harc, info);
}

int UnlhaCloseArchive(int harc)
{
    arc_t *a = handle(harc);
    if (!a) return -1;
    if (a->reader) close_reader(a->reader, a->fp, a->stream);
    free(a);
    g_arcs[harc - 1] = NULL;
    return 0;
}

int UnlhaSetBackGroundMode(int BackGroundMode)
{
    g_background = BackGroundMode;
    return 1;
}

int UnlhaSetCursorMode(int CursorMode)
{
    g_cursor = CursorMode;
    return 1;
}
