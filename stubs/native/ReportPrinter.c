/*
 * ReportPrinter.dll の代替 (stand-in): 帳票の描画と印刷はしない (プリンタとレンダラは作り直さない)。
 * 渡されたファイルを out/Spool/<プリンタ名>_<日時>_<print|preview>/ にコピーして 0 を返す。
 * 渡されたファイルが無いとき・コピーできないときは ErrCode とメッセージを入れて 0 以外を返す。
 *   ReportPrintXcp(CapXMLFile, PrintMode, PrintName, &ErrCode, ErrMessage)   (025_VALDARIX)
 *   ReportPrint(XMLFile, CSVFile, PrintMode, PrintName, &ErrCode, ErrMessage)  (029_NEL30)
 * PrintMode: 0 印刷、1 プレビュー。ファイル名の '\' は '/' にする (MONO_IOMAP はネイティブコードに届かない)。
 * Mono は Ansi の文字列を UTF-8 で渡し、StringBuilder も UTF-8 で読み戻す。
 * ビルド: layout/Layout.csproj が out/libReportPrinter.so にする。
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdio.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <time.h>

#define ERR_NOT_FOUND 2
#define ERR_SPOOL 29
#define MSG_MAX 512

static void unix_path(char *dst, size_t n, const char *src)
{
    snprintf(dst, n, "%s", src ? src : "");
    for (; *dst; dst++)
        if (*dst == '\\') *dst = '/';
}

static int fail(int code, int *err, char *msg, const char *text, const char *file)
{
    if (err) *err = code;
    if (msg) snprintf(msg, MSG_MAX, "%s「%s」", text, file ? file : "");
    return -1;
}

/* スプールフォルダ: このライブラリのあるフォルダ (out/) の Spool の下 */
static int make_spool(char *dir, size_t n, int mode, const char *printer)
{
    Dl_info info;
    struct timeval tv;
    struct tm tm;
    char name[256], *slash, *p;

    if (!dladdr((void *)make_spool, &info) || !info.dli_fname) return -1;
    snprintf(dir, n, "%s", info.dli_fname);
    slash = strrchr(dir, '/');
    strcpy(slash ? slash + 1 : dir, "Spool");
    if (mkdir(dir, 0777) != 0 && errno != EEXIST) return -1;

    snprintf(name, sizeof(name), "%s", printer && *printer ? printer : "default");
    for (p = name; *p; p++)
        if (*p == '/' || *p == '\\' || *p == ':') *p = '_';
    gettimeofday(&tv, NULL);
    localtime_r(&tv.tv_sec, &tm);
    snprintf(dir + strlen(dir), n - strlen(dir), "/%s_%04d%02d%02d%02d%02d%02d%06ld_%s", name,
             tm.tm_year + 1900, tm.tm_mon + 1, tm.tm_mday, tm.tm_hour, tm.tm_min, tm.tm_sec,
             (long)tv.tv_usec, mode == 1 ? "preview" : "print");
    return mkdir(dir, 0777);
}

static int copy_into(const char *dir, const char *src)
{
    char dst[4096];
    const char *base = strrchr(src, '/');
    char buf[65536];
    size_t k;
    FILE *in, *out;
    int rc = 0;

    snprintf(dst, sizeof(dst), "%s/%s", dir, base ? base + 1 : src);
    if (!(in = fopen(src, "rb"))) return -1;
    if (!(out = fopen(dst, "wb"))) { fclose(in); return -1; }
    while ((k = fread(buf, 1, sizeof(buf), in)) > 0)
        if (fwrite(buf, 1, k, out) != k) { rc = -1; break; }
    fclose(in);
    if (fclose(out) != 0) rc = -1;
    return rc;
}

/* files: 印刷するファイル (NULL で終わる)。すべて在るときだけスプールする */
static int spool(const char **files, int mode, const char *printer, int *err, char *msg)
{
    char path[4][4096], dir[4096];
    struct stat st;
    int i;

    for (i = 0; files[i]; i++) {
        unix_path(path[i], sizeof(path[i]), files[i]);
        if (stat(path[i], &st) != 0 || !S_ISREG(st.st_mode))
            return fail(ERR_NOT_FOUND, err, msg, "印刷するファイルが存在しません。", files[i]);
    }
    if (make_spool(dir, sizeof(dir), mode, printer) != 0)
        return fail(ERR_SPOOL, err, msg, "スプールフォルダを作成できません。", dir);
    for (i = 0; files[i]; i++)
        if (copy_into(dir, path[i]) != 0)
            return fail(ERR_SPOOL, err, msg, "スプールに書き込めません。", files[i]);
    if (err) *err = 0;
    if (msg) *msg = '\0';
    return 0;
}

int ReportPrintXcp(const char *CapXMLFile, int PrintMode, const char *PrintName, int *ErrCode, char *ErrMessage)
{
    const char *files[] = { CapXMLFile ? CapXMLFile : "", NULL };
    return spool(files, PrintMode, PrintName, ErrCode, ErrMessage);
}

int ReportPrint(const char *XMLFile, const char *CSVFile, int PrintMode, const char *PrintName, int *ErrCode, char *ErrMessage)
{
    const char *files[] = { XMLFile ? XMLFile : "", CSVFile ? CSVFile : "", NULL };
    return spool(files, PrintMode, PrintName, ErrCode, ErrMessage);
}
