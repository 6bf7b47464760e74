/*
 * kernel32.dll の代替 (stand-in): Mono 上でジョブが呼ぶ kernel32 のエントリポイントだけを Linux で行う。
 *   INI: GetPrivateProfileStringA, WritePrivateProfileStringA, GetPrivateProfileSectionA, GetProfileStringA
 *   プロセス: OpenProcess, GetExitCodeProcess, CloseHandle, Sleep, SetCurrentDirectoryA
 * ファイル名の '\' は '/' にする (MONO_IOMAP はネイティブコードに届かない)。
 * INI ファイルは Windows と同じくシステムのコードページ (CP932、Shift_JIS) で読み書きする。Mono は Declare の
 * 文字列を UTF-8 で渡し UTF-8 で受け取るので、渡された文字列は CP932 にしてから比べて書き、ファイルから読んだ
 * ものは UTF-8 にしてから呼出し側のバッファに写す (glibc の iconv)。返す長さは Windows と同じ CP932 のバイト数。
 * セクション名とキー名は大文字小文字を区別せずに比べる (2 バイト文字はそのまま比べる)。
 * GetProfileStringA の win.ini は、このライブラリと同じフォルダ (out/) の win.ini。
 * ビルド: layout/Layout.csproj が out/libkernel32.so にする (KERNEL32.DLL 等の名前は <exe>.config の dllmap)。
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dlfcn.h>
#include <errno.h>
#include <iconv.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/types.h>
#include <sys/wait.h>
#include <unistd.h>

#define STILL_ACTIVE 259

/* INI ファイルの中身: 行ごとに開始位置と長さ (改行を含まない) を持つ */
typedef struct {
    char *buf;
    size_t len;
    size_t *start;
    size_t *size;
    size_t n;
} ini_t;

static char *unix_path(const char *path)
{
    char *p = strdup(path), *q;
    for (q = p; *q; q++)
        if (*q == '\\') *q = '/';
    return p;
}

static int ini_load(const char *file, ini_t *ini)
{
    char *path = unix_path(file);
    FILE *fp = fopen(path, "rb");
    size_t i, cap = 16;
    free(path);
    memset(ini, 0, sizeof(*ini));
    if (!fp) return 0;
    ini->buf = malloc(1);
    for (;;) {
        char tmp[8192];
        size_t r = fread(tmp, 1, sizeof(tmp), fp);
        if (r == 0) break;
        ini->buf = realloc(ini->buf, ini->len + r + 1);
        memcpy(ini->buf + ini->len, tmp, r);
        ini->len += r;
    }
    fclose(fp);
    ini->start = malloc(cap * sizeof(size_t));
    ini->size = malloc(cap * sizeof(size_t));
    for (i = 0; i < ini->len;) {
        size_t e = i;
        while (e < ini->len && ini->buf[e] != '\n') e++;
        if (ini->n == cap) {
            cap *= 2;
            ini->start = realloc(ini->start, cap * sizeof(size_t));
            ini->size = realloc(ini->size, cap * sizeof(size_t));
        }
        ini->start[ini->n] = i;
        ini->size[ini->n] = (e > i && ini->buf[e - 1] == '\r') ? e - 1 - i : e - i;
        ini->n++;
        i = e + 1;
    }
    return 1;
}

static void ini_free(ini_t *ini)
{
    free(ini->buf);
    free(ini->start);
    free(ini->size);
}

/* 前後の空白を除いた範囲 */
static void trim(const char **s, size_t *n)
{
    while (*n && isspace((unsigned char)**s)) { (*s)++; (*n)--; }
    while (*n && isspace((unsigned char)(*s)[*n - 1])) (*n)--;
}

/* CP932 の 2 バイト文字の 1 バイト目 */
static int sjis_lead(unsigned char c)
{
    return (c >= 0x81 && c <= 0x9F) || (c >= 0xE0 && c <= 0xFC);
}

/* iconv で n バイトを変換して out (size バイト) に入るだけ写し、写したバイト数を返す。変換できない文字は '?' */
static size_t convert(const char *to, const char *from, const char *in, size_t n, char *out, size_t size)
{
    iconv_t cd = iconv_open(to, from);
    char *ip = (char *)in, *op = out;
    size_t il = n, ol = size;
    if (cd == (iconv_t)-1) {
        n = n < size ? n : size;
        memcpy(out, in, n);
        return n;
    }
    while (il > 0 && iconv(cd, &ip, &il, &op, &ol) == (size_t)-1 && errno != E2BIG && ol > 0) {
        /* EILSEQ / EINVAL: その 1 文字を '?' にして先へ進む */
        *op++ = '?'; ol--;
        do { ip++; il--; } while (il > 0 && !strcmp(from, "UTF-8") && ((unsigned char)*ip & 0xC0) == 0x80);
    }
    iconv_close(cd);
    return size - ol;
}

/* 呼出し側 (Mono) の UTF-8 の文字列を CP932 にする (NULL はそのまま) */
static char *to_sjis(const char *s)
{
    size_t n, size;
    char *r;
    if (!s) return NULL;
    n = strlen(s);
    size = n * 2 + 1;
    r = malloc(size);
    r[convert("CP932", "UTF-8", s, n, r, size - 1)] = '\0';
    return r;
}

/* CP932 の n バイト (NUL を含んでもよい) を UTF-8 にして buf (size バイト) に入るだけ写す */
static size_t to_caller(char *buf, size_t size, const char *s, size_t n)
{
    return convert("UTF-8", "CP932", s, n, buf, size);
}

static int same_name(const char *a, size_t n, const char *name)
{
    size_t i;
    if (strlen(name) != n) return 0;
    for (i = 0; i < n; i++) {
        if (sjis_lead((unsigned char)a[i]) && i + 1 < n) {
            if (a[i] != name[i] || a[i + 1] != name[i + 1]) return 0;
            i++;
        } else if (tolower((unsigned char)a[i]) != tolower((unsigned char)name[i])) {
            return 0;
        }
    }
    return 1;
}

/* 行がセクション見出しなら名前を返す */
static int line_section(const ini_t *ini, size_t l, const char **name, size_t *n)
{
    const char *s = ini->buf + ini->start[l];
    size_t k = ini->size[l];
    trim(&s, &k);
    if (k == 0 || s[0] != '[') return 0;
    for (*n = k - 1; *n > 0 && s[*n] != ']'; (*n)--) ;
    if (*n == 0) *n = k;
    *name = s + 1;
    *n -= 1;
    trim(name, n);
    return 1;
}

/* 行が key=value ならキーと値を返す (コメント行と空行は 0) */
static int line_key(const ini_t *ini, size_t l, const char **key, size_t *kn, const char **val, size_t *vn)
{
    const char *s = ini->buf + ini->start[l];
    size_t k = ini->size[l];
    const char *eq;
    trim(&s, &k);
    if (k == 0 || s[0] == ';') return 0;
    eq = memchr(s, '=', k);
    *key = s;
    *kn = eq ? (size_t)(eq - s) : k;
    *val = eq ? eq + 1 : s + k;
    *vn = eq ? k - (size_t)(eq - s) - 1 : 0;
    trim(key, kn);
    trim(val, vn);
    return 1;
}

/* セクションの見出し行 (無ければ -1) と、その次のセクションの見出し行 */
static long find_section(const ini_t *ini, const char *app, size_t *end)
{
    const char *name;
    size_t n, l;
    long found = -1;
    for (l = 0; l < ini->n; l++) {
        if (!line_section(ini, l, &name, &n)) continue;
        if (found >= 0) { *end = l; return found; }
        if (same_name(name, n, app)) found = (long)l;
    }
    *end = ini->n;
    return found;
}

static long find_key(const ini_t *ini, size_t from, size_t to, const char *key)
{
    const char *k, *v;
    size_t kn, vn, l;
    for (l = from; l < to; l++)
        if (line_key(ini, l, &k, &kn, &v, &vn) && same_name(k, kn, key)) return (long)l;
    return -1;
}

/* CP932 の文字の途中で切らない max バイトまでの長さ */
static size_t char_fit(const char *s, size_t n, size_t max)
{
    size_t i = 0, step;
    if (n <= max) return n;
    while (i < n) {
        step = sjis_lead((unsigned char)s[i]) ? 2 : 1;
        if (i + step > max) break;
        i += step;
    }
    return i;
}

/* 値を buf に写す: 入り切らなければ nSize - 1 バイトで切る */
static int copy_value(char *buf, int nSize, const char *s, size_t n)
{
    n = char_fit(s, n, (size_t)nSize - 1);
    buf[to_caller(buf, (size_t)nSize - 1, s, n)] = '\0';
    return (int)n;
}

/* NUL 区切りの一覧を CP932 で作り (入り切らなければ nSize - 2 を返す)、終わりに UTF-8 にして out に写す */
typedef struct { char *buf; size_t size, used; int full; char *out; } list_t;

static void list_init(list_t *o, char *out, size_t size)
{
    memset(o, 0, sizeof(*o));
    o->buf = calloc(size, 1);
    o->size = size;
    o->out = out;
}

static void list_add(list_t *o, const char *s, size_t n, const char *s2, size_t n2)
{
    size_t room;
    if (o->full) return;
    room = o->size - 2 - o->used;
    if (n + (s2 ? 1 + n2 : 0) > room) {
        o->full = 1;
        if (n > room) n = char_fit(s, n, room);
        memcpy(o->buf + o->used, s, n);
        o->used += n;
        if (s2 && n < room) {
            size_t m = char_fit(s2, n2, room - n - 1);
            o->buf[o->used++] = '=';
            memcpy(o->buf + o->used, s2, m);
            o->used += m;
        }
        o->buf[o->used] = '\0';
        o->buf[o->used + 1] = '\0';
        return;
    }
    memcpy(o->buf + o->used, s, n);
    o->used += n;
    if (s2) {
        o->buf[o->used++] = '=';
        memcpy(o->buf + o->used, s2, n2);
        o->used += n2;
    }
    o->buf[o->used++] = '\0';
}

static int list_end(list_t *o)
{
    int r = o->full ? (int)o->size - 2 : (int)o->used;
    size_t n;
    if (!o->full) o->buf[o->used] = '\0';
    n = to_caller(o->out, o->size, o->buf, o->full ? o->size : o->used + 1);
    if (n == o->size) o->out[n - 1] = o->out[n - 2] = '\0';
    free(o->buf);
    return r;
}

static int get_string(const char *app, const char *key, const char *def, char *buf, int nSize, const char *file)
{
    ini_t ini;
    size_t end, l, n, kn, vn;
    long sec, k;
    const char *s, *kp, *vp;
    int loaded;

    if (!buf || nSize <= 0) return 0;
    loaded = file && ini_load(file, &ini);
    if (!app || !key) {
        /* セクション名 (app が NULL) かキー名 (key が NULL) の一覧 */
        list_t o;
        if (nSize < 2) { buf[0] = '\0'; if (loaded) ini_free(&ini); return 0; }
        list_init(&o, buf, (size_t)nSize);
        if (loaded) {
            if (!app) {
                for (l = 0; l < ini.n; l++)
                    if (line_section(&ini, l, &s, &n)) list_add(&o, s, n, NULL, 0);
            } else if ((sec = find_section(&ini, app, &end)) >= 0) {
                for (l = (size_t)sec + 1; l < end; l++)
                    if (line_key(&ini, l, &kp, &kn, &vp, &vn)) list_add(&o, kp, kn, NULL, 0);
            }
            ini_free(&ini);
        }
        return list_end(&o);
    }
    if (loaded) {
        sec = find_section(&ini, app, &end);
        k = sec >= 0 ? find_key(&ini, (size_t)sec + 1, end, key) : -1;
        if (k >= 0) {
            int r;
            line_key(&ini, (size_t)k, &kp, &kn, &vp, &vn);
            /* 両端が同じ引用符なら外す */
            if (vn >= 2 && (vp[0] == '"' || vp[0] == '\'') && vp[vn - 1] == vp[0]) { vp++; vn -= 2; }
            r = copy_value(buf, nSize, vp, vn);
            ini_free(&ini);
            return r;
        }
        ini_free(&ini);
    }
    /* 既定値 (末尾の空白は除く) */
    s = def ? def : "";
    n = strlen(s);
    while (n && s[n - 1] == ' ') n--;
    return copy_value(buf, nSize, s, n);
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *buf, int nSize, const char *file)
{
    char *a = to_sjis(app), *k = to_sjis(key), *d = to_sjis(def);
    int r = get_string(a, k, d, buf, nSize, file);
    free(a); free(k); free(d);
    return r;
}

static int get_section(const char *app, char *buf, int nSize, const char *file)
{
    ini_t ini;
    size_t end, l, kn, vn;
    long sec;
    const char *kp, *vp;
    list_t o;

    if (!buf || nSize <= 0) return 0;
    if (nSize < 2) { buf[0] = '\0'; return 0; }
    list_init(&o, buf, (size_t)nSize);
    if (app && file && ini_load(file, &ini)) {
        if ((sec = find_section(&ini, app, &end)) >= 0) {
            for (l = (size_t)sec + 1; l < end; l++) {
                if (!line_key(&ini, l, &kp, &kn, &vp, &vn)) continue;
                if (memchr(ini.buf + ini.start[l], '=', ini.size[l]))
                    list_add(&o, kp, kn, vp, vn);
                else
                    list_add(&o, kp, kn, NULL, 0);
            }
        }
        ini_free(&ini);
    }
    return list_end(&o);
}

int GetPrivateProfileSectionA(const char *app, char *buf, int nSize, const char *file)
{
    char *a = to_sjis(app);
    int r = get_section(a, buf, nSize, file);
    free(a);
    return r;
}

/* 書き戻し: 行 [0, at) + 差し込み + 行 [skip_to, n) */
static int ini_save(const char *file, const ini_t *ini, size_t at, const char *ins, size_t skip_to)
{
    char *path = unix_path(file);
    FILE *fp = fopen(path, "wb");
    size_t head, tail;
    int ok;
    free(path);
    if (!fp) return 0;
    head = at < ini->n ? ini->start[at] : ini->len;
    tail = skip_to < ini->n ? ini->start[skip_to] : ini->len;
    ok = fwrite(ini->buf, 1, head, fp) == head;
    /* 最終行に改行が無いところへ足すときは改行を補う */
    if (ins && *ins && head == ini->len && head > 0 && ini->buf[head - 1] != '\n')
        ok = ok && fputs("\r\n", fp) >= 0;
    if (ins) ok = ok && fputs(ins, fp) >= 0;
    ok = ok && fwrite(ini->buf + tail, 1, ini->len - tail, fp) == ini->len - tail;
    return fclose(fp) == 0 && ok;
}

static int write_string(const char *app, const char *key, const char *val, const char *file)
{
    ini_t ini;
    size_t end, l, kn, vn;
    long sec, k;
    const char *kp, *vp;
    char *ins = NULL;
    int r;

    if (!app) return 1;            /* キャッシュの書き出しだけ: ここには何も無い */
    if (!file) return 0;
    if (!ini_load(file, &ini)) {
        char *path;
        if (!key || !val) return 1;    /* 消すものが無い */
        path = unix_path(file);
        FILE *fp = fopen(path, "ab");  /* 無ければ作る */
        free(path);
        if (!fp) return 0;
        fclose(fp);
        if (!ini_load(file, &ini)) return 0;
    }
    sec = find_section(&ini, app, &end);
    if (!key) {
        /* セクションの削除 */
        r = sec < 0 ? 1 : ini_save(file, &ini, (size_t)sec, NULL, end);
    } else if (!val) {
        /* キーの削除 */
        k = sec >= 0 ? find_key(&ini, (size_t)sec + 1, end, key) : -1;
        r = k < 0 ? 1 : ini_save(file, &ini, (size_t)k, NULL, (size_t)k + 1);
    } else if (sec < 0) {
        /* セクションごと末尾に足す */
        ins = malloc(strlen(app) + strlen(key) + strlen(val) + 8);
        sprintf(ins, "[%s]\r\n%s=%s\r\n", app, key, val);
        r = ini_save(file, &ini, ini.n, ins, ini.n);
    } else if ((k = find_key(&ini, (size_t)sec + 1, end, key)) >= 0) {
        /* 既存のキーの値を置き換える (キー名はファイルのまま) */
        line_key(&ini, (size_t)k, &kp, &kn, &vp, &vn);
        ins = malloc(kn + strlen(val) + 4);
        memcpy(ins, kp, kn);
        sprintf(ins + kn, "=%s\r\n", val);
        r = ini_save(file, &ini, (size_t)k, ins, (size_t)k + 1);
    } else {
        /* セクションの最後の空でない行の後ろに足す */
        for (l = end; l > (size_t)sec + 1; l--) {
            const char *s = ini.buf + ini.start[l - 1];
            size_t n = ini.size[l - 1];
            trim(&s, &n);
            if (n) break;
        }
        ins = malloc(strlen(key) + strlen(val) + 4);
        sprintf(ins, "%s=%s\r\n", key, val);
        r = ini_save(file, &ini, l, ins, l);
    }
    free(ins);
    ini_free(&ini);
    return r;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *val, const char *file)
{
    char *a = to_sjis(app), *k = to_sjis(key), *v = to_sjis(val);
    int r = write_string(a, k, v, file);
    free(a); free(k); free(v);
    return r;
}

int GetProfileStringA(const char *app, const char *key, const char *def, char *buf, int nSize)
{
    Dl_info info;
    char path[4096];
    char *slash;
    if (!dladdr((void *)GetProfileStringA, &info) || !info.dli_fname) return GetPrivateProfileStringA(app, key, def, buf, nSize, NULL);
    snprintf(path, sizeof(path) - 8, "%s", info.dli_fname);
    slash = strrchr(path, '/');
    strcpy(slash ? slash + 1 : path, "win.ini");
    return GetPrivateProfileStringA(app, key, def, buf, nSize, path);
}

/* プロセスのハンドルはプロセス ID そのもの */
int OpenProcess(int dwDesiredAccess, int bInheritHandle, int dwProcessId)
{
    (void)dwDesiredAccess; (void)bInheritHandle;
    if (dwProcessId <= 0) return 0;
    return (kill(dwProcessId, 0) == 0 || errno == EPERM) ? dwProcessId : 0;
}

int GetExitCodeProcess(int hProcess, int *lpExitCode)
{
    siginfo_t si;
    if (hProcess <= 0 || !lpExitCode) return 0;
    /* 自分の子なら終了状態を覗く (WNOWAIT: 回収は Mono に任せる) */
    memset(&si, 0, sizeof(si));
    if (waitid(P_PID, (id_t)hProcess, &si, WEXITED | WNOHANG | WNOWAIT) == 0) {
        *lpExitCode = si.si_pid == 0 ? STILL_ACTIVE : (si.si_code == CLD_EXITED ? si.si_status : 128 + si.si_status);
        return 1;
    }
    /* 子でないか回収済み: 生きていれば STILL_ACTIVE */
    *lpExitCode = (kill(hProcess, 0) == 0 || errno == EPERM) ? STILL_ACTIVE : 0;
    return 1;
}

int CloseHandle(int hObject)
{
    return hObject != 0;
}

void Sleep(int dwMilliseconds)
{
    usleep((useconds_t)dwMilliseconds * 1000);
}

int SetCurrentDirectoryA(const char *lpPathName)
{
    char *path;
    int r;
    if (!lpPathName) return 0;
    path = unix_path(lpPathName);
    r = chdir(path) == 0;
    free(path);
    return r;
}
