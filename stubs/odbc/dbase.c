/* Stand-in for the "Microsoft dBase Driver (*.dbf)" ODBC driver, which unixODBC on Debian lacks.
   A small ODBC driver with only what BingMap.ImportDBF's query needs: it runs
   SELECT * FROM '<path>' on a dBase III file (header, field descriptors, fixed-width records,
   deleted records skipped) and returns every field as a text column. It exports only ANSI
   functions; unixODBC converts the wide calls that Mono makes. run.sh builds it and registers it
   under that driver name in an odbcinst.ini found through ODBCSYSINI. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sql.h>
#include <sqlext.h>

typedef struct { char state[6]; char message[512]; int pending; } Diag;
typedef struct { int kind; Diag diag; } Handle;
typedef struct { char name[12]; int offset, length; char type; } Field;
typedef struct {
    int kind; Diag diag;
    unsigned char *data; long size;
    Field fields[255]; int field_count;
    long record_count, header_length, record_length, current;
    int last_column; long column_offset;
} Statement;

static SQLRETURN fail(Diag *diag, const char *state, const char *message, const char *detail)
{
    snprintf(diag->state, sizeof diag->state, "%s", state);
    snprintf(diag->message, sizeof diag->message, "[dBase stand-in] %s%s", message, detail ? detail : "");
    diag->pending = 1;
    return SQL_ERROR;
}

static void close_result(Statement *s)
{
    free(s->data);
    s->data = NULL;
    s->field_count = 0;
    s->record_count = 0;
}

SQLRETURN SQL_API SQLAllocHandle(SQLSMALLINT type, SQLHANDLE input, SQLHANDLE *output)
{
    Handle *h = calloc(1, type == SQL_HANDLE_STMT ? sizeof(Statement) : sizeof(Handle));
    (void)input;
    if (!h) return SQL_ERROR;
    h->kind = type;
    *output = h;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFreeHandle(SQLSMALLINT type, SQLHANDLE handle)
{
    if (type == SQL_HANDLE_STMT) close_result((Statement *)handle);
    free(handle);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFreeStmt(SQLHSTMT handle, SQLUSMALLINT option)
{
    if (option == SQL_CLOSE) close_result((Statement *)handle);
    if (option == SQL_DROP) { close_result((Statement *)handle); free(handle); }
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLSetEnvAttr(SQLHENV h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l) { (void)h; (void)a; (void)v; (void)l; return SQL_SUCCESS; }
SQLRETURN SQL_API SQLSetConnectAttr(SQLHDBC h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l) { (void)h; (void)a; (void)v; (void)l; return SQL_SUCCESS; }
SQLRETURN SQL_API SQLSetStmtAttr(SQLHSTMT h, SQLINTEGER a, SQLPOINTER v, SQLINTEGER l) { (void)h; (void)a; (void)v; (void)l; return SQL_SUCCESS; }
SQLRETURN SQL_API SQLDisconnect(SQLHDBC h) { (void)h; return SQL_SUCCESS; }

/* The folder given by SourceDB is not needed: the query names the file. */
SQLRETURN SQL_API SQLDriverConnect(SQLHDBC h, SQLHWND window, SQLCHAR *in, SQLSMALLINT in_length,
                                   SQLCHAR *out, SQLSMALLINT out_size, SQLSMALLINT *out_length, SQLUSMALLINT completion)
{
    size_t n = in_length == SQL_NTS ? strlen((char *)in) : (size_t)in_length;
    (void)h; (void)window; (void)completion;
    if (out && out_size > 0) {
        size_t copy = n < (size_t)out_size - 1 ? n : (size_t)out_size - 1;
        memcpy(out, in, copy);
        out[copy] = 0;
    }
    if (out_length) *out_length = (SQLSMALLINT)n;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLGetInfo(SQLHDBC h, SQLUSMALLINT type, SQLPOINTER value, SQLSMALLINT size, SQLSMALLINT *length)
{
    const char *text = type == SQL_DRIVER_ODBC_VER ? "03.00" : "";
    (void)h;
    if (value && size > 0) snprintf((char *)value, (size_t)size, "%s", text);
    if (length) *length = (SQLSMALLINT)strlen(text);
    return SQL_SUCCESS;
}

static unsigned long little_endian(const unsigned char *p, int bytes)
{
    unsigned long v = 0;
    while (bytes--) v = (v << 8) | p[bytes];
    return v;
}

/* Reads the whole file named between the quotes after FROM, then its header and field descriptors. */
static SQLRETURN open_table(Statement *s, const char *sql)
{
    char path[4096];
    const char *from = strstr(sql, "FROM '"), *end;
    FILE *file;
    long at;
    if (!from) from = strstr(sql, "from '");
    if (!from || !(end = strchr(from + 6, '\''))) return fail(&s->diag, "42000", "only SELECT * FROM '<file>' is understood: ", sql);
    snprintf(path, sizeof path, "%.*s", (int)(end - from - 6), from + 6);
    if (!(file = fopen(path, "rb"))) return fail(&s->diag, "42S02", "cannot open the table file ", path);
    fseek(file, 0, SEEK_END);
    s->size = ftell(file);
    fseek(file, 0, SEEK_SET);
    s->data = malloc(s->size > 0 ? (size_t)s->size : 1);
    if (!s->data || fread(s->data, 1, (size_t)s->size, file) != (size_t)s->size) { fclose(file); close_result(s); return fail(&s->diag, "HY000", "cannot read ", path); }
    fclose(file);
    if (s->size < 33) { close_result(s); return fail(&s->diag, "HY000", "not a dBase file: ", path); }
    s->record_count = (long)little_endian(s->data + 4, 4);
    s->header_length = (long)little_endian(s->data + 8, 2);
    s->record_length = (long)little_endian(s->data + 10, 2);
    for (at = 32; at + 32 <= s->header_length && s->data[at] != 0x0D && s->field_count < 255; at += 32) {
        Field *f = &s->fields[s->field_count];
        memcpy(f->name, s->data + at, 11);
        f->name[11] = 0;
        f->type = (char)s->data[at + 11];
        f->length = s->data[at + 16];
        f->offset = s->field_count ? s->fields[s->field_count - 1].offset + s->fields[s->field_count - 1].length : 1;
        s->field_count++;
    }
    if (s->header_length + s->record_count * s->record_length > s->size) s->record_count = (s->size - s->header_length) / (s->record_length ? s->record_length : 1);
    s->current = -1;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLExecDirect(SQLHSTMT handle, SQLCHAR *text, SQLINTEGER length)
{
    Statement *s = handle;
    char sql[4200];
    snprintf(sql, sizeof sql, "%.*s", length == SQL_NTS ? (int)strlen((char *)text) : (int)length, (char *)text);
    close_result(s);
    return open_table(s, sql);
}

SQLRETURN SQL_API SQLRowCount(SQLHSTMT handle, SQLLEN *count) { (void)handle; *count = -1; return SQL_SUCCESS; }
SQLRETURN SQL_API SQLMoreResults(SQLHSTMT handle) { (void)handle; return SQL_NO_DATA; }

SQLRETURN SQL_API SQLNumResultCols(SQLHSTMT handle, SQLSMALLINT *count)
{
    *count = (SQLSMALLINT)((Statement *)handle)->field_count;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLColAttribute(SQLHSTMT handle, SQLUSMALLINT column, SQLUSMALLINT field, SQLPOINTER text,
                                  SQLSMALLINT size, SQLSMALLINT *length, SQLLEN *number)
{
    Statement *s = handle;
    Field *f;
    SQLLEN value = 0;
    if (column < 1 || column > s->field_count) return fail(&s->diag, "07009", "no such column", NULL);
    f = &s->fields[column - 1];
    switch (field) {
    case SQL_DESC_NAME: case SQL_DESC_LABEL: case SQL_DESC_BASE_COLUMN_NAME: case SQL_COLUMN_NAME:
        if (text && size > 0) snprintf((char *)text, (size_t)size, "%s", f->name);
        if (length) *length = (SQLSMALLINT)strlen(f->name);
        return SQL_SUCCESS;
    case SQL_DESC_CONCISE_TYPE: case SQL_DESC_TYPE: value = SQL_VARCHAR; break;
    case SQL_DESC_LENGTH: case SQL_DESC_OCTET_LENGTH: case SQL_COLUMN_PRECISION: case SQL_DESC_PRECISION:
    case SQL_DESC_DISPLAY_SIZE: case SQL_COLUMN_LENGTH: value = f->length; break;
    case SQL_DESC_NULLABLE: value = SQL_NULLABLE; break;
    case SQL_DESC_UPDATABLE: value = SQL_ATTR_READONLY; break;
    default: value = 0;
    }
    if (number) *number = value;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFetch(SQLHSTMT handle)
{
    Statement *s = handle;
    if (!s->data) return fail(&s->diag, "24000", "no open result", NULL);
    do s->current++;
    while (s->current < s->record_count && s->data[s->header_length + s->current * s->record_length] == '*');
    s->last_column = 0;
    return s->current < s->record_count ? SQL_SUCCESS : SQL_NO_DATA;
}

/* A field's text without the padding: character fields are padded on the right, numbers on the left. */
static void field_text(Statement *s, int column, const unsigned char **start, long *length)
{
    Field *f = &s->fields[column - 1];
    const unsigned char *p = s->data + s->header_length + s->current * s->record_length + f->offset;
    long n = f->length;
    while (n > 0 && (p[n - 1] == ' ' || p[n - 1] == 0)) n--;
    while (n > 0 && *p == ' ') { p++; n--; }
    *start = p;
    *length = n;
}

/* Text goes out as UTF-16 for SQL_C_WCHAR (lengths in bytes) or as single bytes, in pieces when the
   buffer is short, as ODBC's SQLGetData does. */
SQLRETURN SQL_API SQLGetData(SQLHSTMT handle, SQLUSMALLINT column, SQLSMALLINT target, SQLPOINTER value,
                             SQLLEN size, SQLLEN *indicator)
{
    Statement *s = handle;
    const unsigned char *text;
    long length, unit = target == SQL_C_WCHAR ? 2 : 1, left, room, i;
    if (!s->data || s->current < 0 || s->current >= s->record_count) return fail(&s->diag, "24000", "no current row", NULL);
    if (column < 1 || column > s->field_count) return fail(&s->diag, "07009", "no such column", NULL);
    if (column != s->last_column) { s->last_column = column; s->column_offset = 0; }
    else if (s->column_offset < 0) return SQL_NO_DATA;
    field_text(s, column, &text, &length);
    left = length - s->column_offset;
    if (indicator) *indicator = left * unit;
    room = size / unit - 1;
    if (room < 0) room = 0;
    if (room > left) room = left;
    for (i = 0; value && size >= unit && i <= room; i++) {
        unsigned char c = i < room ? text[s->column_offset + i] : 0;
        if (unit == 2) { ((unsigned char *)value)[2 * i] = c; ((unsigned char *)value)[2 * i + 1] = 0; }
        else ((unsigned char *)value)[i] = c;
    }
    if (room < left) {
        s->column_offset += room;
        snprintf(s->diag.state, sizeof s->diag.state, "01004");
        snprintf(s->diag.message, sizeof s->diag.message, "[dBase stand-in] data truncated");
        s->diag.pending = 1;
        return SQL_SUCCESS_WITH_INFO;
    }
    s->column_offset = -1;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLError(SQLHENV env, SQLHDBC dbc, SQLHSTMT stmt, SQLCHAR *state, SQLINTEGER *native,
                           SQLCHAR *message, SQLSMALLINT size, SQLSMALLINT *length)
{
    Handle *h = stmt ? stmt : dbc ? dbc : env;
    if (!h || !h->diag.pending) return SQL_NO_DATA;
    h->diag.pending = 0;
    if (state) memcpy(state, h->diag.state, 6);
    if (native) *native = 0;
    if (message && size > 0) snprintf((char *)message, (size_t)size, "%s", h->diag.message);
    if (length) *length = (SQLSMALLINT)strlen(h->diag.message);
    return SQL_SUCCESS;
}
