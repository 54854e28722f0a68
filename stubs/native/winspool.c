/* Stands for winspool.drv, the Windows print spooler, for the raw printing calls: OpenPrinterW,
 * StartDocPrinterW, StartPagePrinter, WritePrinter, EndPagePrinter, EndDocPrinter, ClosePrinter.
 * The printers are the CUPS queues; a document is a CUPS job whose bytes go to the queue as they
 * are (raw). Built by stubs/native/Makefile as libwinspool.Drv.so, the name Mono probes for
 * "winspool.Drv". */
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <cups/cups.h>

typedef struct {
    char name[256];
    http_t *http;
    int job_id;
    int in_doc;
} printer_t;

typedef struct {
    const uint16_t *pDocName;
    const uint16_t *pOutputFile;
    const uint16_t *pDatatype;
} DOC_INFO_1W;

/* UTF-16 text from the caller, as UTF-8 for CUPS. */
static void utf16_to_utf8(const uint16_t *s, char *out, size_t size)
{
    size_t o = 0;
    while (s && *s && o + 4 < size) {
        uint32_t c = *s++;
        if (c >= 0xD800 && c < 0xDC00 && *s >= 0xDC00 && *s < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*s++ - 0xDC00);
        if (c < 0x80) out[o++] = c;
        else if (c < 0x800) { out[o++] = 0xC0 | c >> 6; out[o++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[o++] = 0xE0 | c >> 12; out[o++] = 0x80 | (c >> 6 & 0x3F); out[o++] = 0x80 | (c & 0x3F); }
        else { out[o++] = 0xF0 | c >> 18; out[o++] = 0x80 | (c >> 12 & 0x3F); out[o++] = 0x80 | (c >> 6 & 0x3F); out[o++] = 0x80 | (c & 0x3F); }
    }
    out[o] = 0;
}

int OpenPrinterW(const uint16_t *pPrinterName, printer_t **phPrinter, void *pDefault)
{
    char name[256];
    cups_dest_t *dest;
    printer_t *p;
    (void)pDefault;
    *phPrinter = NULL;
    utf16_to_utf8(pPrinterName, name, sizeof name);
    if (!*name || !(dest = cupsGetNamedDest(CUPS_HTTP_DEFAULT, name, NULL)))
        return 0;
    cupsFreeDests(1, dest);
    p = calloc(1, sizeof *p);
    strcpy(p->name, name);
    *phPrinter = p;
    return 1;
}

/* Returns the CUPS job id, 0 when the job could not be started. */
int StartDocPrinterW(printer_t *p, int Level, const DOC_INFO_1W *pDocInfo)
{
    char title[512] = "", type[64] = "";
    if (!p || p->in_doc || Level != 1 || !pDocInfo)
        return 0;
    utf16_to_utf8(pDocInfo->pDocName, title, sizeof title);
    utf16_to_utf8(pDocInfo->pDatatype, type, sizeof type);
    if (!p->http && !(p->http = httpConnect2(cupsServer(), ippPort(), NULL, AF_UNSPEC, cupsEncryption(), 1, 30000, NULL)))
        return 0;
    if (!(p->job_id = cupsCreateJob(p->http, p->name, title, 0, NULL)))
        return 0;
    if (cupsStartDocument(p->http, p->name, p->job_id, title,
                          (!*type || strcasecmp(type, "RAW") == 0) ? CUPS_FORMAT_RAW : CUPS_FORMAT_AUTO, 1) != HTTP_STATUS_CONTINUE) {
        cupsCancelJob2(p->http, p->name, p->job_id, 0);
        return 0;
    }
    p->in_doc = 1;
    return p->job_id;
}

int StartPagePrinter(printer_t *p)
{
    return p && p->in_doc;
}

int EndPagePrinter(printer_t *p)
{
    return p && p->in_doc;
}

int WritePrinter(printer_t *p, const void *pBuf, int cbBuf, int *pcWritten)
{
    *pcWritten = 0;
    if (!p || !p->in_doc || cbBuf < 0)
        return 0;
    if (cbBuf > 0 && cupsWriteRequestData(p->http, pBuf, cbBuf) != HTTP_STATUS_CONTINUE)
        return 0;
    *pcWritten = cbBuf;
    return 1;
}

int EndDocPrinter(printer_t *p)
{
    if (!p || !p->in_doc)
        return 0;
    p->in_doc = 0;
    return cupsFinishDocument(p->http, p->name) == IPP_STATUS_OK;
}

int ClosePrinter(printer_t *p)
{
    if (!p)
        return 0;
    if (p->in_doc)
        EndDocPrinter(p);
    if (p->http)
        httpClose(p->http);
    free(p);
    return 1;
}
