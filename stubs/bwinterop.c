/* Stand-in for BWInterOp.dll, the native trading host's callback library that LorraRel calls into.
 * It exports the seven callbacks LorraRel imports and records each call as one line, to the file named
 * by the environment variable BWINTEROP_LOG (appended), or to standard output when that is unset.
 *
 * Line: <export> TAB <encoding> TAB <argument> TAB <argument> ...
 *   encoding: how the call's strings arrived: utf8 (default string marshalling, or a char[] of ASCII
 *   text), utf16 (LPWStr), char[] (one byte per character that is not valid UTF-8, read as Latin-1), or -
 *   when every string was empty. Strings are written as UTF-8 with \t \n \r \\
 *   escaped; the four book arrays of PriceUpdateCallback as 10 comma-separated values each.
 *
 * The same export is declared by several classes with different marshalling (UTF-8 by T4InterOp and
 * OECInterOp, UTF-16 by ElnoRioInterOp, char[] by SSLSocket), so the encoding is sniffed per string.
 * Length arguments are string.Length (UTF-16 units) for either marshalling. */
#include <pthread.h>
#include <stdio.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define LEVELS 10

typedef struct { char *s; size_t n, cap; int utf16, utf8, bytes; } line_t;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static void put(line_t *l, const char *s, size_t n) {
    if (l->n + n + 1 > l->cap) {
        l->cap = (l->n + n + 1) * 2;
        l->s = realloc(l->s, l->cap);
    }
    memcpy(l->s + l->n, s, n);
    l->n += n;
    l->s[l->n] = 0;
}

static void put_char(line_t *l, unsigned cp) {
    char b[4];
    switch (cp) {
    case '\t': put(l, "\\t", 2); return;
    case '\n': put(l, "\\n", 2); return;
    case '\r': put(l, "\\r", 2); return;
    case '\\': put(l, "\\\\", 2); return;
    }
    if (cp < 0x80) { b[0] = (char)cp; put(l, b, 1); }
    else if (cp < 0x800) { b[0] = (char)(0xC0 | cp >> 6); b[1] = (char)(0x80 | (cp & 0x3F)); put(l, b, 2); }
    else if (cp < 0x10000) {
        b[0] = (char)(0xE0 | cp >> 12); b[1] = (char)(0x80 | ((cp >> 6) & 0x3F)); b[2] = (char)(0x80 | (cp & 0x3F)); put(l, b, 3);
    } else {
        b[0] = (char)(0xF0 | cp >> 18); b[1] = (char)(0x80 | ((cp >> 12) & 0x3F));
        b[2] = (char)(0x80 | ((cp >> 6) & 0x3F)); b[3] = (char)(0x80 | (cp & 0x3F)); put(l, b, 4);
    }
}

static int valid_utf8(const unsigned char *p) {
    while (*p) {
        int k = *p < 0x80 ? 0 : (*p & 0xE0) == 0xC0 ? 1 : (*p & 0xF0) == 0xE0 ? 2 : (*p & 0xF8) == 0xF0 ? 3 : -1;
        if (k < 0) return 0;
        for (p++; k > 0; k--, p++)
            if ((*p & 0xC0) != 0x80) return 0;
    }
    return 1;
}

/* UTF-16 when the length is known and the bytes hold a NUL within it or are no valid UTF-8 (UTF-8 needs
 * at least one byte per UTF-16 unit); without a length, when the second byte is NUL. */
static int is_utf16(const unsigned char *p, int len) {
    if (len > 1) return strnlen((const char *)p, (size_t)len) < (size_t)len || !valid_utf8(p);
    return len < 0 && p[1] == 0;
}

/* Appends TAB and the string; len = the caller's length argument, or -1 when the export has none. */
static void put_str(line_t *l, const void *str, int len) {
    const unsigned char *p = str;
    put(l, "\t", 1);
    if (!p || !p[0]) return;
    if (is_utf16(p, len)) {
        const uint16_t *w = str;
        l->utf16 = 1;
        for (; *w; w++) {
            unsigned cp = *w;
            if (cp >= 0xD800 && cp < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000) { cp = 0x10000 + ((cp - 0xD800) << 10) + (w[1] - 0xDC00); w++; }
            put_char(l, cp);
        }
    } else if (valid_utf8(p)) {
        l->utf8 = 1;
        for (; *p; p++) {
            if (*p == '\t' || *p == '\n' || *p == '\r' || *p == '\\') put_char(l, *p);
            else put(l, (const char *)p, 1);
        }
    } else {                                    /* char[] of one-byte (Latin-1) characters */
        l->bytes = 1;
        for (; *p; p++) put_char(l, *p);
    }
}

static void put_int(line_t *l, int v) {
    char b[16];
    put(l, b, (size_t)snprintf(b, sizeof b, "\t%d", v));
}

static void put_ints(line_t *l, const int *a) {
    char b[16];
    put(l, "\t", 1);
    for (int i = 0; i < LEVELS; i++)
        put(l, b, (size_t)snprintf(b, sizeof b, i ? ",%d" : "%d", a ? a[i] : 0));
}

/* Writes "<name> TAB <encoding>" and the collected arguments as one line. */
static int emit(const char *name, line_t *l) {
    const char *path = getenv("BWINTEROP_LOG");
    const char *enc = l->utf16 ? "utf16" : l->bytes ? "char[]" : l->utf8 ? "utf8" : "-";
    pthread_mutex_lock(&lock);
    FILE *f = path && *path ? fopen(path, "a") : stdout;
    if (f) {
        fprintf(f, "%s\t%s%s\n", name, enc, l->s ? l->s : "");
        if (f == stdout) fflush(f); else fclose(f);
    }
    pthread_mutex_unlock(&lock);
    free(l->s);
    return 0;
}

int StatusCallback(int evCode, const void *message, int messageLength) {
    line_t l = {0};
    put_int(&l, evCode); put_str(&l, message, messageLength); put_int(&l, messageLength);
    return emit("StatusCallback", &l);
}

int ExceptionCallback(int evCode, const void *text) {
    line_t l = {0};
    put_int(&l, evCode); put_str(&l, text, -1);
    return emit("ExceptionCallback", &l);
}

int PriceUpdateCallback(const void *symbol, int lastPrice, int lastTime, int lastSize,
                        const int *bidPrice, const int *bidSize, const int *askPrice, const int *askSize) {
    line_t l = {0};
    put_str(&l, symbol, -1); put_int(&l, lastPrice); put_int(&l, lastTime); put_int(&l, lastSize);
    put_ints(&l, bidPrice); put_ints(&l, bidSize); put_ints(&l, askPrice); put_ints(&l, askSize);
    return emit("PriceUpdateCallback", &l);
}

int AccountCallback(const void *account, int aLength, const void *accountBalance, int abLength) {
    line_t l = {0};
    put_str(&l, account, aLength); put_int(&l, aLength); put_str(&l, accountBalance, abLength); put_int(&l, abLength);
    return emit("AccountCallback", &l);
}

int PositionCallback(const void *account, int aLength, const void *accountBalance, int abLength,
                     const void *exchange, int eLength, const void *product, int pLength, const void *symbol, int sLength,
                     int isStartOfDay, int price, int netPos, int buys, int sells) {
    line_t l = {0};
    put_str(&l, account, aLength); put_int(&l, aLength); put_str(&l, accountBalance, abLength); put_int(&l, abLength);
    put_str(&l, exchange, eLength); put_int(&l, eLength); put_str(&l, product, pLength); put_int(&l, pLength);
    put_str(&l, symbol, sLength); put_int(&l, sLength);
    put_int(&l, isStartOfDay); put_int(&l, price); put_int(&l, netPos); put_int(&l, buys); put_int(&l, sells);
    return emit("PositionCallback", &l);
}

int OrderCallback(const void *account, int aLength, const void *exchange, int eLength, const void *product, int pLength,
                  const void *symbol, int sLength, const void *orderID, int oLength, const void *origOrderID, int ooLength,
                  const void *userName, int uLength, int tradeType, int orderType, int orderState,
                  int price, int price2, int lots, int nFilled, int lastTradePrice, int fillPrice, int fillSize,
                  int averagePrice, int timeStamp, int isFill, const void *info, int iLength) {
    line_t l = {0};
    put_str(&l, account, aLength); put_int(&l, aLength); put_str(&l, exchange, eLength); put_int(&l, eLength);
    put_str(&l, product, pLength); put_int(&l, pLength); put_str(&l, symbol, sLength); put_int(&l, sLength);
    put_str(&l, orderID, oLength); put_int(&l, oLength); put_str(&l, origOrderID, ooLength); put_int(&l, ooLength);
    put_str(&l, userName, uLength); put_int(&l, uLength);
    put_int(&l, tradeType); put_int(&l, orderType); put_int(&l, orderState);
    put_int(&l, price); put_int(&l, price2); put_int(&l, lots); put_int(&l, nFilled); put_int(&l, lastTradePrice);
    put_int(&l, fillPrice); put_int(&l, fillSize); put_int(&l, averagePrice); put_int(&l, timeStamp); put_int(&l, isFill);
    put_str(&l, info, iLength); put_int(&l, iLength);
    return emit("OrderCallback", &l);
}

int SSLCallback(int socketID, const void *text) {
    line_t l = {0};
    put_int(&l, socketID); put_str(&l, text, -1);
    return emit("SSLCallback", &l);
}
