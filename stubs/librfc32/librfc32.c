/*
 * Stand-in for SAP's classic RFC library (librfc32) and for the SAP system behind it, which can't
 * be had. It exports only the functions that QUALERA.SAP.RFC calls, with the signatures that
 * Win32.NativeMethods.vb declares. The "SAP system" is an SQLite database built from sap.sql beside
 * this file: logons are checked against its users, tables are read from it, and the function
 * modules that it lists in TFDIR run here in C, on the values the caller sends.
 *
 * Settings (environment): RFC_STUB_DB, the database file (default sap.db beside librfc32.so; built
 * from RFC_STUB_SQL, default sap.sql beside librfc32.so, when missing). The registered-server side
 * plays the gateway itself: RfcAcceptExt listens on 127.0.0.1, port 3300 + NN for service sapgwNN.
 */
#define _GNU_SOURCE
#include <arpa/inet.h>
#include <ctype.h>
#include <dlfcn.h>
#include <libgen.h>
#include <netdb.h>
#include <pthread.h>
#include <sqlite3.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/select.h>
#include <sys/socket.h>
#include <time.h>
#include <unistd.h>

enum { RFC_OK, RFC_FAILURE, RFC_EXCEPTION, RFC_SYS_EXCEPTION, RFC_CALL, RFC_INTERNAL_COM, RFC_CLOSED,
       RFC_RETRY, RFC_INVALID_HANDLE = 18, RFC_INVALID_PARAMETER = 19, RFC_CANCELED = 20 };
enum { GRP_COMMUNICATION = 102, GRP_LOGON_FAILURE = 103, GRP_SYSTEM_FAILURE = 104,
       GRP_APPLICATION_EXCEPTION = 105, GRP_RESOURCE = 106 };
#define TYPE_HANDLE_BASE 1000
#define MAXCONN 64

typedef struct {
    char dest[65], own_host[101], partner_host[101], systnr[3], sysid[9], client[4], user[13], language[2],
        trace, iso_language[3], own_codepage[5], partner_codepage[5], rfc_role, own_type, own_rel[5],
        partner_type, partner_rel[5], kernel_rel[5], cpic_convid[9], password_state, own_codepage_pcs[5],
        pcs[2], real_partner_codepage[5], progname[41], reserve[161];
} RFC_ATTRIBUTES;

typedef struct { int group; char key[33]; char message[513]; } RFC_ERROR_INFO_EX;
typedef struct { const char *name; int type, length, decimals, offset; } RFC_TYPE_ELEMENT2;
typedef int (*RFC_ONCALL)(int handle);

/* An internal table: lines of reclen bytes. */
typedef struct { char name[31]; int reclen, count, cap; unsigned char **lines; } itab_t;

typedef struct { char name[31]; int type, len; void *ptr; int own; } par_t;
typedef struct { char name[31]; int type, len; itab_t *it; } tabpar_t;
typedef struct { int nexp, nimp, ntab; par_t *exp, *imp; tabpar_t *tab; } space_t;

/* A field of a dictionary layout. */
typedef struct { char name[31]; char type; int leng, intlen, dec, offset; } fld_t;
typedef struct { int n, len; fld_t f[64]; } layout_t;

/* A value the called function hands back: text, converted to the receiver's type, or raw bytes. */
typedef struct { char name[31]; int raw, len; char *data; } out_t;

typedef struct {
    int used, server, failed;
    sqlite3 *db;
    int in_luw;
    char client[4], user[13], lang[2], host[101];
    RFC_ATTRIBUTES attr;
    int nout;
    out_t out[32];
    char exception[64];
    /* registered server */
    int listen_fd, call_fd;
    char progid[65], function[31];
    int nreq;
    char *req_name[32], *req_value[32];
} conn_t;

static conn_t conns[MAXCONN];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static __thread RFC_ERROR_INFO_EX last_error;
static char type_names[256][31];
static int type_count;
static struct { char name[31]; RFC_ONCALL fn; } installed[64];
static int installed_count;

static void set_error(int group, const char *key, const char *fmt, ...) {
    va_list ap;
    memset(&last_error, 0, sizeof last_error);
    last_error.group = group;
    snprintf(last_error.key, sizeof last_error.key, "%s", key);
    va_start(ap, fmt);
    vsnprintf(last_error.message, sizeof last_error.message, fmt, ap);
    va_end(ap);
}

static conn_t *get_conn(int h) { return (h > 0 && h <= MAXCONN && conns[h - 1].used) ? &conns[h - 1] : NULL; }

static void copy_name(char *dst, const char *src, int len) {
    int n = len < 0 ? (int)strlen(src) : len;
    if (n > 30) n = 30;
    memcpy(dst, src, n);
    dst[n] = 0;
    while (n > 0 && dst[n - 1] == ' ') dst[--n] = 0;
    for (char *p = dst; *p; p++) *p = toupper((unsigned char)*p);
}

/* ---------------------------------------------------------------- internal tables */

void *ItCreate(const char *name, int reclen, int occurs, int mem) {
    itab_t *it = calloc(1, sizeof *it);
    copy_name(it->name, name ? name : "", -1);
    it->reclen = reclen;
    return it;
}

int ItFill(itab_t *it) { return it ? it->count : 0; }

void *ItGetLine(itab_t *it, int line) { return (it && line >= 1 && line <= it->count) ? it->lines[line - 1] : NULL; }

void *ItGupLine(itab_t *it, int line) { return ItGetLine(it, line); }

void *ItAppLine(itab_t *it) {
    if (!it) return NULL;
    if (it->count == it->cap) {
        it->cap = it->cap ? it->cap * 2 : 16;
        it->lines = realloc(it->lines, it->cap * sizeof *it->lines);
    }
    it->lines[it->count] = calloc(1, it->reclen + 1);
    return it->lines[it->count++];
}

int ItDelLine(itab_t *it, int line) {
    if (!it || line < 1 || line > it->count) return 1;
    free(it->lines[line - 1]);
    memmove(&it->lines[line - 1], &it->lines[line], (it->count - line) * sizeof *it->lines);
    it->count--;
    return 0;
}

int ItFree(itab_t *it) {
    if (!it) return 1;
    for (int i = 0; i < it->count; i++) free(it->lines[i]);
    it->count = 0;
    return 0;
}

int ItDelete(itab_t *it) {
    if (!it) return 1;
    ItFree(it);
    free(it->lines);
    free(it);
    return 0;
}

/* Copies line number line of it to dest. */
int ItCpyLine(itab_t *it, int line, void *dest) {
    void *src = ItGetLine(it, line);
    if (!src || !dest) return 1;
    memcpy(dest, src, it->reclen);
    return 0;
}

/* ---------------------------------------------------------------- packed numbers */

/* Packs text such as "-12.5" with *decimals decimals into len bytes; 2 when it does not fit. */
int RfcConvertCharToBcd(const char *in, int inlen, int *decimals, unsigned char *out, int len) {
    char digits[80] = "", frac[40] = "";
    int neg = 0, nd = 0, nf = 0, seen_point = 0, dec = decimals ? *decimals : 0;
    for (int i = 0; i < inlen && in[i]; i++) {
        char c = in[i];
        if (c == '-') neg = 1;
        else if (c == '.' || c == ',') seen_point = 1;
        else if (isdigit((unsigned char)c)) {
            if (seen_point) { if (nf < 39) frac[nf++] = c; }
            else if (nd < 79) digits[nd++] = c;
        }
    }
    char all[128];
    int n = 0;
    for (int i = 0; i < nd; i++) all[n++] = digits[i];
    for (int i = 0; i < dec; i++) all[n++] = i < nf ? frac[i] : '0';
    int capacity = len * 2 - 1, lead = 0;
    while (lead < n - 1 && all[lead] == '0') lead++;
    if (n - lead > capacity) return 2;
    memset(out, 0, len);
    int nib = len * 2 - 2;
    for (int i = n - 1; i >= lead && nib >= 0; i--, nib--) {
        int d = all[i] - '0';
        out[nib / 2] |= (nib % 2) ? d : d << 4;
    }
    out[len - 1] = (out[len - 1] & 0xF0) | (neg ? 0x0D : 0x0C);
    return 0;
}

int RfcConvertBcdToChar(const unsigned char *in, int inlen, int decimals, char *out, int outlen) {
    char d[80];
    int n = 0;
    for (int i = 0; i < inlen * 2 - 1; i++) d[n++] = '0' + ((i % 2) ? in[i / 2] & 0x0F : in[i / 2] >> 4);
    int neg = (in[inlen - 1] & 0x0F) == 0x0D;
    char buf[100];
    int k = 0, intdigits = n - decimals, start = 0;
    while (start < intdigits - 1 && d[start] == '0') start++;
    if (neg) buf[k++] = '-';
    for (int i = start; i < intdigits; i++) buf[k++] = d[i];
    if (intdigits <= 0) buf[k++] = '0';
    if (decimals > 0) {
        buf[k++] = '.';
        for (int i = n - decimals; i < n; i++) buf[k++] = i < 0 ? '0' : d[i];
    }
    buf[k] = 0;
    if (k >= outlen) return 2;
    strcpy(out, buf);
    return 0;
}

/* ---------------------------------------------------------------- values and types */

/* ABAP type letter of an RFC type code. */
static char type_letter(int type) {
    static const char letters[] = "CDPTX?NFIsb";
    return (type >= 0 && type <= 10) ? letters[type] : 'u';
}

static int intlen_of(char type, int leng) {
    switch (type) {
    case 'D': return 8;
    case 'T': return 6;
    case 'P': return leng / 2 + 1;
    case 'I': return 4;
    case 'F': return 8;
    case 's': return 2;
    case 'b': return 1;
    default: return leng;
    }
}

static int align_of(char type) { return type == 'I' ? 4 : type == 'F' ? 8 : type == 's' ? 2 : 1; }

/* Length of a value's character form, as the read-table function delivers it. */
static int char_len(const fld_t *f) {
    switch (f->type) {
    case 'P': return f->leng + 2;
    case 'I': return 11;
    case 'F': return 24;
    case 'X': return f->intlen * 2;
    case 's': return 6;
    case 'b': return 3;
    default: return f->leng;
    }
}

static void rtrim(char *s) { for (int n = strlen(s); n > 0 && s[n - 1] == ' '; ) s[--n] = 0; }

/* Writes the value given as text into len bytes at p, in the form of type. */
static void put_value(char type, unsigned char *p, int len, int dec, const char *txt) {
    char buf[600];
    int n;
    if (!txt) txt = "";
    switch (type) {
    case 'I': { int v = atoi(txt); memcpy(p, &v, 4); break; }
    case 's': { short v = (short)atoi(txt); memcpy(p, &v, 2); break; }
    case 'b': p[0] = (unsigned char)atoi(txt); break;
    case 'F': { double v = atof(txt); memcpy(p, &v, 8); break; }
    case 'P': RfcConvertCharToBcd(txt, strlen(txt), &dec, p, len); break;
    case 'X':
        memset(p, 0, len);
        for (int i = 0; i < len && txt[2 * i] && txt[2 * i + 1]; i++) {
            char h[3] = { txt[2 * i], txt[2 * i + 1], 0 };
            p[i] = (unsigned char)strtol(h, NULL, 16);
        }
        break;
    case 'N':
        snprintf(buf, sizeof buf, "%s", txt);
        rtrim(buf);
        n = strlen(buf);
        memset(p, '0', len);
        if (n > len) memcpy(p, buf + n - len, len); else memcpy(p + len - n, buf, n);
        break;
    default:
        n = strlen(txt);
        memset(p, ' ', len);
        memcpy(p, txt, n < len ? n : len);
    }
}

/* Reads len bytes at p, in the form of type, as text. */
static void get_value(char type, const unsigned char *p, int len, int dec, char *out, int outlen) {
    switch (type) {
    case 'I': { int v; memcpy(&v, p, 4); snprintf(out, outlen, "%d", v); break; }
    case 's': { short v; memcpy(&v, p, 2); snprintf(out, outlen, "%d", v); break; }
    case 'b': snprintf(out, outlen, "%d", p[0]); break;
    case 'F': { double v; memcpy(&v, p, 8); snprintf(out, outlen, "%.16E", v); break; }
    case 'P': RfcConvertBcdToChar(p, len, dec, out, outlen); break;
    case 'X':
        out[0] = 0;
        for (int i = 0; i < len && 2 * i + 2 < outlen; i++) sprintf(out + 2 * i, "%02X", p[i]);
        break;
    default: {
        int n = len < outlen - 1 ? len : outlen - 1;
        memcpy(out, p, n);
        out[n] = 0;
        for (int i = 0; i < n; i++) if (!out[i]) out[i] = ' ';
        rtrim(out);
    }
    }
}

/* ---------------------------------------------------------------- the SAP system's database */

static int file_exists(const char *path) { return access(path, F_OK) == 0; }

static void beside_library(const char *file, char *out, int outlen) {
    Dl_info info;
    char path[1024] = ".";
    if (dladdr((void *)&beside_library, &info) && info.dli_fname) snprintf(path, sizeof path, "%s", info.dli_fname);
    snprintf(out, outlen, "%s/%s", dirname(path), file);
}

static sqlite3 *open_db(void) {
    char path[1024], script[1024];
    const char *env = getenv("RFC_STUB_DB");
    if (env && *env) snprintf(path, sizeof path, "%s", env); else beside_library("sap.db", path, sizeof path);
    int create = !file_exists(path);
    sqlite3 *db;
    if (sqlite3_open(path, &db) != SQLITE_OK) return NULL;
    sqlite3_busy_timeout(db, 5000);
    sqlite3_exec(db, "PRAGMA case_sensitive_like = ON", NULL, NULL, NULL); /* as SAP's LIKE */
    if (create) {
        env = getenv("RFC_STUB_SQL");
        if (env && *env) snprintf(script, sizeof script, "%s", env); else beside_library("sap.sql", script, sizeof script);
        FILE *f = fopen(script, "rb");
        char *sql = NULL, *err = NULL;
        long n = 0;
        if (f) {
            fseek(f, 0, SEEK_END);
            n = ftell(f);
            rewind(f);
            sql = calloc(1, n + 1);
            n = fread(sql, 1, n, f);
            fclose(f);
        }
        if (!sql || sqlite3_exec(db, sql, NULL, NULL, &err) != SQLITE_OK) {
            sqlite3_free(err);
            free(sql);
            sqlite3_close(db);
            remove(path);
            return NULL;
        }
        free(sql);
    }
    return db;
}

static sqlite3_stmt *prepare(sqlite3 *db, const char *sql) {
    sqlite3_stmt *st = NULL;
    sqlite3_prepare_v2(db, sql, -1, &st, NULL);
    return st;
}

static const char *col_text(sqlite3_stmt *st, int i) {
    const char *t = (const char *)sqlite3_column_text(st, i);
    return t ? t : "";
}

/* Reads a table's or structure's fields from the dictionary; 0 when it has none. */
static int load_layout(sqlite3 *db, const char *name, layout_t *lay) {
    sqlite3_stmt *st = prepare(db, "SELECT FIELDNAME, INTTYPE, LENG, DECIMALS FROM DD03L WHERE TABNAME = ? ORDER BY POSITION");
    lay->n = lay->len = 0;
    if (!st) return 0;
    sqlite3_bind_text(st, 1, name, -1, SQLITE_TRANSIENT);
    while (sqlite3_step(st) == SQLITE_ROW && lay->n < 64) {
        fld_t *f = &lay->f[lay->n++];
        snprintf(f->name, sizeof f->name, "%s", col_text(st, 0));
        f->type = col_text(st, 1)[0];
        f->leng = sqlite3_column_int(st, 2);
        f->dec = sqlite3_column_int(st, 3);
        f->intlen = intlen_of(f->type, f->leng);
        int a = align_of(f->type);
        f->offset = (lay->len + a - 1) / a * a;
        lay->len = f->offset + f->intlen;
    }
    sqlite3_finalize(st);
    return lay->n;
}

static const fld_t *find_field(const layout_t *lay, const char *name) {
    for (int i = 0; i < lay->n; i++) if (!strcasecmp(lay->f[i].name, name)) return &lay->f[i];
    return NULL;
}

static void row_put(const layout_t *lay, unsigned char *row, const char *name, const char *txt) {
    const fld_t *f = find_field(lay, name);
    if (f) put_value(f->type, row + f->offset, f->intlen, f->dec, txt);
}

static void row_get(const layout_t *lay, const unsigned char *row, const char *name, char *out, int outlen) {
    const fld_t *f = find_field(lay, name);
    out[0] = 0;
    if (f) get_value(f->type, row + f->offset, f->intlen, f->dec, out, outlen);
}

/* Appends a row whose fields take the statement's columns of the same names. */
static unsigned char *append_from_stmt(itab_t *it, const layout_t *lay, sqlite3_stmt *st) {
    unsigned char *row = ItAppLine(it);
    for (int i = 0; i < lay->n; i++) put_value(lay->f[i].type, row + lay->f[i].offset, lay->f[i].intlen, lay->f[i].dec, "");
    for (int c = 0; c < sqlite3_column_count(st); c++) row_put(lay, row, sqlite3_column_name(st, c), col_text(st, c));
    return row;
}

/* ---------------------------------------------------------------- parameter spaces */

void *RfcAllocParamSpace(int nexp, int nimp, int ntab) {
    space_t *s = calloc(1, sizeof *s);
    s->nexp = nexp; s->nimp = nimp; s->ntab = ntab;
    s->exp = calloc(nexp + 1, sizeof *s->exp);
    s->imp = calloc(nimp + 1, sizeof *s->imp);
    s->tab = calloc(ntab + 1, sizeof *s->tab);
    return s;
}

int RfcFreeParamSpace(space_t *s) {
    if (!s) return RFC_INVALID_PARAMETER;
    for (int i = 0; i < s->nimp; i++) if (s->imp[i].own) free(s->imp[i].ptr);
    free(s->exp); free(s->imp); free(s->tab); free(s);
    return RFC_OK;
}

int RfcAddExportParam(space_t *s, int pos, const char *name, int namelen, int type, int len, void *ptr) {
    if (!s || pos < 0 || pos >= s->nexp) return RFC_INVALID_PARAMETER;
    par_t *p = &s->exp[pos];
    copy_name(p->name, name, namelen);
    p->type = type; p->len = len; p->ptr = ptr;
    return RFC_OK;
}

int RfcDefineImportParam(space_t *s, int pos, const char *name, int namelen, int type, int len) {
    if (!s || pos < 0 || pos >= s->nimp) return RFC_INVALID_PARAMETER;
    par_t *p = &s->imp[pos];
    if (p->own) free(p->ptr);
    copy_name(p->name, name, namelen);
    p->type = type; p->len = len;
    p->ptr = calloc(1, len + 1);
    p->own = 1;
    return RFC_OK;
}

int RfcGetImportParam(space_t *s, int pos, void *dest) {
    if (!s || pos < 0 || pos >= s->nimp || !s->imp[pos].ptr) return RFC_INVALID_PARAMETER;
    memcpy(dest, s->imp[pos].ptr, s->imp[pos].len);
    return RFC_OK;
}

int RfcAddTable(space_t *s, int pos, const char *name, int namelen, int type, int len, itab_t *it) {
    if (!s || pos < 0 || pos >= s->ntab) return RFC_INVALID_PARAMETER;
    tabpar_t *t = &s->tab[pos];
    copy_name(t->name, name, namelen);
    t->type = type; t->len = len; t->it = it;
    return RFC_OK;
}

int RfcInstallStructure2(const char *name, RFC_TYPE_ELEMENT2 *elements, int entries, int *handle) {
    char n[31];
    copy_name(n, name, -1);
    pthread_mutex_lock(&lock);
    int i;
    for (i = 0; i < type_count && strcmp(type_names[i], n); i++) ;
    if (i == type_count && type_count < 256) strcpy(type_names[type_count++], n);
    pthread_mutex_unlock(&lock);
    *handle = TYPE_HANDLE_BASE + i;
    return RFC_OK;
}

static const char *type_name(int type) {
    int i = type - TYPE_HANDLE_BASE;
    return (i >= 0 && i < type_count) ? type_names[i] : "";
}

static par_t *find_par(par_t *list, int n, const char *name) {
    for (int i = 0; i < n; i++) if (!strcmp(list[i].name, name)) return &list[i];
    return NULL;
}

/* The text of an export the caller sent, or NULL when it was not sent. */
static const char *export_text(space_t *s, const char *name, char *buf, int buflen) {
    par_t *p = find_par(s->exp, s->nexp, name);
    if (!p || !p->ptr) return NULL;
    get_value(type_letter(p->type), p->ptr, p->len, 0, buf, buflen);
    return buf;
}

static itab_t *table_par(space_t *s, const char *name, layout_t *lay, sqlite3 *db) {
    for (int i = 0; i < s->ntab; i++)
        if (!strcmp(s->tab[i].name, name)) {
            if (lay) load_layout(db, type_name(s->tab[i].type), lay);
            return s->tab[i].it;
        }
    return NULL;
}

/* ---------------------------------------------------------------- results of a call */

static void clear_out(conn_t *c) {
    for (int i = 0; i < c->nout; i++) free(c->out[i].data);
    c->nout = 0;
    c->exception[0] = 0;
}

static void out_value(conn_t *c, const char *name, int raw, const void *data, int len) {
    if (c->nout >= 32) return;
    out_t *o = &c->out[c->nout++];
    snprintf(o->name, sizeof o->name, "%s", name);
    o->raw = raw;
    o->len = raw ? len : (int)strlen(data);
    o->data = calloc(1, o->len + 1);
    memcpy(o->data, data, o->len);
}

static void out_text(conn_t *c, const char *name, const char *txt) { out_value(c, name, 0, txt, 0); }

static void raise_exception(conn_t *c, const char *name) { snprintf(c->exception, sizeof c->exception, "%s", name); }

/* Writes the results into the imports the receiver defined, by name. */
static void fill_imports(conn_t *c, space_t *s) {
    for (int i = 0; i < s->nimp; i++) {
        par_t *p = &s->imp[i];
        for (int k = 0; k < c->nout; k++) {
            out_t *o = &c->out[k];
            if (strcmp(o->name, p->name) || !p->ptr) continue;
            if (o->raw) memcpy(p->ptr, o->data, o->len < p->len ? o->len : p->len);
            else put_value(type_letter(p->type), p->ptr, p->len, 0, o->data);
        }
    }
}

/* ---------------------------------------------------------------- the function modules */

static void fn_interface(conn_t *c, space_t *s) {
    char name[64];
    layout_t lay, plen;
    if (!export_text(s, "FUNCNAME", name, sizeof name)) name[0] = 0;
    sqlite3_stmt *st = prepare(c->db, "SELECT 1 FROM TFDIR WHERE FUNCNAME = ?");
    sqlite3_bind_text(st, 1, name, -1, SQLITE_TRANSIENT);
    int found = sqlite3_step(st) == SQLITE_ROW;
    sqlite3_finalize(st);
    if (!found) { raise_exception(c, "FU_NOT_FOUND"); return; }
    itab_t *it = table_par(s, "PARAMS_P", &lay, c->db);
    if (!it) return;
    st = prepare(c->db, "SELECT PARAMCLASS, PARAMETER, TABNAME, EXID, LENG, DECIMALS, \"DEFAULT\", OPTIONAL, PARAMTEXT, "
                        "rowid AS POSITION FROM FUPARAREF WHERE FUNCNAME = ? ORDER BY rowid");
    sqlite3_bind_text(st, 1, name, -1, SQLITE_TRANSIENT);
    while (sqlite3_step(st) == SQLITE_ROW) {
        unsigned char *row = append_from_stmt(it, &lay, st);
        char len[16];
        const char *tab = col_text(st, 2), *exid = col_text(st, 3);
        if (*tab) load_layout(c->db, tab, &plen); else plen.len = intlen_of(exid[0], sqlite3_column_int(st, 4));
        snprintf(len, sizeof len, "%d", plen.len);
        row_put(&lay, row, "INTLENGTH", len);
    }
    sqlite3_finalize(st);
}

static void fn_fieldinfo(conn_t *c, space_t *s) {
    char name[64], num[16], cls[16] = "";
    layout_t lay, out;
    if (!export_text(s, "TABNAME", name, sizeof name) || !load_layout(c->db, name, &lay)) { raise_exception(c, "NOT_FOUND"); return; }
    sqlite3_stmt *st = prepare(c->db, "SELECT TABCLASS FROM DD02L WHERE TABNAME = ?");
    sqlite3_bind_text(st, 1, name, -1, SQLITE_TRANSIENT);
    if (sqlite3_step(st) == SQLITE_ROW) snprintf(cls, sizeof cls, "%s", col_text(st, 0));
    sqlite3_finalize(st);
    out_text(c, "DDOBJTYPE", cls);
    itab_t *it = table_par(s, "DFIES_TAB", &out, c->db);
    if (!it) return;
    st = prepare(c->db, "SELECT *, FIELDTEXT AS REPTEXT, FIELDTEXT AS SCRTEXT_L FROM DD03L WHERE TABNAME = ? ORDER BY POSITION");
    sqlite3_bind_text(st, 1, name, -1, SQLITE_TRANSIENT);
    static const char *types[][2] = { {"C", "CHAR"}, {"N", "NUMC"}, {"D", "DATS"}, {"T", "TIMS"}, {"P", "DEC"},
                                      {"I", "INT4"}, {"F", "FLTP"}, {"X", "RAW"}, {"s", "INT2"}, {"b", "INT1"} };
    for (int i = 0; sqlite3_step(st) == SQLITE_ROW && i < lay.n; i++) {
        unsigned char *row = append_from_stmt(it, &out, st);
        const fld_t *f = &lay.f[i];
        row_put(&out, row, "LANGU", c->lang);
        snprintf(num, sizeof num, "%d", f->offset); row_put(&out, row, "OFFSET", num);
        snprintf(num, sizeof num, "%d", f->intlen); row_put(&out, row, "INTLEN", num);
        snprintf(num, sizeof num, "%d", char_len(f)); row_put(&out, row, "OUTPUTLEN", num);
        for (int t = 0; t < 10; t++) if (f->type == types[t][0][0]) row_put(&out, row, "DATATYPE", types[t][1]);
    }
    sqlite3_finalize(st);
}

/* Formats a database value in the character form of field f, right-justified for numbers. */
static void char_form(const fld_t *f, sqlite3_stmt *st, int col, char *out, int len) {
    char txt[600];
    const char *v = col_text(st, col);
    switch (f->type) {
    case 'P': snprintf(txt, sizeof txt, "%.*f", f->dec, sqlite3_column_double(st, col)); break;
    case 'F': snprintf(txt, sizeof txt, "%.16E", sqlite3_column_double(st, col)); break;
    default: snprintf(txt, sizeof txt, "%s", v);
    }
    int n = strlen(txt);
    memset(out, ' ', len);
    if (n > len) n = len;
    if (strchr("PIFsb", f->type)) memcpy(out + len - n, txt, n); else memcpy(out, txt, n);
}

/* Copies a WHERE clause into out, ABAP's comparison words outside literals made SQL's. */
static int sql_where(char *out, int size, const char *where) {
    static const char *words[] = { "EQ", "=", "NE", "<>", "LT", "<", "LE", "<=", "GT", ">", "GE", ">=" };
    int n = 0, quoted = 0;
    for (const char *p = where; *p && n < size - 3; p++) {
        int w = -1;
        if (*p == '\'') quoted = !quoted;
        else if (!quoted && (p == where || !(isalnum((unsigned char)p[-1]) || p[-1] == '_')) && p[1] &&
                 !(isalnum((unsigned char)p[2]) || p[2] == '_'))
            for (int i = 0; i < 12 && w < 0; i += 2)
                if (!strncasecmp(p, words[i], 2)) w = i + 1;
        if (w > 0) { n += snprintf(out + n, size - n, "%s", words[w]); p++; }
        else out[n++] = *p;
    }
    out[n] = 0;
    return n;
}

static void fn_read_table(conn_t *c, space_t *s) {
    char table[64], buf[600], text[600], num[32];
    layout_t lay, optl, fldl, datal;
    if (!export_text(s, "QUERY_TABLE", table, sizeof table)) table[0] = 0;
    sqlite3_stmt *st = prepare(c->db, "SELECT 1 FROM DD02L WHERE TABNAME = ? AND TABCLASS = 'TRANSP'");
    sqlite3_bind_text(st, 1, table, -1, SQLITE_TRANSIENT);
    int known = sqlite3_step(st) == SQLITE_ROW;
    sqlite3_finalize(st);
    if (!known || !load_layout(c->db, table, &lay)) { raise_exception(c, "TABLE_NOT_AVAILABLE"); return; }
    char delimiter = export_text(s, "DELIMITER", buf, sizeof buf) ? buf[0] : 0;
    int skips = export_text(s, "ROWSKIPS", buf, sizeof buf) ? atoi(buf) : 0;
    int count = export_text(s, "ROWCOUNT", buf, sizeof buf) ? atoi(buf) : 0;

    /* The selected fields: those named in FIELDS, else all. */
    itab_t *fields = table_par(s, "FIELDS", &fldl, c->db);
    const fld_t *sel[64];
    int nsel = 0;
    if (fields && fields->count > 0) {
        for (int i = 0; i < fields->count; i++) {
            row_get(&fldl, fields->lines[i], "FIELDNAME", buf, sizeof buf);
            if (!(sel[nsel] = find_field(&lay, buf))) { raise_exception(c, "FIELD_NOT_VALID"); return; }
            nsel++;
        }
        ItFree(fields);
    } else
        for (int i = 0; i < lay.n; i++) sel[nsel++] = &lay.f[i];

    /* The WHERE clause: the OPTIONS lines joined, within the logon client. */
    char *sql = calloc(1, 65536);
    int n = snprintf(sql, 65536, "SELECT ");
    for (int i = 0; i < nsel; i++) n += snprintf(sql + n, 65536 - n, "%s\"%s\"", i ? ", " : "", sel[i]->name);
    n += snprintf(sql + n, 65536 - n, " FROM \"%s\" WHERE (", table);
    itab_t *options = table_par(s, "OPTIONS", &optl, c->db);
    char *where = calloc(1, 65536);
    int any = 0;
    for (int i = 0, w = 0; options && i < options->count; i++) {
        row_get(&optl, options->lines[i], "TEXT", text, sizeof text);
        any |= text[0] != 0;
        w += snprintf(where + w, 65536 - w, "%s ", text);
    }
    n += sql_where(sql + n, 65536 - n, where);
    free(where);
    n += snprintf(sql + n, 65536 - n, "%s)", any ? "" : "1 = 1");
    if (!strcmp(lay.f[0].name, "MANDT")) n += snprintf(sql + n, 65536 - n, " AND MANDT = ?");
    snprintf(sql + n, 65536 - n, " LIMIT %d OFFSET %d", count > 0 ? count : -1, skips);
    st = prepare(c->db, sql);
    free(sql);
    if (!st) { raise_exception(c, "OPTION_NOT_VALID"); return; }
    if (!strcmp(lay.f[0].name, "MANDT")) sqlite3_bind_text(st, 1, c->client, -1, SQLITE_TRANSIENT);

    /* FIELDS describes where each field lies in a DATA line. */
    int offset = 0;
    if (fields) {
        for (int i = 0; i < nsel; i++) {
            unsigned char *row = ItAppLine(fields);
            put_value('C', row, fields->reclen, 0, "");
            row_put(&fldl, row, "FIELDNAME", sel[i]->name);
            snprintf(num, sizeof num, "%d", offset); row_put(&fldl, row, "OFFSET", num);
            snprintf(num, sizeof num, "%d", char_len(sel[i])); row_put(&fldl, row, "LENGTH", num);
            snprintf(num, sizeof num, "%c", sel[i]->type); row_put(&fldl, row, "TYPE", num);
            offset += char_len(sel[i]) + (delimiter ? 1 : 0);
        }
    }
    itab_t *data = table_par(s, "DATA", &datal, c->db);
    while (data && sqlite3_step(st) == SQLITE_ROW) {
        unsigned char *row = ItAppLine(data);
        memset(row, ' ', data->reclen);
        for (int i = 0, off = 0; i < nsel && off < data->reclen; off += char_len(sel[i]) + (delimiter ? 1 : 0), i++) {
            int len = char_len(sel[i]);
            if (off + len > data->reclen) len = data->reclen - off;
            char_form(sel[i], st, i, (char *)row + off, len);
            if (delimiter && i < nsel - 1 && off + len < data->reclen) row[off + len] = delimiter;
        }
    }
    sqlite3_finalize(st);
}

static void luw_begin(conn_t *c) {
    if (!c->in_luw) { sqlite3_exec(c->db, "BEGIN", NULL, NULL, NULL); c->in_luw = 1; }
}

static void luw_end(conn_t *c, const char *how) {
    if (c->in_luw) { sqlite3_exec(c->db, how, NULL, NULL, NULL); c->in_luw = 0; }
}

static void fn_write_to_tcpic(conn_t *c, space_t *s) {
    char line[128];
    layout_t lay;
    itab_t *it = table_par(s, "TCPICDAT", &lay, c->db);
    luw_begin(c);
    for (int i = 0; it && i < it->count; i++) {
        row_get(&lay, it->lines[i], "LINE", line, sizeof line);
        sqlite3_stmt *st = prepare(c->db, "INSERT INTO TCPIC (MANDT, LINE) VALUES (?, ?)");
        sqlite3_bind_text(st, 1, c->client, -1, SQLITE_TRANSIENT);
        sqlite3_bind_text(st, 2, line, -1, SQLITE_TRANSIENT);
        sqlite3_step(st);
        sqlite3_finalize(st);
    }
}

static void fn_connection(conn_t *c, space_t *s) {
    char req[600] = "", resp[600], date[16];
    time_t now = time(NULL);
    strftime(date, sizeof date, "%Y%m%d", localtime(&now));
    export_text(s, "REQUTEXT", req, sizeof req);
    out_text(c, "ECHOTEXT", req);
    snprintf(resp, sizeof resp, "SAP R/3 Rel. %s Sysid: %s Date: %s Client: %s User: %s", c->attr.partner_rel,
             c->attr.sysid, date, c->client, c->user);
    out_text(c, "RESPTEXT", resp);
}

static void fn_structure(conn_t *c, space_t *s) {
    char resp[300];
    layout_t lay;
    par_t *in = find_par(s->exp, s->nexp, "IMPORTSTRUCT");
    itab_t *it = table_par(s, "RFCTABLE", &lay, c->db);
    int rows = it ? it->count : 0;
    if (in && in->ptr) {
        out_value(c, "ECHOSTRUCT", 1, in->ptr, in->len);
        if (it) memcpy(ItAppLine(it), in->ptr, in->len < it->reclen ? in->len : it->reclen);
    }
    snprintf(resp, sizeof resp, "SAP R/3 Rel. %s Sysid: %s Rows received: %d", c->attr.partner_rel, c->attr.sysid, rows);
    out_text(c, "RESPTEXT", resp);
}

static void fn_login_check(conn_t *c, space_t *s) {
    char user[64];
    if (!export_text(s, "BNAME", user, sizeof user) || !*user) snprintf(user, sizeof user, "%s", c->user);
    sqlite3_stmt *st = prepare(c->db, "SELECT PWDSTATE FROM USR02 WHERE MANDT = ? AND BNAME = ?");
    sqlite3_bind_text(st, 1, c->client, -1, SQLITE_TRANSIENT);
    sqlite3_bind_text(st, 2, user, -1, SQLITE_TRANSIENT);
    if (sqlite3_step(st) == SQLITE_ROW && sqlite3_column_int(st, 0) == 1) raise_exception(c, "PASSWORD_EXPIRED");
    sqlite3_finalize(st);
}

/* Runs a function module of the stand-in system; RFC_FAILURE when it does not exist. */
static int run_function(conn_t *c, space_t *s, const char *function) {
    char handler[32] = "";
    clear_out(c);
    sqlite3_stmt *st = prepare(c->db, "SELECT HANDLER FROM TFDIR WHERE FUNCNAME = ?");
    sqlite3_bind_text(st, 1, function, -1, SQLITE_TRANSIENT);
    if (sqlite3_step(st) == SQLITE_ROW) snprintf(handler, sizeof handler, "%s", col_text(st, 0));
    sqlite3_finalize(st);
    if (!strcmp(handler, "PING")) ;
    else if (!strcmp(handler, "INTERFACE")) fn_interface(c, s);
    else if (!strcmp(handler, "FIELDINFO")) fn_fieldinfo(c, s);
    else if (!strcmp(handler, "READ_TABLE")) fn_read_table(c, s);
    else if (!strcmp(handler, "COMMIT")) luw_end(c, "COMMIT");
    else if (!strcmp(handler, "ROLLBACK")) luw_end(c, "ROLLBACK");
    else if (!strcmp(handler, "LOGIN_CHECK")) fn_login_check(c, s);
    else if (!strcmp(handler, "CONNECTION")) fn_connection(c, s);
    else if (!strcmp(handler, "STRUCTURE")) fn_structure(c, s);
    else if (!strcmp(handler, "WRITE_TO_TCPIC")) fn_write_to_tcpic(c, s);
    else {
        set_error(GRP_SYSTEM_FAILURE, "FU_NOT_FOUND", "Function module \"%s\" not found", function);
        return RFC_FAILURE;
    }
    return RFC_OK;
}

/* ---------------------------------------------------------------- logon and calls */

/* Finds KEY="value" or KEY=value in a connection string. */
static int conn_param(const char *s, const char *key, char *out, int outlen) {
    int klen = strlen(key);
    out[0] = 0;
    for (const char *p = s; p && *p; p++) {
        if ((p == s || isspace((unsigned char)p[-1])) && !strncasecmp(p, key, klen) && p[klen] == '=') {
            p += klen + 1;
            char end = ' ';
            if (*p == '"') { end = '"'; p++; }
            int n = 0;
            while (*p && *p != end && n < outlen - 1) out[n++] = *p++;
            out[n] = 0;
            return 1;
        }
    }
    return 0;
}

static int is_this_machine(const char *host) {
    char self[256];
    gethostname(self, sizeof self);
    struct addrinfo hints = { .ai_socktype = SOCK_STREAM }, *ai = NULL;
    int local = !strcasecmp(host, self);
    /* Any of the name's addresses, IPv4 or IPv6, that a socket can be bound to is a loopback or this machine's. */
    if (!local && getaddrinfo(host, NULL, &hints, &ai) == 0) {
        for (struct addrinfo *p = ai; p && !local; p = p->ai_next) {
            int fd = socket(p->ai_family, SOCK_STREAM, 0);
            local = fd >= 0 && !bind(fd, p->ai_addr, p->ai_addrlen);
            if (fd >= 0) close(fd);
        }
        freeaddrinfo(ai);
    }
    return local;
}

static conn_t *new_conn(int *handle) {
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAXCONN; i++)
        if (!conns[i].used) {
            memset(&conns[i], 0, sizeof conns[i]);
            conns[i].used = 1;
            conns[i].listen_fd = conns[i].call_fd = -1;
            *handle = i + 1;
            pthread_mutex_unlock(&lock);
            return &conns[i];
        }
    pthread_mutex_unlock(&lock);
    return NULL;
}

static void fill_attributes(conn_t *c, int handle, const char *sysid, const char *sysnr, const char *release) {
    RFC_ATTRIBUTES *a = &c->attr;
    memset(a, 0, sizeof *a);
    gethostname(a->own_host, sizeof a->own_host - 1);
    snprintf(a->partner_host, sizeof a->partner_host, "%s", c->host);
    snprintf(a->systnr, sizeof a->systnr, "%s", sysnr);
    snprintf(a->sysid, sizeof a->sysid, "%s", sysid);
    snprintf(a->client, sizeof a->client, "%s", c->client);
    snprintf(a->user, sizeof a->user, "%s", c->user);
    snprintf(a->language, sizeof a->language, "%s", c->lang);
    a->trace = ' ';
    snprintf(a->iso_language, sizeof a->iso_language, "%s", !strcmp(c->lang, "D") ? "DE" : "EN");
    strcpy(a->own_codepage, "1100");
    strcpy(a->partner_codepage, "1100");
    a->rfc_role = c->server ? 'S' : 'C';
    a->own_type = 'E';
    strcpy(a->own_rel, "620");
    a->partner_type = '3';
    snprintf(a->partner_rel, sizeof a->partner_rel, "%s", release);
    snprintf(a->kernel_rel, sizeof a->kernel_rel, "%s", release);
    snprintf(a->cpic_convid, sizeof a->cpic_convid, "%08d", handle);
    a->password_state = 'O';
    strcpy(a->own_codepage_pcs, "1100");
    strcpy(a->pcs, "1");
    strcpy(a->real_partner_codepage, "1100");
    strcpy(a->progname, "SAPLSYST");
}

int RfcOpenEx(const char *connect, RFC_ERROR_INFO_EX *info) {
    char host[101], sysnr[9], passwd[64], newpass[64], pass[64] = "", sysid[9] = "", release[8] = "", sysnr_db[4] = "";
    int handle = 0, state = -1;
    conn_t *c = NULL;
    sqlite3 *db = NULL;
    memset(info, 0, sizeof *info);
    /* Load-balanced: the system's message server (MSHOST, R3NAME) is this machine too. */
    int lb = !conn_param(connect, "ASHOST", host, sizeof host) && conn_param(connect, "MSHOST", host, sizeof host);
    if (!host[0] || !is_this_machine(host)) {
        set_error(GRP_COMMUNICATION, "RFC_ERROR_COMMUNICATION", "partner '%s' not reached (only this machine's application server exists)", host);
        goto fail;
    }
    if (!(db = open_db())) {
        set_error(GRP_COMMUNICATION, "RFC_ERROR_COMMUNICATION", "SAP system not available: database could not be opened");
        goto fail;
    }
    sqlite3_stmt *st = prepare(db, "SELECT SYSID, SYSNR, RELEASE FROM SYSTEM");
    if (sqlite3_step(st) == SQLITE_ROW) {
        snprintf(sysid, sizeof sysid, "%s", col_text(st, 0));
        snprintf(sysnr_db, sizeof sysnr_db, "%s", col_text(st, 1));
        snprintf(release, sizeof release, "%s", col_text(st, 2));
    }
    sqlite3_finalize(st);
    conn_param(connect, lb ? "R3NAME" : "SYSNR", sysnr, sizeof sysnr);
    if (strcmp(sysnr, lb ? sysid : sysnr_db)) {
        set_error(GRP_COMMUNICATION, "RFC_ERROR_COMMUNICATION", lb ? "partner '%s:%s' not reached" : "partner '%s:sapgw%s' not reached", host, sysnr);
        goto fail;
    }
    if (!(c = new_conn(&handle))) {
        set_error(GRP_RESOURCE, "RFC_ERROR_RESOURCE", "too many connections");
        goto fail;
    }
    c->db = db;
    snprintf(c->host, sizeof c->host, "%s", host);
    conn_param(connect, "CLIENT", c->client, sizeof c->client);
    conn_param(connect, "USER", c->user, sizeof c->user);
    if (!conn_param(connect, "LANG", c->lang, sizeof c->lang) || !c->lang[0]) strcpy(c->lang, "E");
    conn_param(connect, "PASSWD", passwd, sizeof passwd);
    st = prepare(db, "SELECT PASSCODE, PWDSTATE FROM USR02 WHERE MANDT = ? AND BNAME = ?");
    sqlite3_bind_text(st, 1, c->client, -1, SQLITE_TRANSIENT);
    sqlite3_bind_text(st, 2, c->user, -1, SQLITE_TRANSIENT);
    if (sqlite3_step(st) == SQLITE_ROW) {
        snprintf(pass, sizeof pass, "%s", col_text(st, 0));
        state = sqlite3_column_int(st, 1);
    }
    sqlite3_finalize(st);
    if (state < 0 || strcmp(pass, passwd)) {
        set_error(GRP_LOGON_FAILURE, "RFC_ERROR_LOGON_FAILURE", "Name or password is incorrect (repeat logon)");
        goto fail;
    }
    if (conn_param(connect, "NEWPASS", newpass, sizeof newpass) && *newpass && strcmp(newpass, passwd)) {
        st = prepare(db, "UPDATE USR02 SET PASSCODE = ?, PWDSTATE = 0 WHERE MANDT = ? AND BNAME = ?");
        sqlite3_bind_text(st, 1, newpass, -1, SQLITE_TRANSIENT);
        sqlite3_bind_text(st, 2, c->client, -1, SQLITE_TRANSIENT);
        sqlite3_bind_text(st, 3, c->user, -1, SQLITE_TRANSIENT);
        sqlite3_step(st);
        sqlite3_finalize(st);
    }
    fill_attributes(c, handle, sysid, sysnr_db, release);
    return handle;
fail:
    if (c) c->used = 0;
    if (db) sqlite3_close(db);
    *info = last_error;
    return 0;
}

int RfcSetCodePage(int handle, const char *codepage) { return get_conn(handle) ? RFC_OK : RFC_INVALID_HANDLE; }

int RfcGetAttributes(int handle, RFC_ATTRIBUTES *attr) {
    conn_t *c = get_conn(handle);
    if (!c) return RFC_INVALID_HANDLE;
    *attr = c->attr;
    return RFC_OK;
}

int RfcLastErrorEx(RFC_ERROR_INFO_EX *info) {
    *info = last_error;
    return RFC_OK;
}

void RfcClose(int handle) {
    conn_t *c = get_conn(handle);
    if (!c) return;
    if (c->db) { luw_end(c, "ROLLBACK"); sqlite3_close(c->db); }
    if (c->listen_fd >= 0) close(c->listen_fd);
    if (c->call_fd >= 0) close(c->call_fd);
    clear_out(c);
    for (int i = 0; i < c->nreq; i++) { free(c->req_name[i]); free(c->req_value[i]); }
    c->used = 0;
}

int RfcCallExt(int handle, space_t *s, const char *function) {
    char name[31];
    conn_t *c = get_conn(handle);
    if (!c || !c->db) { set_error(GRP_COMMUNICATION, "RFC_ERROR_COMMUNICATION", "connection closed"); return RFC_CLOSED; }
    copy_name(name, function, -1);
    c->failed = run_function(c, s, name) != RFC_OK;
    return RFC_OK;
}

/* The reply is computed at the call, so it is always ready. */
int RfcListen(int handle) { return get_conn(handle) ? RFC_OK : RFC_CLOSED; }

int RfcCancel(int handle, int type) {
    conn_t *c = get_conn(handle);
    if (!c) return RFC_CLOSED;
    clear_out(c);
    return RFC_CANCELED;
}

/* Ends the user context: work not committed is rolled back. */
int RfcCleanupContext(int handle) {
    conn_t *c = get_conn(handle);
    if (!c) return RFC_CLOSED;
    luw_end(c, "ROLLBACK");
    return RFC_OK;
}

/* ---------------------------------------------------------------- registered server */

static int gateway_port(const char *service) {
    if (!strncasecmp(service, "sapgw", 5)) return 3300 + atoi(service + 5);
    return atoi(service);
}

int RfcAcceptExt(const char *args) {
    char progid[65] = "", host[101] = "", service[32] = "";
    const char *p = args;
    while (p && *p) {
        while (isspace((unsigned char)*p)) p++;
        if (*p != '-' || !p[1]) break;
        char opt = p[1], *dst = opt == 'a' ? progid : opt == 'g' ? host : opt == 'x' ? service : NULL;
        int max = opt == 'a' ? 64 : opt == 'g' ? 100 : 31, n = 0;
        p += 2;
        while (isspace((unsigned char)*p)) p++;
        while (*p && !isspace((unsigned char)*p)) { if (dst && n < max) dst[n++] = *p; p++; }
        if (dst) dst[n] = 0;
    }
    if (!*progid || !*host || !is_this_machine(host) || gateway_port(service) <= 0) {
        set_error(GRP_COMMUNICATION, "RFC_ERROR_COMMUNICATION", "gateway '%s:%s' not reached or program ID missing", host, service);
        return 0;
    }
    int fd = socket(AF_INET, SOCK_STREAM, 0), one = 1;
    struct sockaddr_in addr = { .sin_family = AF_INET, .sin_port = htons(gateway_port(service)) };
    addr.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    setsockopt(fd, SOL_SOCKET, SO_REUSEADDR, &one, sizeof one);
    if (bind(fd, (struct sockaddr *)&addr, sizeof addr) || listen(fd, 8)) {
        close(fd);
        set_error(GRP_COMMUNICATION, "RFC_ERROR_COMMUNICATION", "program ID %s could not be registered at %s:%s", progid, host, service);
        return 0;
    }
    int handle;
    conn_t *c = new_conn(&handle);
    if (!c) { close(fd); return 0; }
    c->server = 1;
    c->listen_fd = fd;
    snprintf(c->progid, sizeof c->progid, "%s", progid);
    snprintf(c->host, sizeof c->host, "%s", host);
    strcpy(c->lang, "E");
    fill_attributes(c, handle, "", "", "620");
    return handle;
}

int RfcInstallFunction(const char *name, RFC_ONCALL fn, const char *doc) {
    char n[31];
    copy_name(n, name, -1);
    pthread_mutex_lock(&lock);
    int i;
    for (i = 0; i < installed_count && strcmp(installed[i].name, n); i++) ;
    if (i == installed_count && installed_count < 64) installed_count++;
    strcpy(installed[i].name, n);
    installed[i].fn = fn;
    pthread_mutex_unlock(&lock);
    return RFC_OK;
}

int RfcUninstallFunction(const char *name) {
    char n[31];
    copy_name(n, name, -1);
    for (int i = 0; i < installed_count; i++) if (!strcmp(installed[i].name, n)) installed[i].fn = NULL;
    return RFC_OK;
}

static int read_line(int fd, char *buf, int len) {
    int n = 0;
    char ch;
    while (n < len - 1 && read(fd, &ch, 1) == 1 && ch != '\n') buf[n++] = ch;
    buf[n] = 0;
    return n;
}

static void reply(conn_t *c, const char *fmt, ...) {
    char buf[1024];
    va_list ap;
    va_start(ap, fmt);
    int n = vsnprintf(buf, sizeof buf, fmt, ap);
    va_end(ap);
    if (c->call_fd >= 0 && write(c->call_fd, buf, n) < 0) { close(c->call_fd); c->call_fd = -1; }
}

static void end_call(conn_t *c) {
    if (c->call_fd >= 0) { reply(c, "\n"); close(c->call_fd); c->call_fd = -1; }
    for (int i = 0; i < c->nreq; i++) { free(c->req_name[i]); free(c->req_value[i]); }
    c->nreq = 0;
}

/* Waits up to wait seconds for a caller: RFC_OK with its request read, RFC_RETRY when none came. */
int RfcWaitForRequest(int handle, int wait) {
    char line[1024];
    conn_t *c = get_conn(handle);
    if (!c || c->listen_fd < 0) return RFC_CLOSED;
    fd_set set;
    FD_ZERO(&set);
    FD_SET(c->listen_fd, &set);
    struct timeval tv = { wait, 0 };
    if (select(c->listen_fd + 1, &set, NULL, NULL, &tv) <= 0) return RFC_RETRY;
    int fd = accept(c->listen_fd, NULL, NULL);
    if (fd < 0) return RFC_RETRY;
    c->call_fd = fd;
    read_line(fd, line, sizeof line);
    if (strcmp(line, c->progid)) {
        reply(c, "ERROR program %s is not registered\n", line);
        end_call(c);
        return RFC_RETRY;
    }
    read_line(fd, line, sizeof line);
    copy_name(c->function, line, -1);
    while (read_line(fd, line, sizeof line) > 0 && c->nreq < 32) {
        char *eq = strchr(line, '=');
        if (!eq) continue;
        *eq = 0;
        c->req_name[c->nreq] = strdup(line);
        for (char *q = c->req_name[c->nreq]; *q; q++) *q = toupper((unsigned char)*q);
        c->req_value[c->nreq++] = strdup(eq + 1);
    }
    return RFC_OK;
}

/* Hands the waiting call to the installed function's handler. */
int RfcDispatch(int handle) {
    conn_t *c = get_conn(handle);
    if (!c || c->call_fd < 0) return RFC_CLOSED;
    RFC_ONCALL fn = NULL;
    for (int i = 0; i < installed_count; i++) if (!strcmp(installed[i].name, c->function)) fn = installed[i].fn;
    if (!fn) reply(c, "EXCEPTION FUNCTION_NOT_FOUND\n");
    else if (fn(handle) != RFC_OK) reply(c, "ERROR the handler of %s failed\n", c->function);
    end_call(c);
    return RFC_OK;
}

int RfcReceiveExt(int handle, space_t *s, char *exception) {
    conn_t *c = get_conn(handle);
    if (exception) exception[0] = 0;
    if (!c) { set_error(GRP_COMMUNICATION, "RFC_ERROR_COMMUNICATION", "connection closed"); return RFC_CLOSED; }
    if (c->server) {
        for (int i = 0; i < s->nimp; i++)
            for (int k = 0; k < c->nreq; k++)
                if (!strcmp(c->req_name[k], s->imp[i].name))
                    put_value(type_letter(s->imp[i].type), s->imp[i].ptr, s->imp[i].len, 0, c->req_value[k]);
        return RFC_OK;
    }
    if (c->failed) return RFC_FAILURE;
    if (c->exception[0]) {
        if (exception) strcpy(exception, c->exception);
        set_error(GRP_APPLICATION_EXCEPTION, c->exception, "%s", c->exception);
        return RFC_EXCEPTION;
    }
    fill_imports(c, s);
    return RFC_OK;
}

/* Sends the handler's exports back to the caller as NAME=value lines. */
int RfcSendDataExt(int handle, space_t *s) {
    char buf[1024];
    conn_t *c = get_conn(handle);
    if (!c || c->call_fd < 0) return RFC_CLOSED;
    reply(c, "OK\n");
    for (int i = 0; i < s->nexp; i++) {
        par_t *p = &s->exp[i];
        if (!p->ptr) continue;
        get_value(type_letter(p->type), p->ptr, p->len, 0, buf, sizeof buf);
        reply(c, "%s=%s\n", p->name, buf);
    }
    return RFC_OK;
}
