/* Stand-in for winscard.dll (PC/SC): one reader, "Stand-in Reader 0", holding the card described
   by the files in $PCSC_STANDIN_DIR/card (present while that folder exists). Windows layout:
   32-bit DWORDs, pointer-sized handles, ANSI strings as Mono marshals CharSet.Auto here.
   Card files: atr; select_<AID> (answer to SELECT); do_<TAG> (GET DATA answer, pindo_<TAG> when
   the PIN guards it); pin and tries (PIN and retries left); key_<REF>.pem (GENERAL AUTHENTICATE,
   9A and 9C need the PIN); desfire_<AID>/<NN> (DESFire application files); tbuffer_<AID> and
   vbuffer_<AID> (the tag and value buffers that GSC-IS VM READ BUFFER reads from the selected applet). */
#include <stdio.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <sys/stat.h>
#include <openssl/evp.h>
#include <openssl/pem.h>
#include <openssl/rsa.h>

typedef uint32_t DWORD;
typedef intptr_t HANDLE;
#define OK 0
#define E_CANCELLED 0x80100002u
#define E_INSUFFICIENT_BUFFER 0x80100008u
#define E_TIMEOUT 0x8010000Au
#define E_NO_SMARTCARD 0x8010000Cu
#define W_REMOVED_CARD 0x80100069u
#define READER "Stand-in Reader 0"
#define MAX_TRIES 3

#pragma pack(push, 4)
typedef struct { const char *reader; void *user; DWORD current, event, cbAtr; unsigned char atr[36]; } READERSTATE;
typedef struct { DWORD protocol, length; } IOREQUEST;
#pragma pack(pop)

static volatile int cancelled[256];
static HANDLE next_context = 1;
static int pin_ok, chain_len, pending_len, pending_pos;
static unsigned char chain[4096], pending[8192], selected_desfire[8];
static char selected_aid[40];

/* Each thread builds its file names in its own buffer: the monitor thread polls the card while another transmits. */
static const char *path(const char *name) {
    static __thread char buf[1024];
    const char *dir = getenv("PCSC_STANDIN_DIR");
    snprintf(buf, sizeof buf, "%s/card/%s", dir ? dir : ".", name);
    return buf;
}
static int present(void) { struct stat st; return stat(path(""), &st) == 0; }
static int read_file(const char *name, unsigned char *out, int max) {
    FILE *f = fopen(path(name), "rb");
    if (!f) return -1;
    int n = (int)fread(out, 1, max, f);
    fclose(f);
    return n;
}
static int exists(const char *name) { return access(path(name), R_OK) == 0; }
static void hex(const unsigned char *b, int n, char *out) { for (int i = 0; i < n; i++) sprintf(out + 2 * i, "%02X", b[i]); out[2 * n] = 0; }
static int tries_left(void) { char b[8] = {0}; return read_file("tries", (unsigned char *)b, 7) > 0 ? atoi(b) : MAX_TRIES; }
static void set_tries(int n) { FILE *f = fopen(path("tries"), "w"); if (f) { fprintf(f, "%d", n); fclose(f); } }

DWORD SCardEstablishContext(DWORD scope, void *r1, void *r2, HANDLE *ctx) { *ctx = next_context++ & 0xff; cancelled[*ctx] = 0; return OK; }
/* A released context (2) stays invalid and ends every wait; a cancel (1) ends one wait only. */
DWORD SCardReleaseContext(HANDLE ctx) { cancelled[ctx & 0xff] = 2; return OK; }
DWORD SCardIsValidContext(HANDLE ctx) { return cancelled[ctx & 0xff] == 2 ? 0x80100003u : OK; }
DWORD SCardCancel(HANDLE ctx) { cancelled[ctx & 0xff] = 1; return OK; }
/* Declared Unicode by the caller: the list is written as UTF-16 characters. */
DWORD SCardListReaders(HANDLE ctx, const uint16_t *groups, uint16_t *readers, DWORD *len) {
    DWORD need = sizeof READER + 1;
    for (DWORD i = 0; readers && i < need; i++) readers[i] = i < sizeof READER ? (unsigned char)READER[i] : 0;
    *len = need;
    return OK;
}
DWORD SCardGetStatusChange(HANDLE ctx, DWORD timeout, READERSTATE *states, DWORD count) {
    for (DWORD waited = 0;; waited += 50) {
        int changed = 0;
        for (DWORD i = 0; i < count; i++) {
            DWORD now = strcmp(states[i].reader, READER) ? 0x4 : present() ? 0x20 : 0x10;
            if ((states[i].current & 0x3c) != now) {
                states[i].event = now | 0x2;
                int n = now == 0x20 ? read_file("atr", states[i].atr, 36) : 0;
                states[i].cbAtr = n < 0 ? 0 : (DWORD)n;
                changed = 1;
            } else states[i].event = states[i].current & ~0x2u;
        }
        if (changed) return OK;
        if (cancelled[ctx & 0xff]) { if (cancelled[ctx & 0xff] == 1) cancelled[ctx & 0xff] = 0; return E_CANCELLED; }
        if (timeout != 0xffffffffu && waited >= timeout) return E_TIMEOUT;
        usleep(50000);
    }
}
DWORD SCardConnect(HANDLE ctx, const char *reader, DWORD share, DWORD proto, HANDLE *card, DWORD *active) {
    if (!present()) return E_NO_SMARTCARD;
    *card = 1; *active = 2; pin_ok = 0; chain_len = 0;
    return OK;
}
DWORD SCardReconnect(HANDLE card, DWORD share, DWORD proto, DWORD init, DWORD *active) { *active = 2; return present() ? OK : W_REMOVED_CARD; }
DWORD SCardDisconnect(HANDLE card, DWORD disposition) { return OK; }
DWORD SCardBeginTransaction(HANDLE card) { return present() ? OK : W_REMOVED_CARD; }
DWORD SCardEndTransaction(HANDLE card, DWORD disposition) { return OK; }
DWORD SCardCancelTransaction(HANDLE card) { return OK; }
DWORD SCardControl(HANDLE card, DWORD code, const void *in, DWORD inLen, void *out, DWORD outLen, DWORD *returned) { *returned = 0; return OK; }
DWORD SCardGetAttrib(HANDLE card, DWORD attr, unsigned char *buf, DWORD *len) {
    unsigned char atr[36];
    int n = read_file("atr", atr, 36);
    if (n < 0) return W_REMOVED_CARD;
    if (buf && *len < (DWORD)n) return E_INSUFFICIENT_BUFFER;
    if (buf) memcpy(buf, atr, n);
    *len = n;
    return OK;
}

/* Queues a response and answers its first part; the rest comes by GET RESPONSE (61 xx). */
static int respond(const unsigned char *data, int n, unsigned char *out, DWORD sw) {
    if (data != pending) memcpy(pending, data, n);
    pending_len = n;
    int part = n > 256 ? 256 : n, left = n - part;
    memcpy(out, data, part);
    pending_pos = part;
    if (left > 0) sw = 0x6100 | (left > 255 ? 0 : left);
    out[part] = sw >> 8; out[part + 1] = sw & 0xff;
    return part + 2;
}
static int status(unsigned char *out, DWORD sw) { out[0] = sw >> 8; out[1] = sw & 0xff; return 2; }

static int sign(int ref, const unsigned char *challenge, int clen, unsigned char *out) {
    char name[32];
    snprintf(name, sizeof name, "key_%02X.pem", ref);
    FILE *f = fopen(path(name), "r");
    if (!f) return status(out, 0x6A80);
    EVP_PKEY *key = PEM_read_PrivateKey(f, NULL, NULL, NULL);
    fclose(f);
    unsigned char sig[1024], resp[1100];
    size_t slen = sizeof sig;
    EVP_PKEY_CTX *pc = EVP_PKEY_CTX_new(key, NULL);
    int ok = pc && EVP_PKEY_sign_init(pc) > 0
        && (EVP_PKEY_base_id(key) != EVP_PKEY_RSA || EVP_PKEY_CTX_set_rsa_padding(pc, RSA_NO_PADDING) > 0)
        && EVP_PKEY_sign(pc, sig, &slen, challenge, clen) > 0;
    EVP_PKEY_CTX_free(pc); EVP_PKEY_free(key);
    if (!ok) return status(out, 0x6A80);
    /* 7C { 82 signature } with long-form lengths */
    int inner = 1 + (slen > 255 ? 3 : slen > 127 ? 2 : 1) + (int)slen, p = 0;
    resp[p++] = 0x7C;
    if (inner > 255) { resp[p++] = 0x82; resp[p++] = inner >> 8; resp[p++] = inner & 0xff; }
    else if (inner > 127) { resp[p++] = 0x81; resp[p++] = inner; } else resp[p++] = inner;
    resp[p++] = 0x82;
    if (slen > 255) { resp[p++] = 0x82; resp[p++] = slen >> 8; resp[p++] = slen & 0xff; }
    else if (slen > 127) { resp[p++] = 0x81; resp[p++] = slen; } else resp[p++] = slen;
    memcpy(resp + p, sig, slen);
    return respond(resp, p + (int)slen, out, 0x9000);
}

/* Reads one BER-TLV length at *p. */
static int ber_len(const unsigned char *d, int *p) {
    int n = d[(*p)++];
    if (n < 0x80) return n;
    int v = 0;
    for (int k = n & 0x7f; k > 0; k--) v = v << 8 | d[(*p)++];
    return v;
}

static int apdu(const unsigned char *cmd, int len, unsigned char *out) {
    unsigned char cla = cmd[0], ins = cmd[1], p2 = cmd[3], buf[8192];
    int lc = len > 5 ? cmd[4] : 0;
    const unsigned char *data = cmd + 5;
    char name[64], h[40];
    if (cla == 0x90) { /* DESFire native commands, wrapped */
        if (ins == 0x5A) {
            hex(data, 3, h); snprintf(name, sizeof name, "desfire_%s", h);
            if (!exists(name)) return status(out, 0x91A0);
            memcpy(selected_desfire, h, 7);
            return status(out, 0x9100);
        }
        if (ins == 0xBD) {
            snprintf(name, sizeof name, "desfire_%s/%02X", (char *)selected_desfire, data[0]);
            int n = read_file(name, buf, sizeof buf);
            return n < 0 ? status(out, 0x91F0) : respond(buf, n, out, 0x9100);
        }
        return status(out, 0x911C);
    }
    if (cla & 0x10) { memcpy(chain + chain_len, data, lc); chain_len += lc; return status(out, 0x9000); }
    if (chain_len) { memcpy(chain + chain_len, data, lc); lc += chain_len; data = chain; chain_len = 0; }
    switch (ins) {
    case 0xA4: { /* SELECT by AID */
        hex(data, lc, h); snprintf(name, sizeof name, "select_%s", h);
        int n = read_file(name, buf, sizeof buf);
        if (n < 0) return status(out, 0x6A82);
        strcpy(selected_aid, h);
        return respond(buf, n, out, 0x9000);
    }
    case 0x52: { /* GSC-IS READ BUFFER: P1 P2 offset, data: 01 tag / 02 value buffer, byte count */
        snprintf(name, sizeof name, "%cbuffer_%s", data[0] == 1 ? 't' : 'v', selected_aid);
        int n = read_file(name, buf, sizeof buf), offset = cmd[2] << 8 | p2;
        if (n < 0) return status(out, 0x6A82);
        int count = offset >= n ? 0 : n - offset < data[1] ? n - offset : data[1];
        return respond(buf + offset, count, out, 0x9000);
    }
    case 0xC0: { /* GET RESPONSE */
        int left = pending_len - pending_pos;
        if (left <= 0) return status(out, 0x6985);
        memmove(pending, pending + pending_pos, left);
        return respond(pending, left, out, 0x9000);
    }
    case 0xCB: { /* GET DATA: 5C len tag */
        hex(data + 2, data[1], h);
        snprintf(name, sizeof name, "do_%s", h);
        if (!exists(name)) {
            snprintf(name, sizeof name, "pindo_%s", h);
            if (!exists(name)) return status(out, 0x6A82);
            if (!pin_ok) return status(out, 0x6982);
        }
        int n = read_file(name, buf, sizeof buf);
        return n < 0 ? status(out, 0x6A82) : respond(buf, n, out, 0x9000);
    }
    case 0x20: { /* VERIFY */
        int tries = tries_left();
        if (tries <= 0) return status(out, 0x6983);
        if (lc == 0) return status(out, pin_ok ? 0x9000 : 0x63C0 | tries);
        unsigned char pin[8];
        memset(pin, 0xff, 8);
        int n = read_file("pin", buf, 8);
        memcpy(pin, buf, n < 0 ? 0 : n);
        if (lc == 8 && memcmp(pin, data, 8) == 0) { pin_ok = 1; set_tries(MAX_TRIES); return status(out, 0x9000); }
        pin_ok = 0; set_tries(--tries);
        return status(out, 0x63C0 | tries);
    }
    case 0x87: { /* GENERAL AUTHENTICATE: 7C { 82 00, 81 challenge } */
        if ((p2 == 0x9A || p2 == 0x9C) && !pin_ok) return status(out, 0x6982);
        int p = 1; ber_len(data, &p);
        while (p < lc) {
            unsigned char tag = data[p++];
            int n = ber_len(data, &p);
            if (tag == 0x81) return sign(p2, data + p, n, out);
            p += n;
        }
        return status(out, 0x6A80);
    }
    }
    return status(out, 0x6D00);
}

DWORD SCardTransmit(HANDLE card, IOREQUEST *send, const unsigned char *cmd, DWORD len, IOREQUEST *recv, unsigned char *out, DWORD *outLen) {
    if (!present()) return W_REMOVED_CARD;
    unsigned char resp[8192];
    int n = apdu(cmd, (int)len, resp);
    if ((DWORD)n > *outLen) return E_INSUFFICIENT_BUFFER;
    memcpy(out, resp, n);
    *outLen = n;
    return OK;
}
