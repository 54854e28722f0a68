/* Stands for ODBCCP32.DLL, the Windows ODBC installer, for its SQLConfigDataSource: adds, changes or
 * removes a (user) DSN through unixODBC's odbcinst, in the odbc.ini files that unixODBC's
 * SQLDataSources lists. Built by stubs/native/Makefile as libODBCCP32.DLL.so, the name Mono probes for
 * "ODBCCP32.DLL". */
#include <string.h>
#include <strings.h>
#include <odbcinst.h>

#define ODBC_ADD_DSN_REQ 1
#define ODBC_CONFIG_DSN_REQ 2
#define ODBC_REMOVE_DSN_REQ 3

/* Is NAME one of the sections of FILE (odbc.ini or odbcinst.ini)? */
static int has_section(const char *name, const char *file)
{
    char list[16384];
    int n = SQLGetPrivateProfileString(NULL, NULL, "", list, sizeof list, file);
    for (char *p = list; n > 0 && p < list + n && *p; p += strlen(p) + 1)
        if (strcasecmp(p, name) == 0)
            return 1;
    return 0;
}

/* Attributes as Windows takes them: "KEY=value" pairs, each ended by a NUL, an empty one last. */
BOOL INSTAPI SQLConfigDataSource(HWND hwndParent, WORD fRequest, LPCSTR lpszDriver, LPCSTR lpszAttributes)
{
    char dsn[256] = "";
    const char *p;
    (void)hwndParent;
    if (!lpszDriver || !lpszAttributes || !has_section(lpszDriver, "odbcinst.ini"))
        return 0;
    for (p = lpszAttributes; *p; p += strlen(p) + 1)
        if (strncasecmp(p, "DSN=", 4) == 0 && strlen(p + 4) < sizeof dsn)
            strcpy(dsn, p + 4);
    if (!*dsn)
        return 0;
    switch (fRequest) {
    case ODBC_ADD_DSN_REQ:
        if (!SQLWriteDSNToIni(dsn, lpszDriver))
            return 0;
        break;
    case ODBC_CONFIG_DSN_REQ:
        if (!has_section(dsn, "odbc.ini"))
            return 0;
        break;
    case ODBC_REMOVE_DSN_REQ:
        return has_section(dsn, "odbc.ini") && SQLRemoveDSNFromIni(dsn);
    default:
        return 0;
    }
    for (p = lpszAttributes; *p; p += strlen(p) + 1) {
        char key[256];
        const char *eq = strchr(p, '=');
        if (!eq || eq == p || (size_t)(eq - p) >= sizeof key || strncasecmp(p, "DSN=", 4) == 0)
            continue;
        memcpy(key, p, eq - p);
        key[eq - p] = 0;
        if (!SQLWritePrivateProfileString(dsn, key, eq + 1, "odbc.ini"))
            return 0;
    }
    return 1;
}
