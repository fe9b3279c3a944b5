/* Stand-in for IEEE_32M.DLL, the Windows driver of a GPIB (IEEE-488) board, for its board and
   for the instruments on the bus: not the real driver. Every bus address 0 to 30 other than the
   board's own holds a loopback instrument, whose written bytes queue up and are read back in
   order. Status 0 is success; TIMEOUT stands for every failure.
   Build: tcc -shared -o FOLDER/IEEE_32M.DLL stubs/ieee_32m.c (tcc keeps the '@' of the names) */
#include <string.h>

#define API(type, name, alias, args) type name args __asm__(alias); type name args
#define TIMEOUT 1
#define QSIZE 65536

static struct { int n; unsigned char b[QSIZE]; } q[31];
static int own, talker = -1, listener[31];
static int port, timeout, ineos, eos1, eos2, board, dma, sd488;

static int present(int a) { return a >= 0 && a <= 30 && a != own; }
static int holds(int a) { return present(a) && q[a].n > 0; }

static void put(int a, const char *s, int n)
{
    if (n > QSIZE - q[a].n) n = QSIZE - q[a].n;
    memcpy(q[a].b + q[a].n, s, n);
    q[a].n += n;
}

/* Takes up to max bytes of a's queue into r, ending after a terminator that eos names
   (0: none; 768 + c: the byte c; other: LF or CR), which is taken and not returned. */
static void take(int a, char *r, int max, int eos, int *slen, int *status)
{
    int n = 0, used = 0;
    *slen = 0;
    *status = TIMEOUT;
    if (!holds(a)) return;
    while (used < q[a].n && n < max) {
        unsigned char c = q[a].b[used++];
        if (eos >= 768 ? c == (eos & 255) : eos && (c == 10 || c == 13)) break;
        r[n++] = c;
    }
    q[a].n -= used;
    memmove(q[a].b, q[a].b + used, q[a].n);
    *slen = n;
    *status = 0;
}

static void clear(void) { memset(q, 0, sizeof q); }

API(void, initialize, "_ieee_initialize@8", (int addr, int level))
{
    own = addr;
    clear();
    talker = -1;
    memset(listener, 0, sizeof listener);
}
API(void, boardselect, "_ieee_boardselect@4", (int bd)) { board = bd; }
API(void, settimeout, "_ieee_settimeout@4", (int ms)) { timeout = ms; }
API(void, setoutputEOS, "_ieee_setoutputEOS@8", (int c1, int c2)) { eos1 = c1; eos2 = c2; }
API(void, setinputEOS, "_ieee_setinputEOS@4", (int e)) { ineos = e; }
API(void, setport, "_ieee_setport@8", (int bd, int p)) { port = p; }
API(void, dmachannel, "_ieee_dmachannel@4", (int ch)) { dma = ch; }
API(void, enable_488ex, "_ieee_enable_488ex@4", (int en)) { }
API(void, enable_488sd, "_ieee_enable_488sd@8", (int en, int t)) { sd488 = en; }

API(void, send, "_ieee_send@16", (int addr, const char *s, int slen, int *status))
{
    char term = eos2;
    *status = TIMEOUT;
    if (!present(addr)) return;
    put(addr, s, slen < 0 ? strlen(s) : slen);
    if (term) put(addr, &term, 1);
    *status = 0;
}

API(void, enter, "_ieee_enter@20", (char *r, int maxlen, int *slen, int addr, int *status))
{
    take(addr, r, maxlen, ineos, slen, status);
}

API(void, transmit, "_ieee_transmit@12", (const char *cmd, int slen, int *status))
{
    int i, a;
    if (slen < 0) slen = strlen(cmd);
    for (i = 0; i < slen; i++) {
        unsigned char c = cmd[i];
        if (c >= 0x20 && c <= 0x3E) listener[c - 0x20] = 1;
        else if (c == 0x3F) memset(listener, 0, sizeof listener);
        else if (c >= 0x40 && c <= 0x5E) talker = c - 0x40;
        else if (c == 0x5F) talker = -1;
        else if (c == 0x14) clear();
        else if (c == 0x04)
            for (a = 0; a <= 30; a++)
                if (listener[a]) q[a].n = 0;
    }
    *status = 0;
}

API(void, receive, "_ieee_receive@16", (char *s, int maxlen, int *slen, int *status))
{
    take(talker, s, maxlen, ineos, slen, status);
}

API(void, spoll, "_ieee_spoll@12", (int addr, int *poll, int *status))
{
    *poll = holds(addr) ? 16 : 0;
    *status = present(addr) ? 0 : TIMEOUT;
}

API(void, ppoll, "_ieee_ppoll@4", (int *poll))
{
    int a;
    *poll = 0;
    for (a = 0; a < 8; a++)
        if (holds(a)) *poll |= 1 << a;
}

API(int, srq, "_ieee_srq@0", (void))
{
    int a;
    for (a = 0; a <= 30; a++)
        if (holds(a)) return 1;
    return 0;
}

API(void, tarray, "_ieee_tarray@16", (short *buf, int count, int eoi, int *status))
{
    int a;
    *status = TIMEOUT;
    for (a = 0; a <= 30; a++)
        if (listener[a] && present(a)) {
            put(a, (const char *)buf, count);
            *status = 0;
        }
}

API(void, rarray, "_ieee_rarray@16", (short *buf, int count, int *slen, int *status))
{
    take(talker, (char *)buf, count, 0, slen, status);
}

API(int, listener_present, "_ieee_listener_present@4", (int addr)) { return present(addr); }
API(int, board_present, "_ieee_board_present@0", (void)) { return 1; }

API(int, feature, "_ieee_feature@4", (int f))
{
    switch (f) {
    case 0: return own;         /* IEEEListener */
    case 1: return sd488;       /* IEEE488SD */
    case 2: case 3: return 0;   /* IEEEDMA, IEEEFIFO: this board has neither */
    case 100: return port;      /* IEEEIOBASE */
    case 200: return timeout;   /* IEEETIMEOUT */
    case 201: return ineos;
    case 202: return eos1;
    case 203: return eos2;
    case 204: return board;
    case 205: return dma;
    }
    return -1;
}
