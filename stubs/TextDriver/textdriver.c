/*
 * Stand-in for the Microsoft Text Driver (*.txt; *.csv), the one native piece: unixODBC loads
 * only shared libraries. scripts/install.sh builds it and registers it under the Windows driver
 * name. Dbq= names the folder (backslashes are path separators there, as callers pass Windows
 * paths); "SELECT * FROM [file]" returns the file's rows as text, the first line giving the
 * column names. It has only the calls that Mono's OdbcConnection.Open and OdbcDataAdapter.Fill
 * make.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sql.h>
#include <sqlext.h>

typedef struct {
    char state[6];
    char message[512];
} Diag;

typedef struct {
    Diag diag;
    char folder[1024];
} Connection;

typedef struct {
    Diag diag;
    Connection *connection;
    char **cells;   /* rows x columns, row 0 holds the column names */
    int columns, rows, current, column;
    size_t offset;  /* bytes of the current cell (current, column) already handed out by SQLGetData */
} Statement;

static void set_diag(Diag *diag, const char *state, const char *message)
{
    snprintf(diag->state, sizeof diag->state, "%s", state);
    snprintf(diag->message, sizeof diag->message, "[TextDriver] %s", message);
}

static Diag *diag_of(SQLSMALLINT type, SQLHANDLE handle)
{
    return (type == SQL_HANDLE_DBC || type == SQL_HANDLE_STMT) && handle ? (Diag *)handle : NULL;
}

static void clear_rows(Statement *stmt)
{
    for (int i = 0; i < stmt->columns * stmt->rows; i++)
        free(stmt->cells[i]);
    free(stmt->cells);
    stmt->cells = NULL;
    stmt->columns = stmt->rows = stmt->current = 0;
}

static SQLRETURN copy_text(const char *text, SQLPOINTER buffer, SQLLEN length, SQLSMALLINT *out_length)
{
    size_t size = strlen(text);
    if (out_length) *out_length = (SQLSMALLINT)size;
    if (buffer && length > 0) {
        snprintf(buffer, (size_t)length, "%s", text);
        if (size >= (size_t)length) return SQL_SUCCESS_WITH_INFO;
    }
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLAllocHandle(SQLSMALLINT type, SQLHANDLE input, SQLHANDLE *output)
{
    if (type == SQL_HANDLE_ENV) *output = calloc(1, sizeof(Diag));
    else if (type == SQL_HANDLE_DBC) *output = calloc(1, sizeof(Connection));
    else if (type == SQL_HANDLE_STMT) {
        Statement *stmt = calloc(1, sizeof(Statement));
        stmt->connection = input;
        *output = stmt;
    } else return SQL_ERROR;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFreeHandle(SQLSMALLINT type, SQLHANDLE handle)
{
    if (type == SQL_HANDLE_STMT) clear_rows(handle);
    free(handle);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFreeStmt(SQLHSTMT handle, SQLUSMALLINT option)
{
    if (option == SQL_CLOSE) clear_rows(handle);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLCloseCursor(SQLHSTMT handle)
{
    clear_rows(handle);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLSetEnvAttr(SQLHENV env, SQLINTEGER attribute, SQLPOINTER value, SQLINTEGER length)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLSetConnectAttr(SQLHDBC dbc, SQLINTEGER attribute, SQLPOINTER value, SQLINTEGER length)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLSetStmtAttr(SQLHSTMT stmt, SQLINTEGER attribute, SQLPOINTER value, SQLINTEGER length)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLDriverConnect(SQLHDBC handle, SQLHWND window, SQLCHAR *in, SQLSMALLINT in_length,
                                   SQLCHAR *out, SQLSMALLINT out_max, SQLSMALLINT *out_length, SQLUSMALLINT completion)
{
    Connection *dbc = handle;
    char text[2048];
    snprintf(text, sizeof text, "%.*s", in_length == SQL_NTS ? (int)strlen((char *)in) : in_length, (char *)in);
    for (char *pair = strtok(text, ";"); pair; pair = strtok(NULL, ";")) {
        while (isspace((unsigned char)*pair)) pair++;
        if (strncasecmp(pair, "DBQ=", 4) == 0) {
            snprintf(dbc->folder, sizeof dbc->folder, "%s", pair + 4);
            for (char *c = dbc->folder; *c; c++)
                if (*c == '\\') *c = '/';
        }
    }
    if (!dbc->folder[0]) {
        set_diag(&dbc->diag, "HY000", "The connection string names no folder (Dbq=).");
        return SQL_ERROR;
    }
    return copy_text((char *)in, out, out_max, out_length);
}

SQLRETURN SQL_API SQLDisconnect(SQLHDBC handle)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLGetInfo(SQLHDBC handle, SQLUSMALLINT type, SQLPOINTER value, SQLSMALLINT length, SQLSMALLINT *out_length)
{
    switch (type) {
    case SQL_DRIVER_ODBC_VER: return copy_text("03.00", value, length, out_length);
    case SQL_DBMS_NAME: return copy_text("TEXT", value, length, out_length);
    case SQL_DBMS_VER: return copy_text("01.00.0000", value, length, out_length);
    case SQL_DRIVER_NAME: return copy_text("textdriver.so", value, length, out_length);
    case SQL_DATABASE_NAME: return copy_text(((Connection *)handle)->folder, value, length, out_length);
    case SQL_IDENTIFIER_QUOTE_CHAR: return copy_text("`", value, length, out_length);
    }
    set_diag(&((Connection *)handle)->diag, "HYC00", "Optional feature not implemented.");
    return SQL_ERROR;
}

/* Splits one CSV line into fields; a double-quoted field may hold commas and doubled quotes. */
static int split_line(char *line, char **fields, int max)
{
    int count = 0;
    char *read = line;
    while (count < max) {
        char *start = read, *write = read;
        if (*read == '"') {
            for (read++; *read; read++) {
                if (*read == '"' && read[1] == '"') { *write++ = '"'; read++; }
                else if (*read == '"') { read++; break; }
                else *write++ = *read;
            }
            while (*read && *read != ',') read++;
        } else {
            while (*read && *read != ',') *write++ = *read++;
        }
        int last = *read == '\0';
        *write = '\0';
        fields[count++] = strdup(start);
        if (last) break;
        read++;
    }
    return count;
}

SQLRETURN SQL_API SQLExecDirect(SQLHSTMT handle, SQLCHAR *sql, SQLINTEGER sql_length)
{
    Statement *stmt = handle;
    char text[2048], name[1024], path[2100], line[65536];
    snprintf(text, sizeof text, "%.*s", sql_length == SQL_NTS ? (int)strlen((char *)sql) : (int)sql_length, (char *)sql);
    clear_rows(stmt);
    if (sscanf(text, " SELECT * FROM [%1023[^]]]", name) != 1 && sscanf(text, " select * from [%1023[^]]]", name) != 1) {
        set_diag(&stmt->diag, "42000", "Only SELECT * FROM [file] is understood.");
        return SQL_ERROR;
    }
    snprintf(path, sizeof path, "%s/%s", stmt->connection->folder, name);
    FILE *file = fopen(path, "r");
    if (!file) {
        set_diag(&stmt->diag, "42S02", "The file named in FROM was not found in the Dbq folder.");
        return SQL_ERROR;
    }
    char *fields[1024];
    while (fgets(line, sizeof line, file)) {
        line[strcspn(line, "\r\n")] = '\0';
        if (!line[0]) continue;
        int count = split_line(line, fields, 1024);
        if (stmt->rows == 0) stmt->columns = count;
        stmt->cells = realloc(stmt->cells, sizeof(char *) * stmt->columns * (stmt->rows + 1));
        for (int i = 0; i < stmt->columns; i++)
            stmt->cells[stmt->rows * stmt->columns + i] = i < count ? fields[i] : strdup("");
        for (int i = stmt->columns; i < count; i++) free(fields[i]);
        stmt->rows++;
    }
    fclose(file);
    stmt->current = 0;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLNumResultCols(SQLHSTMT handle, SQLSMALLINT *count)
{
    *count = (SQLSMALLINT)((Statement *)handle)->columns;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLRowCount(SQLHSTMT handle, SQLLEN *count)
{
    *count = -1;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLDescribeCol(SQLHSTMT handle, SQLUSMALLINT column, SQLCHAR *name, SQLSMALLINT name_max,
                                 SQLSMALLINT *name_length, SQLSMALLINT *type, SQLULEN *size, SQLSMALLINT *digits, SQLSMALLINT *nullable)
{
    Statement *stmt = handle;
    if (type) *type = SQL_VARCHAR;
    if (size) *size = 255;
    if (digits) *digits = 0;
    if (nullable) *nullable = SQL_NULLABLE;
    return copy_text(stmt->cells[column - 1], name, name_max, name_length);
}

SQLRETURN SQL_API SQLColAttribute(SQLHSTMT handle, SQLUSMALLINT column, SQLUSMALLINT field, SQLPOINTER text,
                                  SQLSMALLINT text_max, SQLSMALLINT *text_length, SQLLEN *number)
{
    Statement *stmt = handle;
    switch (field) {
    case SQL_DESC_NAME: case SQL_DESC_LABEL: case SQL_DESC_BASE_COLUMN_NAME: case SQL_COLUMN_NAME:
        return copy_text(stmt->cells[column - 1], text, text_max, text_length);
    case SQL_DESC_TYPE: case SQL_DESC_CONCISE_TYPE:
        if (number) *number = SQL_VARCHAR;
        return SQL_SUCCESS;
    case SQL_DESC_LENGTH: case SQL_DESC_OCTET_LENGTH: case SQL_DESC_DISPLAY_SIZE: case SQL_COLUMN_LENGTH: case SQL_COLUMN_PRECISION: case SQL_DESC_PRECISION:
        if (number) *number = 255;
        return SQL_SUCCESS;
    case SQL_DESC_NULLABLE: case SQL_COLUMN_NULLABLE:
        if (number) *number = SQL_NULLABLE;
        return SQL_SUCCESS;
    case SQL_DESC_TYPE_NAME: case SQL_DESC_LOCAL_TYPE_NAME:
        return copy_text("VARCHAR", text, text_max, text_length);
    case SQL_DESC_TABLE_NAME: case SQL_DESC_BASE_TABLE_NAME: case SQL_DESC_SCHEMA_NAME: case SQL_DESC_CATALOG_NAME:
        return copy_text("", text, text_max, text_length);
    }
    if (number) *number = 0;
    return copy_text("", text, text_max, text_length);
}

SQLRETURN SQL_API SQLFetch(SQLHSTMT handle)
{
    Statement *stmt = handle;
    if (stmt->current + 1 >= stmt->rows) return SQL_NO_DATA;
    stmt->current++;
    stmt->column = 0;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLGetData(SQLHSTMT handle, SQLUSMALLINT column, SQLSMALLINT type, SQLPOINTER value,
                             SQLLEN length, SQLLEN *out_length)
{
    Statement *stmt = handle;
    const char *cell = stmt->cells[stmt->current * stmt->columns + column - 1];
    size_t size = strlen(cell);
    if (column != stmt->column) {
        stmt->column = column;
        stmt->offset = 0;
    }
    if (stmt->offset > 0 && stmt->offset >= size) return SQL_NO_DATA;
    if (type == SQL_C_WCHAR) {
        /* Mono reads text as UTF-16: widen the (ASCII) cell. */
        size_t chars = length / 2 > 0 ? (size_t)length / 2 - 1 : 0, left = size - stmt->offset;
        size_t count = left < chars ? left : chars;
        for (size_t i = 0; i < count; i++) ((SQLWCHAR *)value)[i] = (unsigned char)cell[stmt->offset + i];
        if (length >= 2) ((SQLWCHAR *)value)[count] = 0;
        if (out_length) *out_length = (SQLLEN)(left * 2);
        stmt->offset += count;
        return count < left ? SQL_SUCCESS_WITH_INFO : SQL_SUCCESS;
    }
    if (out_length) *out_length = (SQLLEN)(size - stmt->offset);
    if (value && length > 0) snprintf(value, (size_t)length, "%s", cell + stmt->offset);
    size_t count = length > 0 ? (size_t)length - 1 : 0;
    if (size - stmt->offset > count) { stmt->offset += count; return SQL_SUCCESS_WITH_INFO; }
    stmt->offset = size;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLMoreResults(SQLHSTMT handle)
{
    return SQL_NO_DATA;
}

SQLRETURN SQL_API SQLGetDiagRec(SQLSMALLINT type, SQLHANDLE handle, SQLSMALLINT record, SQLCHAR *state,
                                SQLINTEGER *native, SQLCHAR *message, SQLSMALLINT message_max, SQLSMALLINT *message_length)
{
    Diag *diag = diag_of(type, handle);
    if (!diag || record != 1 || !diag->state[0]) return SQL_NO_DATA;
    if (state) memcpy(state, diag->state, 6);
    if (native) *native = 0;
    return copy_text(diag->message, message, message_max, message_length);
}
