/*
 * odbcjt32.c — 「Microsoft Access Driver (*.mdb)」(odbcjt32.dll) の代わりをする unixODBC 用 ODBC ドライバ。
 *
 * .mdb の名前のまま SQLite のデータベースを開く。呼び出しはすべて Debian の SQLite ODBC ドライバ
 * (libsqliteodbc の libsqlite3odbc.so) へそのまま渡し、次のことだけを自分で行う。
 *  - 接続: DBQ (接続文字列、または DSN の odbc.ini の項目) の .mdb を SQLite の Database として開く。
 *    `\` 区切りは `/` に直す。DSN の DBQ が相対パスのときは、このドライバ (out/libodbcjt32.so) の
 *    フォルダから見たパスとする。ファイルが無ければ Access と同じく接続エラー (NoCreat=1)。
 *  - データベース名 (SQLGetInfo SQL_DATABASE_NAME、SQL_ATTR_CURRENT_CATALOG) は Access と同じく
 *    .mdb のパスから拡張子を除き `\` 区切りにしたものを返す。
 *  - SQL 文のうち、SQLite に無い Jet の書き方だけを書き換える (引用符と [] の中は書き換えない):
 *    #yyyy/MM/dd HH:mm:ss# / #yyyy/MM/dd# の日付リテラル → 'yyyy-MM-dd HH:mm:ss'、
 *    SELECT DISTINCTROW → SELECT DISTINCT、ISNULL(x) → ((x) IS NULL)、LEFT(x, n) → SUBSTR(x, 1, n)、
 *    ALTER TABLE t ADD a ..., b ... → 列ごとの ALTER TABLE t ADD (SQLExecDirect のとき)。
 *  - 日時は 'yyyy-MM-dd HH:mm:ss' の文字列で格納する: バインドされた日時パラメータも、Jet と同じく
 *    日時の列に渡る日付の文字列 ('yyyy/MM/dd' のリテラルや文字列パラメータ) も、この形にして渡す。
 *  - ワイド文字版 (…W) の関数: UTF-16 と UTF-8 を変換して SQLite ドライバの ANSI 版を呼ぶ。
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <limits.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>
#include <sql.h>
#include <sqlext.h>
#include <sqlucode.h>
#include <odbcinst.h>

/* ---- SQLite ODBC ドライバの読み込み ---- */

static void *g_lib;
static pthread_once_t g_once = PTHREAD_ONCE_INIT;

static void load_lib(void)
{
    Dl_info info;
    char path[PATH_MAX];
    /* libodbcinst と同じフォルダの odbc/ に Debian の SQLite ODBC ドライバがある */
    if (dladdr((void *)SQLGetPrivateProfileString, &info) && info.dli_fname) {
        const char *slash = strrchr(info.dli_fname, '/');
        if (slash) {
            snprintf(path, sizeof path, "%.*s/odbc/libsqlite3odbc.so", (int)(slash - info.dli_fname), info.dli_fname);
            g_lib = dlopen(path, RTLD_NOW | RTLD_LOCAL);
        }
    }
    if (!g_lib) g_lib = dlopen("libsqlite3odbc.so", RTLD_NOW | RTLD_LOCAL);
    if (!g_lib) fprintf(stderr, "odbcjt32: libsqlite3odbc.so: %s\n", dlerror());
}

static void *sym(const char *name)
{
    pthread_once(&g_once, load_lib);
    return g_lib ? dlsym(g_lib, name) : NULL;
}

#define REAL_OR(name, params, fail) static SQLRETURN (*p_##name) params; \
    if (!p_##name) p_##name = (SQLRETURN (*) params)sym(#name); \
    if (!p_##name) return fail
#define REAL(name, ret, params) REAL_OR(name, params, SQL_ERROR)

#define FWD(name, params, args) \
    SQLRETURN SQL_API name params { REAL(name, SQLRETURN, params); return p_##name args; }

/* ---- 接続ごとのデータベース名 ---- */

typedef struct conn { SQLHDBC hdbc; char dbname[PATH_MAX]; struct conn *next; } conn;
static conn *g_conns;
static pthread_mutex_t g_mtx = PTHREAD_MUTEX_INITIALIZER;

static void set_dbname(SQLHDBC hdbc, const char *name)
{
    conn *c;
    pthread_mutex_lock(&g_mtx);
    for (c = g_conns; c && c->hdbc != hdbc; c = c->next) ;
    if (!c && name) { c = calloc(1, sizeof *c); c->hdbc = hdbc; c->next = g_conns; g_conns = c; }
    if (c) snprintf(c->dbname, sizeof c->dbname, "%s", name ? name : "");
    pthread_mutex_unlock(&g_mtx);
}

static int get_dbname(SQLHDBC hdbc, char *out, size_t size)
{
    conn *c;
    int found = 0;
    pthread_mutex_lock(&g_mtx);
    for (c = g_conns; c; c = c->next)
        if (c->hdbc == hdbc && c->dbname[0]) { snprintf(out, size, "%s", c->dbname); found = 1; break; }
    pthread_mutex_unlock(&g_mtx);
    return found;
}

static void drop_conn(SQLHDBC hdbc)
{
    conn **pp, *c;
    pthread_mutex_lock(&g_mtx);
    for (pp = &g_conns; (c = *pp); pp = &c->next)
        if (c->hdbc == hdbc) { *pp = c->next; free(c); break; }
    pthread_mutex_unlock(&g_mtx);
}

static void drop_stmt(SQLHSTMT hstmt, int whole);

/* ---- UTF-16 (SQLWCHAR) と UTF-8 ---- */

static size_t wlen(const SQLWCHAR *w, SQLINTEGER n)
{
    size_t i = 0;
    if (n >= 0) return (size_t)n;
    while (w[i]) i++;
    return i;
}

/* 長さ n 文字 (SQL_NTS なら 0 終端まで) の UTF-16 を malloc した UTF-8 にする。NULL は NULL。 */
static char *w2u(const SQLWCHAR *w, SQLINTEGER n)
{
    size_t len, i, o = 0;
    char *s;
    if (!w) return NULL;
    len = wlen(w, n);
    s = malloc(len * 3 + 1);
    for (i = 0; i < len; i++) {
        unsigned long c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < len && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c < 0x80) s[o++] = (char)c;
        else if (c < 0x800) { s[o++] = 0xC0 | (c >> 6); s[o++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { s[o++] = 0xE0 | (c >> 12); s[o++] = 0x80 | ((c >> 6) & 0x3F); s[o++] = 0x80 | (c & 0x3F); }
        else { s[o++] = 0xF0 | (c >> 18); s[o++] = 0x80 | ((c >> 12) & 0x3F); s[o++] = 0x80 | ((c >> 6) & 0x3F); s[o++] = 0x80 | (c & 0x3F); }
    }
    s[o] = 0;
    return s;
}

/* UTF-8 を cap 文字の UTF-16 バッファへ (0 終端付きで切り詰める)。変換後の全体の文字数を返す。 */
static SQLLEN u2w(const char *s, SQLWCHAR *out, SQLLEN cap)
{
    const unsigned char *p = (const unsigned char *)s;
    SQLLEN n = 0;
    while (*p) {
        unsigned long c = *p++;
        if (c >= 0xF0 && p[0] && p[1] && p[2]) { c = ((c & 7) << 18) | ((p[0] & 0x3F) << 12) | ((p[1] & 0x3F) << 6) | (p[2] & 0x3F); p += 3; }
        else if (c >= 0xE0 && p[0] && p[1]) { c = ((c & 15) << 12) | ((p[0] & 0x3F) << 6) | (p[1] & 0x3F); p += 2; }
        else if (c >= 0xC0 && p[0]) { c = ((c & 31) << 6) | (p[0] & 0x3F); p += 1; }
        if (c >= 0x10000) {
            if (out && n + 2 < cap) { out[n] = 0xD800 + ((c - 0x10000) >> 10); out[n + 1] = 0xDC00 + ((c - 0x10000) & 0x3FF); }
            n += 2;
        } else {
            if (out && n + 1 < cap) out[n] = (SQLWCHAR)c;
            n++;
        }
    }
    if (out && cap > 0) out[n < cap ? n : cap - 1] = 0;
    return n;
}

/* ANSI 版が返した文字列を W 版の出力へ。lenp は chars (文字数) か bytes (バイト数)。 */
static SQLRETURN out_w(SQLRETURN rc, const char *s, SQLWCHAR *out, SQLLEN capchars, void *lenp, int lensize, int bytes)
{
    SQLLEN n;
    if (!SQL_SUCCEEDED(rc)) return rc;
    n = u2w(s, out, capchars);
    if (out && n >= capchars && rc == SQL_SUCCESS) rc = SQL_SUCCESS_WITH_INFO;
    if (bytes) n *= sizeof(SQLWCHAR);
    if (lenp) {
        if (lensize == sizeof(SQLSMALLINT)) *(SQLSMALLINT *)lenp = (SQLSMALLINT)n;
        else if (lensize == sizeof(SQLINTEGER)) *(SQLINTEGER *)lenp = (SQLINTEGER)n;
        else *(SQLLEN *)lenp = n;
    }
    return rc;
}

/* ---- Jet の SQL の書き換え ---- */

typedef struct { char *s; size_t n, cap; } sbuf;

static void put(sbuf *b, const char *s, size_t n)
{
    if (b->n + n + 1 > b->cap) { b->cap = (b->n + n + 1) * 2; b->s = realloc(b->s, b->cap); }
    memcpy(b->s + b->n, s, n);
    b->n += n;
    b->s[b->n] = 0;
}
#define PUTS(b, lit) put(b, lit, strlen(lit))

/* 引用符 / [] の区間の終わり (閉じ記号の次) */
static size_t skip_quoted(const char *s, size_t i, size_t len)
{
    char close = s[i] == '[' ? ']' : s[i];
    for (i++; i < len; i++) {
        if (s[i] == close) {
            if (close != ']' && i + 1 < len && s[i + 1] == close) { i++; continue; }
            return i + 1;
        }
    }
    return len;
}

/* s[i] == '(' に対応する ')' の位置。*comma には最上位の最初の ',' (無ければ 0) */
static size_t match_paren(const char *s, size_t i, size_t len, size_t *comma)
{
    int depth = 0;
    if (comma) *comma = 0;
    while (i < len) {
        char c = s[i];
        if (c == '\'' || c == '"' || c == '[') { i = skip_quoted(s, i, len); continue; }
        if (c == '(') depth++;
        else if (c == ')' && --depth == 0) return i;
        else if (c == ',' && depth == 1 && comma && !*comma) *comma = i;
        i++;
    }
    return 0;
}

static int isword(int c) { return isalnum(c) || c == '_' || (c & 0x80); }

/* #2018/08/20 00:00:00# / #2018/08/20 # → 'yyyy-MM-dd HH:mm:ss'。読めなければ 0 */
static size_t date_literal(sbuf *b, const char *s, size_t i, size_t len)
{
    int v[6] = {0, 0, 0, 0, 0, 0}, k = 0, y, m, d;
    size_t j = i + 1;
    char tmp[32];
    while (j < len && s[j] == ' ') j++;
    for (; j < len && k < 6; k++) {
        if (!isdigit((unsigned char)s[j])) break;
        while (j < len && isdigit((unsigned char)s[j])) v[k] = v[k] * 10 + (s[j++] - '0');
        if (j < len && (s[j] == '/' || s[j] == '-' || s[j] == ':' || s[j] == ' ')) {
            while (j < len && s[j] == ' ') j++;
            if (j < len && (s[j] == '/' || s[j] == '-' || s[j] == ':')) j++;
            while (j < len && s[j] == ' ') j++;
        }
    }
    if (j >= len || s[j] != '#' || k < 3) return 0;
    if (v[0] > 31) { y = v[0]; m = v[1]; d = v[2]; }      /* yyyy/MM/dd */
    else { m = v[0]; d = v[1]; y = v[2]; }                /* MM/dd/yyyy (Jet の米国形式) */
    snprintf(tmp, sizeof tmp, "'%04d-%02d-%02d %02d:%02d:%02d'", y, m, d, v[3], v[4], v[5]);
    PUTS(b, tmp);
    return j + 1;
}

static void rewrite_into(sbuf *b, const char *s, size_t len)
{
    size_t i = 0;
    while (i < len) {
        char c = s[i];
        if (c == '\'' || c == '"' || c == '[') {
            size_t e = skip_quoted(s, i, len);
            put(b, s + i, e - i);
            i = e;
        } else if (c == '#') {
            size_t e = date_literal(b, s, i, len);
            if (e) i = e; else { put(b, s + i, 1); i++; }
        } else if (isword((unsigned char)c)) {
            size_t e = i, p, close, comma;
            while (e < len && isword((unsigned char)s[e])) e++;
            for (p = e; p < len && isspace((unsigned char)s[p]); p++) ;
            if (e - i == 11 && !strncasecmp(s + i, "DISTINCTROW", 11)) {
                PUTS(b, "DISTINCT");
            } else if (e - i == 6 && !strncasecmp(s + i, "ISNULL", 6) && p < len && s[p] == '('
                       && (close = match_paren(s, p, len, NULL))) {
                PUTS(b, "((");
                rewrite_into(b, s + p + 1, close - p - 1);
                PUTS(b, ") IS NULL)");
                e = close + 1;
            } else if (e - i == 4 && !strncasecmp(s + i, "LEFT", 4) && p < len && s[p] == '('
                       && (close = match_paren(s, p, len, &comma)) && comma) {
                PUTS(b, "SUBSTR(");
                rewrite_into(b, s + p + 1, comma - p - 1);
                PUTS(b, ", 1,");
                rewrite_into(b, s + comma + 1, close - comma - 1);
                PUTS(b, ")");
                e = close + 1;
            } else {
                put(b, s + i, e - i);
            }
            i = e;
        } else {
            put(b, s + i, 1);
            i++;
        }
    }
}

static char *jet_rewrite(const char *sql)
{
    sbuf b = {0};
    put(&b, "", 0);
    rewrite_into(&b, sql, strlen(sql));
    return b.s;
}

/* ALTER TABLE t ADD a ..., b ... を列ごとの文に分ける。分けられなければ NULL */
static char **split_alter(const char *sql)
{
    const char *p = sql, *t, *add;
    char **list = NULL;
    size_t n = 0, len;
    while (isspace((unsigned char)*p)) p++;
    if (strncasecmp(p, "ALTER", 5) || !isspace((unsigned char)p[5])) return NULL;
    for (p += 5; isspace((unsigned char)*p); p++) ;
    if (strncasecmp(p, "TABLE", 5) || !isspace((unsigned char)p[5])) return NULL;
    for (p += 5; isspace((unsigned char)*p); p++) ;
    t = p;
    if (*p == '[') p += skip_quoted(p, 0, strlen(p)); else while (isword((unsigned char)*p)) p++;
    for (add = p; isspace((unsigned char)*add); add++) ;
    if (strncasecmp(add, "ADD", 3) || !isspace((unsigned char)add[3])) return NULL;
    add += 3;
    len = strlen(add);
    {
        size_t i = 0, start = 0;
        int depth = 0;
        while (i <= len) {
            if (i < len && (add[i] == '\'' || add[i] == '"' || add[i] == '[')) { i = skip_quoted(add, i, len); continue; }
            if (i < len && add[i] == '(') depth++;
            else if (i < len && add[i] == ')') depth--;
            else if (i == len || (add[i] == ',' && depth == 0)) {
                list = realloc(list, (n + 2) * sizeof *list);
                if (asprintf(&list[n], "ALTER TABLE %.*s ADD %.*s", (int)(p - t), t, (int)(i - start), add + start) < 0) list[n] = NULL;
                n++;
                start = i + 1;
            }
            i++;
        }
    }
    if (n < 2) { while (n) free(list[--n]); free(list); return NULL; }
    list[n] = NULL;
    return list;
}

/* ---- 接続 ---- */

/* 接続文字列の key の値 (見つかれば 1) */
static int attr(const char *cs, const char *key, char *out, size_t size)
{
    const char *p = cs;
    size_t klen = strlen(key);
    while (p && *p) {
        const char *eq, *v, *e;
        while (*p == ';' || isspace((unsigned char)*p)) p++;
        eq = strchr(p, '=');
        if (!eq) break;
        v = eq + 1;
        if (*v == '{') { v++; e = strchr(v, '}'); if (!e) e = v + strlen(v); }
        else { e = strchr(v, ';'); if (!e) e = v + strlen(v); }
        if ((size_t)(eq - p) == klen && !strncasecmp(p, key, klen)) {
            snprintf(out, size, "%.*s", (int)(e - v), v);
            return 1;
        }
        p = *e == '}' ? e + 1 : e;
        p = strchr(p, ';');
    }
    return 0;
}

/* DBQ を SQLite の Database のパスにする。dsn の項目のときは相対パスをこのドライバのフォルダから見る */
static void resolve_dbq(const char *dbq, int from_dsn, char *out, size_t size)
{
    char tmp[PATH_MAX], *q;
    Dl_info info;
    snprintf(tmp, sizeof tmp, "%s", dbq);
    for (q = tmp; *q; q++) if (*q == '\\') *q = '/';
    if (tmp[0] != '/' && from_dsn && dladdr((void *)resolve_dbq, &info) && info.dli_fname && strrchr(info.dli_fname, '/'))
        snprintf(out, size, "%.*s/%s", (int)(strrchr(info.dli_fname, '/') - info.dli_fname), info.dli_fname, tmp);
    else
        snprintf(out, size, "%s", tmp);
    if (realpath(out, tmp)) snprintf(out, size, "%s", tmp);
}

/* Access のデータベース名: 拡張子を除いたパスを \ 区切りで */
static void access_dbname(const char *path, char *out, size_t size)
{
    char *q, *dot, *slash;
    snprintf(out, size, "%s", path);
    dot = strrchr(out, '.');
    slash = strrchr(out, '/');
    if (dot && (!slash || dot > slash)) *dot = 0;
    for (q = out; *q; q++) if (*q == '/') *q = '\\';
}

static SQLRETURN connect_str(SQLHDBC hdbc, const char *cs)
{
    char dsn[256] = "", dbq[PATH_MAX] = "", path[PATH_MAX] = "", name[PATH_MAX], *conn;
    int from_dsn = 0;
    SQLRETURN rc;
    REAL(SQLDriverConnect, SQLRETURN, (SQLHDBC, SQLHWND, SQLCHAR *, SQLSMALLINT, SQLCHAR *, SQLSMALLINT, SQLSMALLINT *, SQLUSMALLINT));
    attr(cs, "DSN", dsn, sizeof dsn);
    if (!attr(cs, "DBQ", dbq, sizeof dbq) && dsn[0]) {
        SQLGetPrivateProfileString(dsn, "DBQ", "", dbq, sizeof dbq, "odbc.ini");
        from_dsn = 1;
    }
    if (dbq[0]) resolve_dbq(dbq, from_dsn, path, sizeof path);
    if (asprintf(&conn, "%s%s%sDatabase=%s;NoCreat=1", dsn[0] ? "DSN=" : "", dsn, dsn[0] ? ";" : "", path) < 0) return SQL_ERROR;
    rc = p_SQLDriverConnect(hdbc, NULL, (SQLCHAR *)conn, SQL_NTS, NULL, 0, NULL, SQL_DRIVER_NOPROMPT);
    free(conn);
    if (SQL_SUCCEEDED(rc)) { access_dbname(path, name, sizeof name); set_dbname(hdbc, name); }
    return rc;
}

static void out_connstr(const char *cs, SQLCHAR *out, SQLSMALLINT cap, SQLSMALLINT *len)
{
    if (out && cap > 0) snprintf((char *)out, cap, "%s", cs);
    if (len) *len = (SQLSMALLINT)strlen(cs);
}

SQLRETURN SQL_API SQLDriverConnect(SQLHDBC hdbc, SQLHWND hwnd, SQLCHAR *in, SQLSMALLINT inlen, SQLCHAR *out,
                                   SQLSMALLINT cap, SQLSMALLINT *outlen, SQLUSMALLINT completion)
{
    char *cs = inlen == SQL_NTS ? strdup((char *)in) : strndup((char *)in, inlen);
    SQLRETURN rc = connect_str(hdbc, cs);
    if (SQL_SUCCEEDED(rc)) out_connstr(cs, out, cap, outlen);
    free(cs);
    return rc;
}

SQLRETURN SQL_API SQLDriverConnectW(SQLHDBC hdbc, SQLHWND hwnd, SQLWCHAR *in, SQLSMALLINT inlen, SQLWCHAR *out,
                                    SQLSMALLINT cap, SQLSMALLINT *outlen, SQLUSMALLINT completion)
{
    char *cs = w2u(in, inlen);
    SQLRETURN rc = connect_str(hdbc, cs);
    rc = out_w(rc, cs, out, cap, outlen, sizeof *outlen, 0);
    free(cs);
    return rc;
}

SQLRETURN SQL_API SQLConnect(SQLHDBC hdbc, SQLCHAR *dsn, SQLSMALLINT dsnlen, SQLCHAR *uid, SQLSMALLINT uidlen,
                             SQLCHAR *pwd, SQLSMALLINT pwdlen)
{
    char *cs;
    SQLRETURN rc;
    if (asprintf(&cs, "DSN=%.*s", dsnlen == SQL_NTS ? (int)strlen((char *)dsn) : dsnlen, (char *)dsn) < 0) return SQL_ERROR;
    rc = connect_str(hdbc, cs);
    free(cs);
    return rc;
}

SQLRETURN SQL_API SQLConnectW(SQLHDBC hdbc, SQLWCHAR *dsn, SQLSMALLINT dsnlen, SQLWCHAR *uid, SQLSMALLINT uidlen,
                              SQLWCHAR *pwd, SQLSMALLINT pwdlen)
{
    char *d = w2u(dsn, dsnlen);
    SQLRETURN rc = SQLConnect(hdbc, (SQLCHAR *)d, SQL_NTS, NULL, 0, NULL, 0);
    free(d);
    return rc;
}

SQLRETURN SQL_API SQLDisconnect(SQLHDBC hdbc)
{
    REAL(SQLDisconnect, SQLRETURN, (SQLHDBC));
    set_dbname(hdbc, NULL);
    return p_SQLDisconnect(hdbc);
}

SQLRETURN SQL_API SQLFreeHandle(SQLSMALLINT type, SQLHANDLE h)
{
    REAL(SQLFreeHandle, SQLRETURN, (SQLSMALLINT, SQLHANDLE));
    if (type == SQL_HANDLE_DBC) drop_conn(h);
    if (type == SQL_HANDLE_STMT) drop_stmt(h, 1);
    return p_SQLFreeHandle(type, h);
}

SQLRETURN SQL_API SQLFreeConnect(SQLHDBC hdbc)
{
    REAL(SQLFreeConnect, SQLRETURN, (SQLHDBC));
    drop_conn(hdbc);
    return p_SQLFreeConnect(hdbc);
}

/* ---- 文の実行 ---- */

/* 文ごとの情報: 接続と、バインドされたパラメータ。
 * 日時パラメータ: SQLite ドライバは日時をミリ秒付きで文字列化するので、実行の直前に自分で
 * 'yyyy-MM-dd HH:mm:ss' (リテラルと同じ形) にして文字列として渡す。
 * 文字列パラメータ: 日時の列に渡る ? に Jet の日付の文字列 (yyyy/MM/dd [HH:mm:ss]) が来たら、
 * Jet と同じく日時として同じ形にする。 */
typedef struct param {
    SQLUSMALLINT num; SQLSMALLINT io, ctype, sqltype; SQLULEN colsize; SQLSMALLINT digits;
    SQLPOINTER value; SQLLEN buflen; SQLLEN *ind; char buf[32]; SQLLEN len; struct param *next;
} param;
typedef struct stmt { SQLHSTMT hstmt; SQLHDBC hdbc; unsigned char datepar[256]; param *params; struct stmt *next; } stmt;
static stmt *g_stmts;

/* 呼び出し側で g_mtx を持つこと */
static stmt *find_stmt(SQLHSTMT hstmt, int create)
{
    stmt *t;
    for (t = g_stmts; t; t = t->next) if (t->hstmt == hstmt) return t;
    if (!create) return NULL;
    t = calloc(1, sizeof *t);
    t->hstmt = hstmt; t->next = g_stmts; g_stmts = t;
    return t;
}

static void add_stmt(SQLHDBC hdbc, SQLHSTMT hstmt)
{
    pthread_mutex_lock(&g_mtx);
    find_stmt(hstmt, 1)->hdbc = hdbc;
    pthread_mutex_unlock(&g_mtx);
}

static void free_params(param *p) { while (p) { param *n = p->next; free(p); p = n; } }

static void drop_stmt(SQLHSTMT hstmt, int whole)
{
    stmt **pp, *t;
    pthread_mutex_lock(&g_mtx);
    for (pp = &g_stmts; (t = *pp); pp = &t->next)
        if (t->hstmt == hstmt) {
            free_params(t->params); t->params = NULL;
            if (whole) { *pp = t->next; free(t); }
            break;
        }
    pthread_mutex_unlock(&g_mtx);
}

/* 'yyyy/MM/dd [HH:mm[:ss]]' (区切りは / か -) を 'yyyy-MM-dd HH:mm:ss' に。読めなければ 0 */
static int jet_date_text(const char *s, size_t n, char *out, size_t size)
{
    int v[6] = {0, 0, 0, 0, 0, 0}, k;
    size_t i = 0;
    for (k = 0; k < 6; k++) {
        size_t st;
        while (i < n && s[i] == ' ') i++;
        if (k == 3 && i >= n) break;
        st = i;
        while (i < n && isdigit((unsigned char)s[i])) v[k] = v[k] * 10 + (s[i++] - '0');
        if (i == st || (k == 0 && i - st != 4)) return 0;
        if (k == 5 || i >= n) { k++; break; }
        if (k < 2 ? (s[i] != '/' && s[i] != '-') : k == 2 ? s[i] != ' ' : s[i] != ':') return 0;
        i++;
    }
    while (i < n && s[i] == ' ') i++;
    if (i != n || k < 3 || k == 4 || v[1] < 1 || v[1] > 12 || v[2] < 1 || v[2] > 31) return 0;
    snprintf(out, size, "%04d-%02d-%02d %02d:%02d:%02d", v[0], v[1], v[2], v[3], v[4], v[5]);
    return 1;
}

static void bind_params(stmt *t)
{
    param *p;
    REAL_OR(SQLBindParameter, (SQLHSTMT, SQLUSMALLINT, SQLSMALLINT, SQLSMALLINT, SQLSMALLINT, SQLULEN, SQLSMALLINT, SQLPOINTER, SQLLEN, SQLLEN *), );
    for (p = t->params; p; p = p->next) {
        int date = p->ctype == SQL_C_TIMESTAMP || p->ctype == SQL_C_TYPE_TIMESTAMP || p->ctype == SQL_C_DATE || p->ctype == SQL_C_TYPE_DATE;
        if (p->ind && *p->ind == SQL_NULL_DATA) { p->len = SQL_NULL_DATA; continue; }
        if (p->ctype == SQL_C_DATE || p->ctype == SQL_C_TYPE_DATE) {
            SQL_DATE_STRUCT *d = p->value;
            snprintf(p->buf, sizeof p->buf, "%04d-%02d-%02d 00:00:00", d->year, d->month, d->day);
        } else if (date) {
            SQL_TIMESTAMP_STRUCT *d = p->value;
            snprintf(p->buf, sizeof p->buf, "%04d-%02d-%02d %02d:%02d:%02d", d->year, d->month, d->day, d->hour, d->minute, d->second);
        } else {
            char *text = NULL;
            if (p->num < sizeof t->datepar && t->datepar[p->num]) {
                SQLLEN n = p->ind && *p->ind >= 0 ? *p->ind : SQL_NTS;
                text = p->ctype == SQL_C_WCHAR ? w2u(p->value, n == SQL_NTS ? SQL_NTS : (SQLINTEGER)(n / sizeof(SQLWCHAR)))
                     : n == SQL_NTS ? strdup(p->value) : strndup(p->value, n);
            }
            date = text && jet_date_text(text, strlen(text), p->buf, sizeof p->buf);
            free(text);
            if (!date) {
                p_SQLBindParameter(t->hstmt, p->num, p->io, p->ctype, p->sqltype, p->colsize, p->digits, p->value, p->buflen, p->ind);
                continue;
            }
        }
        p->len = SQL_NTS;
        p_SQLBindParameter(t->hstmt, p->num, p->io, SQL_C_CHAR, SQL_VARCHAR, 19, 0, p->buf, sizeof p->buf, &p->len);
    }
}

SQLRETURN SQL_API SQLBindParameter(SQLHSTMT hstmt, SQLUSMALLINT num, SQLSMALLINT io, SQLSMALLINT ctype, SQLSMALLINT sqltype,
                                   SQLULEN colsize, SQLSMALLINT digits, SQLPOINTER value, SQLLEN buflen, SQLLEN *ind)
{
    REAL(SQLBindParameter, SQLRETURN, (SQLHSTMT, SQLUSMALLINT, SQLSMALLINT, SQLSMALLINT, SQLSMALLINT, SQLULEN, SQLSMALLINT, SQLPOINTER, SQLLEN, SQLLEN *));
    pthread_mutex_lock(&g_mtx);
    {
        stmt *t = find_stmt(hstmt, 1);
        param **pp, *p;
        for (pp = &t->params; (p = *pp); pp = &p->next)
            if (p->num == num) { *pp = p->next; free(p); break; }
        if (io == SQL_PARAM_INPUT && value && (ctype == SQL_C_TIMESTAMP || ctype == SQL_C_TYPE_TIMESTAMP || ctype == SQL_C_DATE
                                               || ctype == SQL_C_TYPE_DATE || ctype == SQL_C_CHAR || ctype == SQL_C_WCHAR)) {
            p = calloc(1, sizeof *p);
            p->num = num; p->io = io; p->ctype = ctype; p->sqltype = sqltype; p->colsize = colsize; p->digits = digits;
            p->value = value; p->buflen = buflen; p->ind = ind; p->next = t->params; t->params = p;
        }
    }
    pthread_mutex_unlock(&g_mtx);
    return p_SQLBindParameter(hstmt, num, io, ctype, sqltype, colsize, digits, value, buflen, ind);
}

static void prepare_params(SQLHSTMT hstmt)
{
    stmt *t;
    pthread_mutex_lock(&g_mtx);
    if ((t = find_stmt(hstmt, 0))) bind_params(t);
    pthread_mutex_unlock(&g_mtx);
}

/* ---- 日時の列に渡る値 (リテラルと ?) ---- */

typedef struct { int kind; size_t start, end; const char *col; size_t collen; } valtok;   /* kind: '?' か '\'' */

/* 値 (? と引用符の文字列) と、それが渡る列 (col = 値 / INSERT の列リスト) を拾う */
static size_t scan_values(const char *s, valtok **out)
{
    size_t len = strlen(s), i = 0, n = 0, ncols = 0;
    const char *cols[256]; size_t colslen[256];
    int ptype = 0, pptype = 0, depth = 0, state = 0, idx = 0;   /* state: 1 INSERT, 2 列リスト, 3 VALUES 待ち, 4 VALUES */
    const char *pid = NULL, *ppid = NULL; size_t pidlen = 0, ppidlen = 0;
    *out = NULL;
    while (i < len) {
        int type; const char *id = NULL; size_t idlen = 0, st = i;
        char c = s[i];
        if (isspace((unsigned char)c)) { i++; continue; }
        if (c == '\'' || c == '"') { i = skip_quoted(s, i, len); type = '\''; }
        else if (c == '[') { i = skip_quoted(s, i, len); type = 'i'; id = s + st + 1; idlen = i - st - 2; }
        else if (isword((unsigned char)c)) { while (i < len && isword((unsigned char)s[i])) i++; type = 'i'; id = s + st; idlen = i - st; }
        else if (c == '?') { i++; type = '?'; }
        else if (strchr("=<>!", c)) { while (i < len && strchr("=<>!", s[i])) i++; type = '='; }
        else { i++; type = c; }
        if (type == 'i' && !state && !strncasecmp(id, "INSERT", 6) && idlen == 6) state = 1;
        else if (state == 1 && type == '(') { state = 2; ncols = 0; }
        else if (state == 2 && type == 'i' && ncols < 256) { cols[ncols] = id; colslen[ncols++] = idlen; }
        else if (state == 2 && type == ')') state = 3;
        else if (state == 3 && type == '(') { state = 4; depth = 0; idx = 0; }
        if (state == 4) {
            if (type == '(') depth++;
            else if (type == ')') depth--;
            else if (type == ',' && depth == 1) idx++;
        }
        if (type == '?' || type == '\'') {
            valtok v = { type, st, i, NULL, 0 };
            if (ptype == '=' && pptype == 'i') { v.col = ppid; v.collen = ppidlen; }
            else if (state == 4 && depth == 1 && (ptype == '(' || ptype == ',') && (size_t)idx < ncols) { v.col = cols[idx]; v.collen = colslen[idx]; }
            *out = realloc(*out, (n + 1) * sizeof **out);
            (*out)[n++] = v;
        }
        pptype = ptype; ppid = pid; ppidlen = pidlen;
        ptype = type; pid = id; pidlen = idlen;
    }
    return n;
}

/* データベースの日時の列の名前 (",名前,名前," の形、大文字) */
static char *date_columns(SQLHDBC hdbc)
{
    SQLHSTMT h;
    sbuf b = {0};
    char name[256];
    SQLLEN n;
    REAL_OR(SQLAllocHandle, (SQLSMALLINT, SQLHANDLE, SQLHANDLE *), NULL);
    REAL_OR(SQLExecDirect, (SQLHSTMT, SQLCHAR *, SQLINTEGER), NULL);
    REAL_OR(SQLFetch, (SQLHSTMT), NULL);
    REAL_OR(SQLGetData, (SQLHSTMT, SQLUSMALLINT, SQLSMALLINT, SQLPOINTER, SQLLEN, SQLLEN *), NULL);
    REAL_OR(SQLFreeHandle, (SQLSMALLINT, SQLHANDLE), NULL);
    PUTS(&b, ",");
    if (!SQL_SUCCEEDED(p_SQLAllocHandle(SQL_HANDLE_STMT, hdbc, &h))) return b.s;
    if (SQL_SUCCEEDED(p_SQLExecDirect(h, (SQLCHAR *)"SELECT upper(p.name) FROM sqlite_master m, pragma_table_info(m.name) p "
                                      "WHERE m.type = 'table' AND (upper(p.type) LIKE '%DATE%' OR upper(p.type) LIKE '%TIME%')", SQL_NTS)))
        while (SQL_SUCCEEDED(p_SQLFetch(h)))
            if (SQL_SUCCEEDED(p_SQLGetData(h, 1, SQL_C_CHAR, name, sizeof name, &n)) && n > 0) { PUTS(&b, name); PUTS(&b, ","); }
    p_SQLFreeHandle(SQL_HANDLE_STMT, h);
    return b.s;
}

static int in_list(const char *list, const char *col, size_t collen)
{
    char key[260];
    size_t i;
    if (!col || collen > 250) return 0;
    key[0] = ',';
    for (i = 0; i < collen; i++) key[i + 1] = toupper((unsigned char)col[i]);
    key[collen + 1] = ',';
    key[collen + 2] = 0;
    return strstr(list, key) != NULL;
}

/* 日時の列に渡る日付の文字列リテラルを 'yyyy-MM-dd HH:mm:ss' にし、日時の列に渡る ? に印を付ける */
static char *date_values(SQLHSTMT hstmt, char *sql)
{
    valtok *v;
    size_t n = scan_values(sql, &v), k, any = 0, last = 0, pnum = 0;
    stmt *t;
    SQLHDBC hdbc;
    char *list, iso[32];
    sbuf b = {0};
    pthread_mutex_lock(&g_mtx);
    t = find_stmt(hstmt, 1);
    memset(t->datepar, 0, sizeof t->datepar);
    hdbc = t->hdbc;
    pthread_mutex_unlock(&g_mtx);
    for (k = 0; k < n; k++) any |= v[k].col != NULL;
    if (!any || !hdbc) { free(v); return sql; }
    if (!(list = date_columns(hdbc))) { free(v); return sql; }
    put(&b, "", 0);
    for (k = 0; k < n; k++) {
        int date = in_list(list, v[k].col, v[k].collen);
        if (v[k].kind == '?') {
            pnum++;
            if (date && pnum < sizeof t->datepar) { pthread_mutex_lock(&g_mtx); find_stmt(hstmt, 1)->datepar[pnum] = 1; pthread_mutex_unlock(&g_mtx); }
        } else if (date && jet_date_text(sql + v[k].start + 1, v[k].end - v[k].start - 2, iso, sizeof iso)) {
            put(&b, sql + last, v[k].start - last);
            PUTS(&b, "'"); PUTS(&b, iso); PUTS(&b, "'");
            last = v[k].end;
        }
    }
    PUTS(&b, sql + last);
    free(list);
    free(v);
    free(sql);
    return b.s;
}

SQLRETURN SQL_API SQLExecute(SQLHSTMT hstmt)
{
    REAL(SQLExecute, SQLRETURN, (SQLHSTMT));
    prepare_params(hstmt);
    return p_SQLExecute(hstmt);
}

SQLRETURN SQL_API SQLFreeStmt(SQLHSTMT hstmt, SQLUSMALLINT option)
{
    REAL(SQLFreeStmt, SQLRETURN, (SQLHSTMT, SQLUSMALLINT));
    if (option == SQL_RESET_PARAMS || option == SQL_DROP) drop_stmt(hstmt, option == SQL_DROP);
    return p_SQLFreeStmt(hstmt, option);
}

SQLRETURN SQL_API SQLAllocHandle(SQLSMALLINT type, SQLHANDLE in, SQLHANDLE *out)
{
    SQLRETURN rc;
    REAL(SQLAllocHandle, SQLRETURN, (SQLSMALLINT, SQLHANDLE, SQLHANDLE *));
    rc = p_SQLAllocHandle(type, in, out);
    if (SQL_SUCCEEDED(rc) && type == SQL_HANDLE_STMT) add_stmt(in, *out);
    return rc;
}

SQLRETURN SQL_API SQLAllocStmt(SQLHDBC hdbc, SQLHSTMT *out)
{
    SQLRETURN rc;
    REAL(SQLAllocStmt, SQLRETURN, (SQLHDBC, SQLHSTMT *));
    rc = p_SQLAllocStmt(hdbc, out);
    if (SQL_SUCCEEDED(rc)) add_stmt(hdbc, *out);
    return rc;
}

SQLRETURN SQL_API SQLExecDirect(SQLHSTMT hstmt, SQLCHAR *sql, SQLINTEGER len)
{
    char *in = len == SQL_NTS ? strdup((char *)sql) : strndup((char *)sql, len);
    char *q = date_values(hstmt, jet_rewrite(in)), **parts = split_alter(q);
    SQLRETURN rc;
    REAL(SQLExecDirect, SQLRETURN, (SQLHSTMT, SQLCHAR *, SQLINTEGER));
    REAL(SQLFreeStmt, SQLRETURN, (SQLHSTMT, SQLUSMALLINT));
    prepare_params(hstmt);
    if (parts) {
        char **p;
        rc = SQL_SUCCESS;
        for (p = parts; *p; p++) {
            if (SQL_SUCCEEDED(rc)) {
                if (p != parts) p_SQLFreeStmt(hstmt, SQL_CLOSE);
                rc = p_SQLExecDirect(hstmt, (SQLCHAR *)*p, SQL_NTS);
            }
            free(*p);
        }
        free(parts);
    } else {
        rc = p_SQLExecDirect(hstmt, (SQLCHAR *)q, SQL_NTS);
    }
    free(q);
    free(in);
    return rc;
}

SQLRETURN SQL_API SQLExecDirectW(SQLHSTMT hstmt, SQLWCHAR *sql, SQLINTEGER len)
{
    char *s = w2u(sql, len);
    SQLRETURN rc = SQLExecDirect(hstmt, (SQLCHAR *)s, SQL_NTS);
    free(s);
    return rc;
}

SQLRETURN SQL_API SQLPrepare(SQLHSTMT hstmt, SQLCHAR *sql, SQLINTEGER len)
{
    char *in = len == SQL_NTS ? strdup((char *)sql) : strndup((char *)sql, len);
    char *q = date_values(hstmt, jet_rewrite(in));
    SQLRETURN rc;
    REAL(SQLPrepare, SQLRETURN, (SQLHSTMT, SQLCHAR *, SQLINTEGER));
    rc = p_SQLPrepare(hstmt, (SQLCHAR *)q, SQL_NTS);
    free(q);
    free(in);
    return rc;
}

SQLRETURN SQL_API SQLPrepareW(SQLHSTMT hstmt, SQLWCHAR *sql, SQLINTEGER len)
{
    char *s = w2u(sql, len);
    SQLRETURN rc = SQLPrepare(hstmt, (SQLCHAR *)s, SQL_NTS);
    free(s);
    return rc;
}

SQLRETURN SQL_API SQLNativeSql(SQLHDBC hdbc, SQLCHAR *in, SQLINTEGER inlen, SQLCHAR *out, SQLINTEGER cap, SQLINTEGER *outlen)
{
    char *s = inlen == SQL_NTS ? strdup((char *)in) : strndup((char *)in, inlen), *q = jet_rewrite(s);
    if (out && cap > 0) snprintf((char *)out, cap, "%s", q);
    if (outlen) *outlen = (SQLINTEGER)strlen(q);
    free(q);
    free(s);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLNativeSqlW(SQLHDBC hdbc, SQLWCHAR *in, SQLINTEGER inlen, SQLWCHAR *out, SQLINTEGER cap, SQLINTEGER *outlen)
{
    char *s = w2u(in, inlen), *q = jet_rewrite(s);
    SQLRETURN rc = out_w(SQL_SUCCESS, q, out, cap, outlen, sizeof *outlen, 0);
    free(q);
    free(s);
    return rc;
}

/* ---- データベース名 ---- */

static int is_string_info(SQLUSMALLINT t)
{
    static const SQLUSMALLINT list[] = {
        SQL_ACCESSIBLE_PROCEDURES, SQL_ACCESSIBLE_TABLES, SQL_CATALOG_NAME, SQL_CATALOG_NAME_SEPARATOR,
        SQL_CATALOG_TERM, SQL_COLLATION_SEQ, SQL_COLUMN_ALIAS, SQL_DATA_SOURCE_NAME, SQL_DATA_SOURCE_READ_ONLY,
        SQL_DATABASE_NAME, SQL_DBMS_NAME, SQL_DBMS_VER, SQL_DESCRIBE_PARAMETER, SQL_DM_VER, SQL_DRIVER_NAME,
        SQL_DRIVER_ODBC_VER, SQL_DRIVER_VER, SQL_EXPRESSIONS_IN_ORDERBY, SQL_IDENTIFIER_QUOTE_CHAR,
        SQL_INTEGRITY, SQL_KEYWORDS, SQL_LIKE_ESCAPE_CLAUSE, SQL_MAX_ROW_SIZE_INCLUDES_LONG,
        SQL_MULT_RESULT_SETS, SQL_MULTIPLE_ACTIVE_TXN, SQL_NEED_LONG_DATA_LEN, SQL_ODBC_VER,
        SQL_ORDER_BY_COLUMNS_IN_SELECT, SQL_OUTER_JOINS, SQL_PROCEDURE_TERM, SQL_PROCEDURES, SQL_ROW_UPDATES,
        SQL_SCHEMA_TERM, SQL_SEARCH_PATTERN_ESCAPE, SQL_SERVER_NAME, SQL_SPECIAL_CHARACTERS, SQL_TABLE_TERM,
        SQL_USER_NAME, SQL_XOPEN_CLI_YEAR, 0 };
    int i;
    for (i = 0; list[i]; i++) if (list[i] == t) return 1;
    return 0;
}

SQLRETURN SQL_API SQLGetInfo(SQLHDBC hdbc, SQLUSMALLINT type, SQLPOINTER value, SQLSMALLINT cap, SQLSMALLINT *len)
{
    char name[PATH_MAX];
    REAL(SQLGetInfo, SQLRETURN, (SQLHDBC, SQLUSMALLINT, SQLPOINTER, SQLSMALLINT, SQLSMALLINT *));
    if (type == SQL_DATABASE_NAME && get_dbname(hdbc, name, sizeof name)) {
        out_connstr(name, value, cap, len);
        return SQL_SUCCESS;
    }
    return p_SQLGetInfo(hdbc, type, value, cap, len);
}

SQLRETURN SQL_API SQLGetInfoW(SQLHDBC hdbc, SQLUSMALLINT type, SQLPOINTER value, SQLSMALLINT cap, SQLSMALLINT *len)
{
    char buf[4096];
    SQLSMALLINT n = 0;
    SQLRETURN rc;
    if (!is_string_info(type)) return SQLGetInfo(hdbc, type, value, cap, len);
    rc = SQLGetInfo(hdbc, type, buf, sizeof buf, &n);
    return out_w(rc, buf, value, cap / (SQLSMALLINT)sizeof(SQLWCHAR), len, sizeof *len, 1);
}

SQLRETURN SQL_API SQLGetConnectAttr(SQLHDBC hdbc, SQLINTEGER attrib, SQLPOINTER value, SQLINTEGER cap, SQLINTEGER *len)
{
    char name[PATH_MAX];
    REAL(SQLGetConnectAttr, SQLRETURN, (SQLHDBC, SQLINTEGER, SQLPOINTER, SQLINTEGER, SQLINTEGER *));
    if (attrib == SQL_ATTR_CURRENT_CATALOG && get_dbname(hdbc, name, sizeof name)) {
        if (value && cap > 0) snprintf(value, cap, "%s", name);
        if (len) *len = (SQLINTEGER)strlen(name);
        return SQL_SUCCESS;
    }
    return p_SQLGetConnectAttr(hdbc, attrib, value, cap, len);
}

static int is_string_connattr(SQLINTEGER a)
{
    return a == SQL_ATTR_CURRENT_CATALOG || a == SQL_ATTR_TRACEFILE || a == SQL_ATTR_TRANSLATE_LIB;
}

SQLRETURN SQL_API SQLGetConnectAttrW(SQLHDBC hdbc, SQLINTEGER attrib, SQLPOINTER value, SQLINTEGER cap, SQLINTEGER *len)
{
    char buf[PATH_MAX * 2];
    SQLINTEGER n = 0;
    SQLRETURN rc;
    if (!is_string_connattr(attrib)) return SQLGetConnectAttr(hdbc, attrib, value, cap, len);
    buf[0] = 0;
    rc = SQLGetConnectAttr(hdbc, attrib, buf, sizeof buf, &n);
    return out_w(rc, buf, value, cap / (SQLINTEGER)sizeof(SQLWCHAR), len, sizeof *len, 1);
}

SQLRETURN SQL_API SQLSetConnectAttrW(SQLHDBC hdbc, SQLINTEGER attrib, SQLPOINTER value, SQLINTEGER len)
{
    REAL(SQLSetConnectAttr, SQLRETURN, (SQLHDBC, SQLINTEGER, SQLPOINTER, SQLINTEGER));
    if (is_string_connattr(attrib)) {
        char *s = w2u(value, len == SQL_NTS ? SQL_NTS : len / (SQLINTEGER)sizeof(SQLWCHAR));
        SQLRETURN rc = p_SQLSetConnectAttr(hdbc, attrib, s, SQL_NTS);
        free(s);
        return rc;
    }
    return p_SQLSetConnectAttr(hdbc, attrib, value, len);
}

/* ---- 診断 ---- */

SQLRETURN SQL_API SQLGetDiagRecW(SQLSMALLINT type, SQLHANDLE h, SQLSMALLINT rec, SQLWCHAR *state, SQLINTEGER *native,
                                 SQLWCHAR *msg, SQLSMALLINT cap, SQLSMALLINT *len)
{
    char st[8] = "", buf[4096] = "";
    SQLSMALLINT n = 0;
    SQLRETURN rc;
    REAL(SQLGetDiagRec, SQLRETURN, (SQLSMALLINT, SQLHANDLE, SQLSMALLINT, SQLCHAR *, SQLINTEGER *, SQLCHAR *, SQLSMALLINT, SQLSMALLINT *));
    /* SQLite のドライバは読んだ診断を消すが、unixODBC は記録 1 を二度読む: 最後に読めた記録 1 を一度だけ返し直す */
    static __thread SQLHANDLE last_h;
    static __thread char last_st[8], last_buf[4096];
    static __thread SQLINTEGER last_native;
    SQLINTEGER nat = 0;
    rc = p_SQLGetDiagRec(type, h, rec, (SQLCHAR *)st, &nat, (SQLCHAR *)buf, sizeof buf, &n);
    if (rec == 1 && SQL_SUCCEEDED(rc)) {
        last_h = h; last_native = nat; strcpy(last_st, st); strcpy(last_buf, buf);
    } else if (rec == 1 && rc == SQL_NO_DATA && last_h == h && h) {
        rc = SQL_SUCCESS; nat = last_native; strcpy(st, last_st); strcpy(buf, last_buf); last_h = NULL;
    }
    if (native) *native = nat;
    if (SQL_SUCCEEDED(rc) && state) u2w(st, state, 6);
    return out_w(rc, buf, msg, cap, len, sizeof *len, 0);
}

SQLRETURN SQL_API SQLErrorW(SQLHENV henv, SQLHDBC hdbc, SQLHSTMT hstmt, SQLWCHAR *state, SQLINTEGER *native,
                            SQLWCHAR *msg, SQLSMALLINT cap, SQLSMALLINT *len)
{
    char st[8] = "", buf[4096] = "";
    SQLSMALLINT n = 0;
    SQLRETURN rc;
    REAL(SQLError, SQLRETURN, (SQLHENV, SQLHDBC, SQLHSTMT, SQLCHAR *, SQLINTEGER *, SQLCHAR *, SQLSMALLINT, SQLSMALLINT *));
    rc = p_SQLError(henv, hdbc, hstmt, (SQLCHAR *)st, native, (SQLCHAR *)buf, sizeof buf, &n);
    if (SQL_SUCCEEDED(rc) && state) u2w(st, state, 6);
    return out_w(rc, buf, msg, cap, len, sizeof *len, 0);
}

static int is_string_diag(SQLSMALLINT f)
{
    return f == SQL_DIAG_SQLSTATE || f == SQL_DIAG_MESSAGE_TEXT || f == SQL_DIAG_CLASS_ORIGIN || f == SQL_DIAG_SUBCLASS_ORIGIN
        || f == SQL_DIAG_CONNECTION_NAME || f == SQL_DIAG_SERVER_NAME || f == SQL_DIAG_DYNAMIC_FUNCTION;
}

SQLRETURN SQL_API SQLGetDiagFieldW(SQLSMALLINT type, SQLHANDLE h, SQLSMALLINT rec, SQLSMALLINT field, SQLPOINTER info,
                                   SQLSMALLINT cap, SQLSMALLINT *len)
{
    char buf[4096] = "";
    SQLSMALLINT n = 0;
    SQLRETURN rc;
    REAL(SQLGetDiagField, SQLRETURN, (SQLSMALLINT, SQLHANDLE, SQLSMALLINT, SQLSMALLINT, SQLPOINTER, SQLSMALLINT, SQLSMALLINT *));
    if (!is_string_diag(field)) return p_SQLGetDiagField(type, h, rec, field, info, cap, len);
    rc = p_SQLGetDiagField(type, h, rec, field, buf, sizeof buf, &n);
    return out_w(rc, buf, info, cap / (SQLSMALLINT)sizeof(SQLWCHAR), len, sizeof *len, 1);
}

/* ---- 結果の列 ---- */

static int is_string_desc(SQLUSMALLINT f)
{
    return f == SQL_DESC_BASE_COLUMN_NAME || f == SQL_DESC_BASE_TABLE_NAME || f == SQL_DESC_CATALOG_NAME
        || f == SQL_DESC_LABEL || f == SQL_DESC_LITERAL_PREFIX || f == SQL_DESC_LITERAL_SUFFIX
        || f == SQL_DESC_LOCAL_TYPE_NAME || f == SQL_DESC_NAME || f == SQL_DESC_SCHEMA_NAME
        || f == SQL_DESC_TABLE_NAME || f == SQL_DESC_TYPE_NAME || f == SQL_COLUMN_NAME;
}

SQLRETURN SQL_API SQLColAttributeW(SQLHSTMT hstmt, SQLUSMALLINT col, SQLUSMALLINT field, SQLPOINTER chars,
                                   SQLSMALLINT cap, SQLSMALLINT *len, SQLLEN *num)
{
    char buf[1024] = "";
    SQLSMALLINT n = 0;
    SQLRETURN rc;
    REAL(SQLColAttribute, SQLRETURN, (SQLHSTMT, SQLUSMALLINT, SQLUSMALLINT, SQLPOINTER, SQLSMALLINT, SQLSMALLINT *, SQLLEN *));
    if (!is_string_desc(field)) return p_SQLColAttribute(hstmt, col, field, chars, cap, len, num);
    rc = p_SQLColAttribute(hstmt, col, field, buf, sizeof buf, &n, num);
    return out_w(rc, buf, chars, cap / (SQLSMALLINT)sizeof(SQLWCHAR), len, sizeof *len, 1);
}

SQLRETURN SQL_API SQLColAttributesW(SQLHSTMT hstmt, SQLUSMALLINT col, SQLUSMALLINT field, SQLPOINTER chars,
                                    SQLSMALLINT cap, SQLSMALLINT *len, SQLLEN *num)
{
    return SQLColAttributeW(hstmt, col, field, chars, cap, len, num);
}

SQLRETURN SQL_API SQLDescribeColW(SQLHSTMT hstmt, SQLUSMALLINT col, SQLWCHAR *name, SQLSMALLINT cap, SQLSMALLINT *len,
                                  SQLSMALLINT *type, SQLULEN *size, SQLSMALLINT *digits, SQLSMALLINT *nullable)
{
    char buf[1024] = "";
    SQLSMALLINT n = 0;
    SQLRETURN rc;
    REAL(SQLDescribeCol, SQLRETURN, (SQLHSTMT, SQLUSMALLINT, SQLCHAR *, SQLSMALLINT, SQLSMALLINT *, SQLSMALLINT *, SQLULEN *, SQLSMALLINT *, SQLSMALLINT *));
    rc = p_SQLDescribeCol(hstmt, col, (SQLCHAR *)buf, sizeof buf, &n, type, size, digits, nullable);
    return out_w(rc, buf, name, cap, len, sizeof *len, 0);
}

SQLRETURN SQL_API SQLGetDescFieldW(SQLHDESC hdesc, SQLSMALLINT rec, SQLSMALLINT field, SQLPOINTER value, SQLINTEGER cap, SQLINTEGER *len)
{
    char buf[1024] = "";
    SQLINTEGER n = 0;
    SQLRETURN rc;
    REAL(SQLGetDescField, SQLRETURN, (SQLHDESC, SQLSMALLINT, SQLSMALLINT, SQLPOINTER, SQLINTEGER, SQLINTEGER *));
    if (!is_string_desc(field)) return p_SQLGetDescField(hdesc, rec, field, value, cap, len);
    rc = p_SQLGetDescField(hdesc, rec, field, buf, sizeof buf, &n);
    return out_w(rc, buf, value, cap / (SQLINTEGER)sizeof(SQLWCHAR), len, sizeof *len, 1);
}

SQLRETURN SQL_API SQLSetDescFieldW(SQLHDESC hdesc, SQLSMALLINT rec, SQLSMALLINT field, SQLPOINTER value, SQLINTEGER len)
{
    REAL(SQLSetDescField, SQLRETURN, (SQLHDESC, SQLSMALLINT, SQLSMALLINT, SQLPOINTER, SQLINTEGER));
    if (is_string_desc(field)) {
        char *s = w2u(value, len == SQL_NTS ? SQL_NTS : len / (SQLINTEGER)sizeof(SQLWCHAR));
        SQLRETURN rc = p_SQLSetDescField(hdesc, rec, field, s, SQL_NTS);
        free(s);
        return rc;
    }
    return p_SQLSetDescField(hdesc, rec, field, value, len);
}

SQLRETURN SQL_API SQLGetStmtAttrW(SQLHSTMT h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER cap, SQLINTEGER *len)
{
    REAL(SQLGetStmtAttr, SQLRETURN, (SQLHSTMT, SQLINTEGER, SQLPOINTER, SQLINTEGER, SQLINTEGER *));
    return p_SQLGetStmtAttr(h, a, v, cap, len);
}

SQLRETURN SQL_API SQLSetStmtAttrW(SQLHSTMT h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER len)
{
    REAL(SQLSetStmtAttr, SQLRETURN, (SQLHSTMT, SQLINTEGER, SQLPOINTER, SQLINTEGER));
    return p_SQLSetStmtAttr(h, a, v, len);
}

SQLRETURN SQL_API SQLGetCursorNameW(SQLHSTMT h, SQLWCHAR *name, SQLSMALLINT cap, SQLSMALLINT *len)
{
    char buf[256] = "";
    SQLSMALLINT n = 0;
    REAL(SQLGetCursorName, SQLRETURN, (SQLHSTMT, SQLCHAR *, SQLSMALLINT, SQLSMALLINT *));
    return out_w(p_SQLGetCursorName(h, (SQLCHAR *)buf, sizeof buf, &n), buf, name, cap, len, sizeof *len, 0);
}

SQLRETURN SQL_API SQLSetCursorNameW(SQLHSTMT h, SQLWCHAR *name, SQLSMALLINT len)
{
    char *s = w2u(name, len);
    SQLRETURN rc;
    REAL(SQLSetCursorName, SQLRETURN, (SQLHSTMT, SQLCHAR *, SQLSMALLINT));
    rc = p_SQLSetCursorName(h, (SQLCHAR *)s, SQL_NTS);
    free(s);
    return rc;
}

/* ---- カタログ関数 (名前の引数を UTF-8 にして渡す) ---- */

#define S SQLSMALLINT
#define C SQLCHAR *
#define U SQLUSMALLINT
#define SQLTables_ARGS (SQLHSTMT, C, S, C, S, C, S, C, S)
#define SQLColumns_ARGS (SQLHSTMT, C, S, C, S, C, S, C, S)
#define SQLPrimaryKeys_ARGS (SQLHSTMT, C, S, C, S, C, S)
#define SQLStatistics_ARGS (SQLHSTMT, C, S, C, S, C, S, U, U)
#define SQLSpecialColumns_ARGS (SQLHSTMT, U, C, S, C, S, C, S, U, U)
#define SQLProcedures_ARGS (SQLHSTMT, C, S, C, S, C, S)
#define SQLProcedureColumns_ARGS (SQLHSTMT, C, S, C, S, C, S, C, S)
#define SQLForeignKeys_ARGS (SQLHSTMT, C, S, C, S, C, S, C, S, C, S, C, S)
#define SQLTablePrivileges_ARGS (SQLHSTMT, C, S, C, S, C, S)
#define SQLColumnPrivileges_ARGS (SQLHSTMT, C, S, C, S, C, S, C, S)
#define A(i) (SQLCHAR *)u[i], (SQLSMALLINT)(u[i] ? SQL_NTS : 0)
#define CATALOG_W(name, nargs, wparams, conv, args) \
    SQLRETURN SQL_API name##W wparams { \
        char *u[nargs]; int i; SQLRETURN rc; conv; \
        REAL(name, SQLRETURN, name##_ARGS); \
        rc = p_##name args; \
        for (i = 0; i < nargs; i++) free(u[i]); \
        return rc; }

CATALOG_W(SQLTables, 4, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *t, SQLSMALLINT tl, SQLWCHAR *y, SQLSMALLINT yl),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(t, tl), u[3] = w2u(y, yl)), (h, A(0), A(1), A(2), A(3)))
CATALOG_W(SQLColumns, 4, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *t, SQLSMALLINT tl, SQLWCHAR *n, SQLSMALLINT nl),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(t, tl), u[3] = w2u(n, nl)), (h, A(0), A(1), A(2), A(3)))
CATALOG_W(SQLPrimaryKeys, 3, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *t, SQLSMALLINT tl),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(t, tl)), (h, A(0), A(1), A(2)))
CATALOG_W(SQLStatistics, 3, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *t, SQLSMALLINT tl, SQLUSMALLINT uq, SQLUSMALLINT rs),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(t, tl)), (h, A(0), A(1), A(2), uq, rs))
CATALOG_W(SQLSpecialColumns, 3, (SQLHSTMT h, SQLUSMALLINT id, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *t, SQLSMALLINT tl, SQLUSMALLINT sc, SQLUSMALLINT nu),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(t, tl)), (h, id, A(0), A(1), A(2), sc, nu))
CATALOG_W(SQLProcedures, 3, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *p, SQLSMALLINT pl),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(p, pl)), (h, A(0), A(1), A(2)))
CATALOG_W(SQLProcedureColumns, 4, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *p, SQLSMALLINT pl, SQLWCHAR *n, SQLSMALLINT nl),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(p, pl), u[3] = w2u(n, nl)), (h, A(0), A(1), A(2), A(3)))
CATALOG_W(SQLForeignKeys, 6, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *t, SQLSMALLINT tl, SQLWCHAR *fc, SQLSMALLINT fcl, SQLWCHAR *fs, SQLSMALLINT fsl, SQLWCHAR *ft, SQLSMALLINT ftl),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(t, tl), u[3] = w2u(fc, fcl), u[4] = w2u(fs, fsl), u[5] = w2u(ft, ftl)), (h, A(0), A(1), A(2), A(3), A(4), A(5)))
CATALOG_W(SQLTablePrivileges, 3, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *t, SQLSMALLINT tl),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(t, tl)), (h, A(0), A(1), A(2)))
CATALOG_W(SQLColumnPrivileges, 4, (SQLHSTMT h, SQLWCHAR *c, SQLSMALLINT cl, SQLWCHAR *s, SQLSMALLINT sl, SQLWCHAR *t, SQLSMALLINT tl, SQLWCHAR *n, SQLSMALLINT nl),
          (u[0] = w2u(c, cl), u[1] = w2u(s, sl), u[2] = w2u(t, tl), u[3] = w2u(n, nl)), (h, A(0), A(1), A(2), A(3)))

#undef S
#undef C
#undef U

/* ---- そのまま渡す関数 ---- */

FWD(SQLAllocEnv, (SQLHENV *e), (e))
FWD(SQLAllocConnect, (SQLHENV e, SQLHDBC *c), (e, c))
FWD(SQLFreeEnv, (SQLHENV e), (e))
FWD(SQLSetEnvAttr, (SQLHENV e, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l), (e, a, v, l))
FWD(SQLGetEnvAttr, (SQLHENV e, SQLINTEGER a, SQLPOINTER v, SQLINTEGER c, SQLINTEGER *l), (e, a, v, c, l))
FWD(SQLSetConnectAttr, (SQLHDBC c, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l), (c, a, v, l))
FWD(SQLSetConnectOption, (SQLHDBC c, SQLUSMALLINT o, SQLULEN v), (c, o, v))
FWD(SQLGetConnectOption, (SQLHDBC c, SQLUSMALLINT o, SQLPOINTER v), (c, o, v))
FWD(SQLSetStmtAttr, (SQLHSTMT s, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l), (s, a, v, l))
FWD(SQLGetStmtAttr, (SQLHSTMT s, SQLINTEGER a, SQLPOINTER v, SQLINTEGER c, SQLINTEGER *l), (s, a, v, c, l))
FWD(SQLSetStmtOption, (SQLHSTMT s, SQLUSMALLINT o, SQLULEN v), (s, o, v))
FWD(SQLGetStmtOption, (SQLHSTMT s, SQLUSMALLINT o, SQLPOINTER v), (s, o, v))
FWD(SQLGetFunctions, (SQLHDBC c, SQLUSMALLINT f, SQLUSMALLINT *s), (c, f, s))
FWD(SQLGetTypeInfo, (SQLHSTMT s, SQLSMALLINT t), (s, t))
FWD(SQLGetTypeInfoW, (SQLHSTMT s, SQLSMALLINT t), (s, t))
FWD(SQLFetch, (SQLHSTMT s), (s))
FWD(SQLFetchScroll, (SQLHSTMT s, SQLSMALLINT o, SQLLEN f), (s, o, f))
FWD(SQLExtendedFetch, (SQLHSTMT s, SQLUSMALLINT o, SQLLEN f, SQLULEN *n, SQLUSMALLINT *st), (s, o, f, n, st))
FWD(SQLGetData, (SQLHSTMT s, SQLUSMALLINT c, SQLSMALLINT t, SQLPOINTER v, SQLLEN b, SQLLEN *i), (s, c, t, v, b, i))
FWD(SQLBindCol, (SQLHSTMT s, SQLUSMALLINT c, SQLSMALLINT t, SQLPOINTER v, SQLLEN b, SQLLEN *i), (s, c, t, v, b, i))
FWD(SQLBindParam, (SQLHSTMT s, SQLUSMALLINT n, SQLSMALLINT ct, SQLSMALLINT st, SQLULEN cs, SQLSMALLINT d, SQLPOINTER v, SQLLEN *i), (s, n, ct, st, cs, d, v, i))
FWD(SQLSetParam, (SQLHSTMT s, SQLUSMALLINT n, SQLSMALLINT ct, SQLSMALLINT st, SQLULEN cs, SQLSMALLINT d, SQLPOINTER v, SQLLEN *i), (s, n, ct, st, cs, d, v, i))
FWD(SQLDescribeParam, (SQLHSTMT s, SQLUSMALLINT n, SQLSMALLINT *t, SQLULEN *cs, SQLSMALLINT *d, SQLSMALLINT *nu), (s, n, t, cs, d, nu))
FWD(SQLNumParams, (SQLHSTMT s, SQLSMALLINT *n), (s, n))
FWD(SQLParamData, (SQLHSTMT s, SQLPOINTER *v), (s, v))
FWD(SQLPutData, (SQLHSTMT s, SQLPOINTER v, SQLLEN l), (s, v, l))
FWD(SQLParamOptions, (SQLHSTMT s, SQLULEN c, SQLULEN *r), (s, c, r))
FWD(SQLNumResultCols, (SQLHSTMT s, SQLSMALLINT *n), (s, n))
FWD(SQLRowCount, (SQLHSTMT s, SQLLEN *n), (s, n))
FWD(SQLMoreResults, (SQLHSTMT s), (s))
FWD(SQLCloseCursor, (SQLHSTMT s), (s))
FWD(SQLCancel, (SQLHSTMT s), (s))
FWD(SQLEndTran, (SQLSMALLINT t, SQLHANDLE h, SQLSMALLINT c), (t, h, c))
FWD(SQLTransact, (SQLHENV e, SQLHDBC c, SQLUSMALLINT t), (e, c, t))
FWD(SQLColAttribute, (SQLHSTMT s, SQLUSMALLINT c, SQLUSMALLINT f, SQLPOINTER ch, SQLSMALLINT cap, SQLSMALLINT *l, SQLLEN *n), (s, c, f, ch, cap, l, n))
FWD(SQLColAttributes, (SQLHSTMT s, SQLUSMALLINT c, SQLUSMALLINT f, SQLPOINTER ch, SQLSMALLINT cap, SQLSMALLINT *l, SQLLEN *n), (s, c, f, ch, cap, l, n))
FWD(SQLDescribeCol, (SQLHSTMT s, SQLUSMALLINT c, SQLCHAR *n, SQLSMALLINT cap, SQLSMALLINT *l, SQLSMALLINT *t, SQLULEN *sz, SQLSMALLINT *d, SQLSMALLINT *nu), (s, c, n, cap, l, t, sz, d, nu))
FWD(SQLGetDiagRec, (SQLSMALLINT t, SQLHANDLE h, SQLSMALLINT r, SQLCHAR *st, SQLINTEGER *n, SQLCHAR *m, SQLSMALLINT cap, SQLSMALLINT *l), (t, h, r, st, n, m, cap, l))
FWD(SQLGetDiagField, (SQLSMALLINT t, SQLHANDLE h, SQLSMALLINT r, SQLSMALLINT f, SQLPOINTER v, SQLSMALLINT cap, SQLSMALLINT *l), (t, h, r, f, v, cap, l))
FWD(SQLError, (SQLHENV e, SQLHDBC c, SQLHSTMT s, SQLCHAR *st, SQLINTEGER *n, SQLCHAR *m, SQLSMALLINT cap, SQLSMALLINT *l), (e, c, s, st, n, m, cap, l))
FWD(SQLGetDescField, (SQLHDESC d, SQLSMALLINT r, SQLSMALLINT f, SQLPOINTER v, SQLINTEGER cap, SQLINTEGER *l), (d, r, f, v, cap, l))
FWD(SQLSetDescField, (SQLHDESC d, SQLSMALLINT r, SQLSMALLINT f, SQLPOINTER v, SQLINTEGER l), (d, r, f, v, l))
FWD(SQLGetDescRec, (SQLHDESC d, SQLSMALLINT r, SQLCHAR *n, SQLSMALLINT cap, SQLSMALLINT *l, SQLSMALLINT *t, SQLSMALLINT *st, SQLLEN *len, SQLSMALLINT *p, SQLSMALLINT *sc, SQLSMALLINT *nu), (d, r, n, cap, l, t, st, len, p, sc, nu))
FWD(SQLSetDescRec, (SQLHDESC d, SQLSMALLINT r, SQLSMALLINT t, SQLSMALLINT st, SQLLEN len, SQLSMALLINT p, SQLSMALLINT sc, SQLPOINTER v, SQLLEN *sl, SQLLEN *i), (d, r, t, st, len, p, sc, v, sl, i))
FWD(SQLCopyDesc, (SQLHDESC s, SQLHDESC t), (s, t))
FWD(SQLGetCursorName, (SQLHSTMT s, SQLCHAR *n, SQLSMALLINT cap, SQLSMALLINT *l), (s, n, cap, l))
FWD(SQLSetCursorName, (SQLHSTMT s, SQLCHAR *n, SQLSMALLINT l), (s, n, l))
FWD(SQLSetPos, (SQLHSTMT s, SQLSETPOSIROW r, SQLUSMALLINT o, SQLUSMALLINT l), (s, r, o, l))
FWD(SQLBulkOperations, (SQLHSTMT s, SQLSMALLINT o), (s, o))
FWD(SQLSetScrollOptions, (SQLHSTMT s, SQLUSMALLINT c, SQLLEN k, SQLUSMALLINT r), (s, c, k, r))
FWD(SQLTables, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl, SQLCHAR *y, SQLSMALLINT yl), (s, c, cl, sc, sl, t, tl, y, yl))
FWD(SQLColumns, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl, SQLCHAR *n, SQLSMALLINT nl), (s, c, cl, sc, sl, t, tl, n, nl))
FWD(SQLPrimaryKeys, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl), (s, c, cl, sc, sl, t, tl))
FWD(SQLStatistics, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl, SQLUSMALLINT u, SQLUSMALLINT r), (s, c, cl, sc, sl, t, tl, u, r))
FWD(SQLSpecialColumns, (SQLHSTMT s, SQLUSMALLINT i, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl, SQLUSMALLINT p, SQLUSMALLINT n), (s, i, c, cl, sc, sl, t, tl, p, n))
FWD(SQLForeignKeys, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl, SQLCHAR *fc, SQLSMALLINT fcl, SQLCHAR *fs, SQLSMALLINT fsl, SQLCHAR *ft, SQLSMALLINT ftl), (s, c, cl, sc, sl, t, tl, fc, fcl, fs, fsl, ft, ftl))
FWD(SQLProcedures, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *p, SQLSMALLINT pl), (s, c, cl, sc, sl, p, pl))
FWD(SQLProcedureColumns, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *p, SQLSMALLINT pl, SQLCHAR *n, SQLSMALLINT nl), (s, c, cl, sc, sl, p, pl, n, nl))
FWD(SQLTablePrivileges, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl), (s, c, cl, sc, sl, t, tl))
FWD(SQLColumnPrivileges, (SQLHSTMT s, SQLCHAR *c, SQLSMALLINT cl, SQLCHAR *sc, SQLSMALLINT sl, SQLCHAR *t, SQLSMALLINT tl, SQLCHAR *n, SQLSMALLINT nl), (s, c, cl, sc, sl, t, tl, n, nl))
