/* Stand-in for CVAPIV01.dll, the native API of the FC502MS (S50) card reader that 009's USBRWFC502MS calls by Declare.
 * It plays the reader and one card: the "port" is a file COMn in the working directory (DataCheck.GetCOMList lists it)
 * that begins with "CVAPIV01"; the rest of the file is the card (4-byte UID, then 64 blocks of 16 bytes), made blank
 * (every sector trailer FFFFFFFFFFFF FF078069 FFFFFFFFFFFF) when the file holds only the mark. Keys are checked
 * against the trailers as a card does; writes go back to the file. 0 is success; block numbers arrive in BCD.
 * Built by ICEdit.vbproj with gcc and mapped by 009's App.config (dllmap). */
#include <stdio.h>
#include <string.h>

#define MARK "CVAPIV01"
#define MARKLEN 8
#define CARDLEN (4 + 64 * 16)

static char port[256];
static int opened;
static unsigned char card[CARDLEN];
static unsigned char key[6];
static int authSector = -1;

static int bcd(unsigned char b) { return (b >> 4) * 10 + (b & 15); }

/* Reads the card from the port file, making a blank card when the file holds only the mark. */
static int load(void) {
    FILE *f = fopen(port, "r+b");
    char mark[MARKLEN];
    if (!f) return -1;
    if (fread(mark, 1, MARKLEN, f) != MARKLEN || memcmp(mark, MARK, MARKLEN) != 0) { fclose(f); return -1; }
    if (fread(card, 1, CARDLEN, f) != CARDLEN) {
        int s;
        memset(card, 0, CARDLEN);
        card[0] = 0x5A; card[1] = 0xC3; card[2] = 0x19; card[3] = 0x7E;
        memcpy(card + 4, card, 4);
        card[8] = card[0] ^ card[1] ^ card[2] ^ card[3];
        for (s = 0; s < 16; s++) {
            unsigned char *t = card + 4 + (s * 4 + 3) * 16;
            memset(t, 0xFF, 16);
            t[6] = 0xFF; t[7] = 0x07; t[8] = 0x80; t[9] = 0x69;
        }
        fseek(f, MARKLEN, SEEK_SET);
        fwrite(card, 1, CARDLEN, f);
    }
    fclose(f);
    return 0;
}

static int save(void) {
    FILE *f = fopen(port, "r+b");
    if (!f) return -1;
    fseek(f, MARKLEN, SEEK_SET);
    fwrite(card, 1, CARDLEN, f);
    fclose(f);
    return 0;
}

short OpenComm(const char *com, int baudrate) {
    snprintf(port, sizeof port, "%s", com);
    opened = load() == 0;
    authSector = -1;
    return opened ? 0 : 1;
}

short CloseComm(void) { opened = 0; authSector = -1; return 0; }

short SetLED(int addr, unsigned char led) { return opened ? 0 : 1; }

short ActiveBuzzer(int addr, unsigned char mode, unsigned char *buffer) { return opened ? 0 : 1; }

short MF_Request(int addr, unsigned char mode, unsigned char *atq) {
    if (!opened || load() != 0) return 1;
    authSector = -1;
    atq[0] = 0x04; atq[1] = 0x00;
    return 0;
}

short MF_Anticoll(int addr, unsigned char *uid, unsigned char *status) {
    if (!opened) return 1;
    memcpy(uid, card, 4);
    *status = 0;
    return 0;
}

short MF_Select(int addr, unsigned char *uid) { return opened && memcmp(uid, card, 4) == 0 ? 0 : 1; }

short MF_LoadKey(int addr, unsigned char *k) { memcpy(key, k, 6); return opened ? 0 : 1; }

/* keyAB 0x60 checks key A (trailer bytes 0-5), 0x61 key B (bytes 10-15) of the block's sector. */
short MF_Auth(int addr, unsigned char keyAB, unsigned char *uid, unsigned char blk) {
    int s = bcd(blk) / 4;
    unsigned char *t;
    authSector = -1;
    if (!opened || s > 15 || memcmp(uid, card, 4) != 0) return 1;
    t = card + 4 + (s * 4 + 3) * 16;
    if (memcmp(key, keyAB == 0x61 ? t + 10 : t, 6) != 0) return 2;
    authSector = s;
    return 0;
}

/* Key A of a trailer reads as zeros. */
short MF_Read(int addr, unsigned char blk, unsigned char num, unsigned char *buffer) {
    int b = bcd(blk), i;
    if (!opened || authSector < 0 || b / 4 != authSector || b % 4 + num > 4) return 1;
    for (i = 0; i < num; i++) {
        memcpy(buffer + i * 16, card + 4 + (b + i) * 16, 16);
        if ((b + i) % 4 == 3) memset(buffer + i * 16, 0, 6);
    }
    return 0;
}

short MF_Write(int addr, unsigned char blk, unsigned char num, unsigned char *buffer) {
    int b = bcd(blk);
    if (!opened || authSector < 0 || b / 4 != authSector || b % 4 + num > 4 || b == 0) return 1;
    memcpy(card + 4 + b * 16, buffer, num * 16);
    return save() == 0 ? 0 : 1;
}
