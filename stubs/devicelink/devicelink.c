/*
 * Stand-in for the device link of Dallerex.DesktopSqlCe: the native RAPI link library and the
 * handheld device's SQL engine together, over SQLite. It is not the real link; it lets the
 * library's code run without a device. The folder named by DESKTOPSQLCE_DEVICE plays the device's
 * file system, and each database is a SQLite file in it. Every request is answered at once, and
 * the pipe holds one message: a new answer replaces one that was not read.
 * The design is ../shared/device-link.md of the project.
 * Build: gcc -shared -fPIC -o libDesktopSqlCeLink.so devicelink.c -lsqlite3
 */
#include <sqlite3.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

enum { Reply = 1, SetResults = 2, SchemaTableInfo = 3, Rowset = 4 };

#define NAME_BYTES 258
#define COL_SIZE 552
#define IDX_SIZE 536
#define FKY_SIZE 1812
#define DB_E_NOINDEX ((int) 0x80040E35)

typedef struct { unsigned char *data; int len, cap; } buffer;

typedef struct {
    sqlite3 *db;
    int code;          /* of the pending message; 0: none */
    buffer msg;
    int rowset[2];     /* the open rowset: its HRESULT first */
} pipe_t;

static void put(buffer *b, const void *p, int n)
{
    if (b->len + n > b->cap) {
        b->cap = (b->len + n) * 2 + 64;
        b->data = realloc(b->data, b->cap);
    }
    if (p) memcpy(b->data + b->len, p, n); else memset(b->data + b->len, 0, n);
    b->len += n;
}
static void put_i32(buffer *b, int32_t v) { put(b, &v, 4); }
static void put_i64(buffer *b, int64_t v) { put(b, &v, 8); }

/* UTF-16 text as SQLite gives it (native order, which is little-endian here), nbytes long */
static void put_str(buffer *b, const void *s, int nbytes) { put_i32(b, nbytes / 2); put(b, s, nbytes); }

/* A fixed NUL-padded name field of NAME_BYTES from a statement's column */
static void put_field(buffer *b, sqlite3_stmt *st, int col)
{
    const void *s = sqlite3_column_text16(st, col);
    int n = s ? sqlite3_column_bytes16(st, col) : 0;
    if (n > NAME_BYTES - 2) n = NAME_BYTES - 2;
    put(b, s, n);
    put(b, NULL, NAME_BYTES - n);
}

static void answer(pipe_t *p, int code) { p->code = code; }
static void begin(pipe_t *p) { p->msg.len = 0; p->code = 0; }

/* A SetResults message: the error code, then the UTF-8 text as UTF-16 to the end */
static void fail(pipe_t *p, int err, const char *text)
{
    const unsigned char *t = (const unsigned char *) text;
    begin(p);
    put_i32(&p->msg, err);
    while (*t) {
        uint32_t c = *t++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        c &= more ? 0x3F >> more : 0x7F;
        for (; more && (*t & 0xC0) == 0x80; more--) c = c << 6 | (*t++ & 0x3F);
        uint16_t u[2] = { c, 0 };
        if (c >= 0x10000) { u[0] = 0xD800 + ((c - 0x10000) >> 10); u[1] = 0xDC00 + (c & 0x3FF); }
        put(&p->msg, u, c >= 0x10000 ? 4 : 2);
    }
    answer(p, SetResults);
}
static void fail_db(pipe_t *p, sqlite3 *db)
{
    int err = sqlite3_errcode(db);
    fail(p, err, sqlite3_errmsg(db));
}

/* .NET hands strings over as UTF-16; SQLite's own calls here take UTF-8. */
static char *utf8(const uint16_t *s)
{
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 3 + 1), *o = out;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n) c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *o++ = c;
        else if (c < 0x800) { *o++ = 0xC0 | c >> 6; *o++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *o++ = 0xE0 | c >> 12; *o++ = 0x80 | (c >> 6 & 0x3F); *o++ = 0x80 | (c & 0x3F); }
        else { *o++ = 0xF0 | c >> 18; *o++ = 0x80 | (c >> 12 & 0x3F); *o++ = 0x80 | (c >> 6 & 0x3F); *o++ = 0x80 | (c & 0x3F); }
    }
    *o = 0;
    return out;
}

/* A device path such as \My Documents\farm.sdf, in the device folder */
static char *device_file(const char *path)
{
    char *full = sqlite3_mprintf("%s/%s", getenv("DESKTOPSQLCE_DEVICE"), path);
    for (char *c = full; *c; c++) if (*c == '\\') *c = '/';
    return full;
}

/* Opens an existing database file; false with SetResults pending when it cannot. */
static int open_file(pipe_t *p, const uint16_t *path16, sqlite3 **db)
{
    char *path = utf8(path16), *file = device_file(path);
    int rc = sqlite3_open_v2(file, db, SQLITE_OPEN_READWRITE, NULL);
    if (rc != SQLITE_OK) {
        char *text = sqlite3_mprintf("The database file cannot be found. [ File name = %s ]", path);
        fail(p, rc, text);
        sqlite3_free(text);
        sqlite3_close(*db);
        *db = NULL;
    }
    sqlite3_free(file);
    free(path);
    return *db != NULL;
}

/* Prepares SQL with up to three text parameters bound (NULL ends them). */
static sqlite3_stmt *prepare(pipe_t *p, const char *sql, const char *a, const char *b, const char *c)
{
    sqlite3_stmt *st = NULL;
    if (!p->db) { fail(p, SQLITE_MISUSE, "No database is open."); return NULL; }
    if (sqlite3_prepare_v2(p->db, sql, -1, &st, NULL) != SQLITE_OK) { fail_db(p, p->db); return NULL; }
    const char *args[] = { a, b, c };
    for (int i = 0; i < 3 && args[i]; i++) sqlite3_bind_text(st, i + 1, args[i], -1, SQLITE_TRANSIENT);
    return st;
}

/* Starts the answer to a caller's SQL text and prepares its first statement. */
static sqlite3_stmt *prepare_request(pipe_t *p, const uint16_t *sql16)
{
    char *sql = utf8(sql16);
    begin(p);
    sqlite3_stmt *st = prepare(p, sql, NULL, NULL, NULL);
    free(sql);
    return st;
}

void *PipeOpen(void)
{
    struct stat s;
    const char *dir = getenv("DESKTOPSQLCE_DEVICE");
    if (!dir || stat(dir, &s) != 0 || !S_ISDIR(s.st_mode)) return NULL;
    return calloc(1, sizeof(pipe_t));
}

void PipeClose(pipe_t *p)
{
    if (!p) return;
    sqlite3_close(p->db);
    free(p->msg.data);
    free(p);
}

int PipeWait(pipe_t *p, int code)
{
    return p && p->code != 0 && (code == -1 || code == p->code);
}

int PipeRead(pipe_t *p, int *code, unsigned char *buf, int size)
{
    if (!p || p->code == 0) return -1;
    int len = p->msg.len;
    *code = p->code;
    if (size >= len) {
        if (len) memcpy(buf, p->msg.data, len);
        p->code = 0;
    }
    return len;
}

int DatabaseOpen(pipe_t *p, const uint16_t *path)
{
    if (!p) return 0;
    begin(p);
    sqlite3_close(p->db);
    p->db = NULL;
    if (open_file(p, path, &p->db)) answer(p, Reply);
    return 1;
}

int CommandExecute(pipe_t *p, const uint16_t *sql16)
{
    if (!p) return 0;
    sqlite3_stmt *st = prepare_request(p, sql16);
    if (!st && p->code == SetResults) return 1;
    int before = sqlite3_total_changes(p->db), rc = SQLITE_DONE;
    while (st && (rc = sqlite3_step(st)) == SQLITE_ROW) {}
    if (rc != SQLITE_DONE) fail_db(p, p->db);
    else { put_i32(&p->msg, sqlite3_total_changes(p->db) - before); answer(p, Reply); }
    sqlite3_finalize(st);
    return 1;
}

int CommandQuery(pipe_t *p, const uint16_t *sql16)
{
    if (!p) return 0;
    sqlite3_stmt *st = prepare_request(p, sql16);
    if (!st) { if (p->code != SetResults) fail(p, SQLITE_MISUSE, "The command text is empty."); return 1; }
    buffer *b = &p->msg;
    int ncol = sqlite3_column_count(st), nrow = 0, rc, at;
    put_i32(b, ncol);
    for (int i = 0; i < ncol; i++) {
        const void *name = sqlite3_column_name16(st, i);
        int n = 0;
        while (((const uint16_t *) name)[n]) n++;
        put_str(b, name, n * 2);
    }
    at = b->len;
    put_i32(b, 0);
    while ((rc = sqlite3_step(st)) == SQLITE_ROW) {
        nrow++;
        for (int i = 0; i < ncol; i++) {
            switch (sqlite3_column_type(st, i)) {
            case SQLITE_NULL: put_i32(b, 0); break;
            case SQLITE_INTEGER: put_i32(b, 1); put_i64(b, sqlite3_column_int64(st, i)); break;
            case SQLITE_FLOAT: { double d = sqlite3_column_double(st, i); put_i32(b, 2); put(b, &d, 8); break; }
            case SQLITE_TEXT: put_i32(b, 3); put_str(b, sqlite3_column_text16(st, i), sqlite3_column_bytes16(st, i)); break;
            default: put_i32(b, 4); put_i32(b, sqlite3_column_bytes(st, i)); put(b, sqlite3_column_blob(st, i), sqlite3_column_bytes(st, i));
            }
        }
    }
    if (rc != SQLITE_DONE) fail_db(p, p->db);
    else { memcpy(b->data + at, &nrow, 4); answer(p, Rowset); }
    sqlite3_finalize(st);
    return 1;
}

/* The declared type text as SQLite keeps it, e.g. "nvarchar(50)", "int IDENTITY(1,1)". */
static void put_type(buffer *b, const char *decl, int notnull)
{
    static const struct { const char *name; int type, flags; } types[] = {
        { "nvarchar", 130, 0 }, { "nchar", 130, 2 }, { "ntext", 130, 4 }, { "varbinary", 128, 0 },
        { "binary", 128, 2 }, { "image", 128, 4 }, { "numeric", 131, 2 }, { "decimal", 131, 2 },
        { "smallint", 2, 2 }, { "bigint", 20, 2 }, { "tinyint", 17, 2 }, { "int", 3, 2 },
        { "bit", 11, 2 }, { "real", 4, 2 }, { "float", 5, 2 }, { "money", 6, 2 },
        { "datetime", 135, 2 }, { "uniqueidentifier", 72, 2 },
    };
    char low[256];
    int i, type = 130, flags = 4, a = 0, c = 0;
    long long seed = 0, inc = 0;
    for (i = 0; decl[i] && i < 255; i++) low[i] = (decl[i] >= 'A' && decl[i] <= 'Z') ? decl[i] + 32 : decl[i];
    low[i] = 0;
    for (i = 0; i < (int) (sizeof types / sizeof types[0]); i++) {
        if (strncmp(low, types[i].name, strlen(types[i].name)) == 0) { type = types[i].type; flags = types[i].flags; break; }
    }
    const char *args = strchr(low, '('), *ident = strstr(low, "identity");
    if (args && (!ident || args < ident)) sscanf(args, "(%d,%d", &a, &c);
    if (ident) { flags |= 8; sscanf(ident, "identity(%lld,%lld", &seed, &inc); }
    if (!notnull) flags |= 1;
    put_i32(b, type);
    put_i32(b, type == 131 ? 0 : a);   /* size */
    put_i32(b, type == 131 ? a : 0);   /* precision */
    put_i32(b, c);                     /* scale */
    put_i32(b, flags);
    put_i64(b, seed);
    put_i64(b, inc);
}

int GetTableSchemaInfo(pipe_t *p, const uint16_t *table16)
{
    if (!p) return 0;
    char *table = utf8(table16);
    buffer *b = &p->msg;
    int count[3] = { 0, 0, 0 }, offset[3];
    begin(p);
    put(b, NULL, 24);

    offset[0] = b->len;
    sqlite3_stmt *st = prepare(p, "SELECT name, dflt_value, type, \"notnull\" FROM pragma_table_info(?)", table, NULL, NULL);
    while (st && sqlite3_step(st) == SQLITE_ROW) {
        put_field(b, st, 0);
        put_field(b, st, 1);
        const char *decl = (const char *) sqlite3_column_text(st, 2);
        put_type(b, decl ? decl : "", sqlite3_column_int(st, 3));
        count[0]++;
    }
    sqlite3_finalize(st);

    offset[1] = b->len;
    st = prepare(p, "SELECT l.name, x.name, l.\"unique\", l.origin = 'pk', l.origin = 'u', x.\"desc\", x.seqno"
                    " FROM pragma_index_list(?) l, pragma_index_xinfo(l.name) x WHERE x.key = 1 ORDER BY l.seq, x.seqno",
                 table, NULL, NULL);
    while (st && sqlite3_step(st) == SQLITE_ROW) {
        put_field(b, st, 0);
        put_field(b, st, 1);
        for (int i = 2; i < 7; i++) put_i32(b, sqlite3_column_int(st, i));
        count[1]++;
    }
    sqlite3_finalize(st);

    /* SQLite keeps no name for a foreign key; the stand-in calls it FK_table_n. A key to a bare
       table name refers to its primary key, whose column SQLite leaves out. */
    offset[2] = b->len;
    st = prepare(p, "SELECT printf('FK_%s_%d', ?1, id), ?1, f.\"table\", on_update, on_delete,"
                    " coalesce(f.\"to\", (SELECT name FROM pragma_table_info(f.\"table\") WHERE pk = f.seq + 1)), f.\"from\", f.seq"
                    " FROM pragma_foreign_key_list(?1) f ORDER BY id, seq", table, NULL, NULL);
    while (st && sqlite3_step(st) == SQLITE_ROW) {
        for (int i = 0; i < 7; i++) put_field(b, st, i);
        put_i32(b, sqlite3_column_int(st, 7));
        put(b, NULL, 2);
        count[2]++;
    }
    sqlite3_finalize(st);
    free(table);

    if (p->code == SetResults) return 1;
    int32_t header[6] = { count[0], offset[0], count[1], offset[1], count[2], offset[2] };
    memcpy(b->data, header, 24);
    answer(p, SchemaTableInfo);
    return 1;
}

/* Whether the query, with its parameters, finds a row; SetResults pending on an error. */
static int exists(pipe_t *p, const char *sql, const char *a, const char *b)
{
    sqlite3_stmt *st = prepare(p, sql, a, b, NULL);
    int found = st && sqlite3_step(st) == SQLITE_ROW;
    sqlite3_finalize(st);
    return found;
}

void *TableOpen(pipe_t *p, const uint16_t *table16, const uint16_t *index16, int *err)
{
    if (!p) return NULL;
    char *table = utf8(table16), *index = utf8(index16);
    void *rowset = NULL;
    begin(p);
    if (!exists(p, "SELECT 1 FROM sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE", table, NULL)) {
        if (p->code != SetResults) fail(p, SQLITE_ERROR, "The specified table does not exist.");
        *err = SQLITE_ERROR;
    } else {
        p->rowset[0] = 0;
        if (*index && !exists(p, "SELECT 1 FROM pragma_index_list(?) WHERE name = ? COLLATE NOCASE", table, index)) {
            fail(p, SQLITE_ERROR, "The specified index does not exist.");
            p->rowset[0] = DB_E_NOINDEX;
        }
        *err = p->rowset[0];
        rowset = p->rowset;
    }
    free(table);
    free(index);
    return rowset;
}

/* Runs SQL made by the stand-in, with identifiers quoted; false with SetResults on failure. */
static int run(pipe_t *p, char *sql)
{
    int ok = sqlite3_exec(p->db, sql, NULL, NULL, NULL) == SQLITE_OK;
    if (!ok) fail_db(p, p->db);
    sqlite3_free(sql);
    return ok;
}

int TableRename(pipe_t *p, const uint16_t *old16, const uint16_t *new16)
{
    if (!p) return 0;
    begin(p);
    if (!p->db) { fail(p, SQLITE_MISUSE, "No database is open."); return 0; }
    char *old = utf8(old16), *new = utf8(new16);
    int ok = run(p, sqlite3_mprintf("ALTER TABLE \"%w\" RENAME TO \"%w\"", old, new));
    free(old);
    free(new);
    return ok;
}

/* SQLite cannot rename an index, so the stand-in makes it again under the new name. */
int IndexRename(pipe_t *p, const uint16_t *table16, const uint16_t *old16, const uint16_t *new16)
{
    if (!p) return 0;
    char *table = utf8(table16), *old = utf8(old16), *new = utf8(new16);
    int ok = 0;
    begin(p);
    int unique = -1, made = 0;
    sqlite3_stmt *st = prepare(p, "SELECT \"unique\", origin = 'c' FROM pragma_index_list(?) WHERE name = ?", table, old, NULL);
    if (st && sqlite3_step(st) == SQLITE_ROW) {
        unique = sqlite3_column_int(st, 0);
        made = sqlite3_column_int(st, 1);
    }
    sqlite3_finalize(st);
    if (unique >= 0) {
        if (!made) {
            fail(p, SQLITE_ERROR, "A constraint's index cannot be renamed.");
        } else {
            char *sql = sqlite3_mprintf("CREATE %sINDEX \"%w\" ON \"%w\" (", unique ? "UNIQUE " : "", new, table);
            sqlite3_stmt *cols = prepare(p, "SELECT name, \"desc\" FROM pragma_index_xinfo(?) WHERE key = 1 ORDER BY seqno", old, NULL, NULL);
            for (int i = 0; cols && sqlite3_step(cols) == SQLITE_ROW; i++) {
                char *more = sqlite3_mprintf("%s%s\"%w\" %s", sql, i ? ", " : "", sqlite3_column_text(cols, 0),
                                             sqlite3_column_int(cols, 1) ? "DESC" : "ASC");
                sqlite3_free(sql);
                sql = more;
            }
            sqlite3_finalize(cols);
            ok = run(p, sqlite3_mprintf("SAVEPOINT rename_index; DROP INDEX \"%w\"; %s); RELEASE rename_index;", old, sql));
            if (!ok) sqlite3_exec(p->db, "ROLLBACK TO rename_index; RELEASE rename_index;", NULL, NULL, NULL);
            sqlite3_free(sql);
        }
    } else if (p->code != SetResults) {
        fail(p, SQLITE_ERROR, "The specified index does not exist.");
    }
    free(table);
    free(old);
    free(new);
    return ok;
}

/* The stand-in's repair copies the source database into the new file with VACUUM INTO. */
int RepairDatabase3(pipe_t *p, const uint16_t *source, const uint16_t *dest, int option)
{
    if (!p) return 0;
    sqlite3 *db = NULL;
    sqlite3_stmt *st = NULL;
    (void) option;
    begin(p);
    if (!open_file(p, source, &db)) return 1;
    char *path = utf8(dest), *file = device_file(path);
    free(path);
    if (sqlite3_prepare_v2(db, "VACUUM INTO ?", -1, &st, NULL) == SQLITE_OK) {
        sqlite3_bind_text(st, 1, file, -1, SQLITE_TRANSIENT);
        sqlite3_step(st);
    }
    if (sqlite3_finalize(st) != SQLITE_OK || !st) fail_db(p, db);
    else answer(p, Reply);
    sqlite3_free(file);
    sqlite3_close(db);
    return 1;
}
