/*
 * STAND-IN for the Windows DLLs that MonitorPC calls through DllImport and that do not exist
 * off Windows (iphlpapi.dll, kernel32.dll, user32.dll). Mapped by the <dllmap> entries in
 * src/App.config and built by MonitorPC.vbproj with the machine's cc. Only the called entry
 * points, working from Linux's own tables with the layouts and return codes that
 * Connessioni.vb reads:
 *   GetExtendedTcpTable / GetExtendedUdpTable  rows from /proc/net/{tcp,tcp6,udp,udp6},
 *                                              owning pid found through /proc/<pid>/fd;
 *   OpenProcess / QueryFullProcessImageName    /proc/<pid>/exe, as UTF-16;
 *   CloseHandle, DestroyIcon                   nothing to free here.
 */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define AF_INET_WIN 2
#define AF_INET6_WIN 23
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INVALID_PARAMETER 87

/* inode of each socket and the process that holds it */
struct proprietario { unsigned long inode; int pid; };

static struct proprietario *leggi_proprietari(size_t *quanti)
{
    size_t capienza = 256, n = 0;
    struct proprietario *elenco = malloc(capienza * sizeof *elenco);
    DIR *proc = opendir("/proc");
    struct dirent *voce;
    while (proc && (voce = readdir(proc)) != NULL) {
        int pid = atoi(voce->d_name);
        if (pid <= 0) continue;
        char percorso[64];
        snprintf(percorso, sizeof percorso, "/proc/%d/fd", pid);
        DIR *fd = opendir(percorso);
        struct dirent *f;
        while (fd && (f = readdir(fd)) != NULL) {
            char link[300], destinazione[64];
            snprintf(link, sizeof link, "/proc/%d/fd/%s", pid, f->d_name);
            ssize_t l = readlink(link, destinazione, sizeof destinazione - 1);
            if (l <= 0) continue;
            destinazione[l] = 0;
            unsigned long inode;
            if (sscanf(destinazione, "socket:[%lu]", &inode) != 1) continue;
            if (n == capienza) elenco = realloc(elenco, (capienza *= 2) * sizeof *elenco);
            elenco[n].inode = inode;
            elenco[n++].pid = pid;
        }
        if (fd) closedir(fd);
    }
    if (proc) closedir(proc);
    *quanti = n;
    return elenco;
}

static int pid_di(const struct proprietario *elenco, size_t n, unsigned long inode)
{
    for (size_t i = 0; i < n; i++)
        if (elenco[i].inode == inode) return elenco[i].pid;
    return 0; /* as Windows gives for TIME_WAIT: no owner */
}

/* Linux's tcp_states numbers -> MIB_TCP_STATE */
static int stato_mib(int stato)
{
    static const int mappa[] = {0, 5, 3, 4, 6, 7, 11, 1, 8, 10, 2, 9};
    return (stato > 0 && stato < 12) ? mappa[stato] : 0;
}

static void scrivi32(unsigned char *p, uint32_t v) { memcpy(p, &v, 4); }

/* The kernel prints each 32-bit word of an address in host order: stored back the same way,
   the bytes come out in network order. */
static void indirizzo(unsigned char *dest, const char *esadecimale, int parole)
{
    for (int i = 0; i < parole; i++) {
        char parola[9];
        memcpy(parola, esadecimale + 8 * i, 8);
        parola[8] = 0;
        scrivi32(dest + 4 * i, (uint32_t)strtoul(parola, NULL, 16));
    }
}

static void porta(unsigned char *dest, unsigned int valore)
{
    memset(dest, 0, 4);
    dest[0] = (unsigned char)(valore >> 8);
    dest[1] = (unsigned char)(valore & 0xFF);
}

/* Builds the whole table (row count, then rows) in a new buffer; returns its size. */
static size_t costruisci(int tcp, int sei, unsigned char **uscita)
{
    const char *file = tcp ? (sei ? "/proc/net/tcp6" : "/proc/net/tcp")
                           : (sei ? "/proc/net/udp6" : "/proc/net/udp");
    size_t riga = tcp ? (sei ? 56 : 24) : (sei ? 28 : 12);
    size_t capienza = 64, n = 0, nproprietari;
    unsigned char *dati = calloc(1, 4 + capienza * riga);
    struct proprietario *proprietari = leggi_proprietari(&nproprietari);
    FILE *f = fopen(file, "r");
    char linea[512];
    if (f && fgets(linea, sizeof linea, f)) { /* header */
        while (fgets(linea, sizeof linea, f)) {
            char locale[40], remoto[40];
            unsigned int portaLocale, portaRemota, st;
            unsigned long inode;
            if (sscanf(linea, " %*d: %39[0-9A-Fa-f]:%x %39[0-9A-Fa-f]:%x %x %*s %*s %*s %*s %*s %lu",
                       locale, &portaLocale, remoto, &portaRemota, &st, &inode) != 6) continue;
            if (n == capienza) {
                dati = realloc(dati, 4 + (capienza * 2) * riga);
                memset(dati + 4 + capienza * riga, 0, capienza * riga);
                capienza *= 2;
            }
            unsigned char *r = dati + 4 + n * riga;
            int pid = pid_di(proprietari, nproprietari, inode);
            if (tcp && !sei) {
                scrivi32(r, (uint32_t)stato_mib((int)st));
                indirizzo(r + 4, locale, 1);
                porta(r + 8, portaLocale);
                indirizzo(r + 12, remoto, 1);
                porta(r + 16, portaRemota);
                scrivi32(r + 20, (uint32_t)pid);
            } else if (tcp) {
                indirizzo(r, locale, 4);
                porta(r + 20, portaLocale);
                indirizzo(r + 24, remoto, 4);
                porta(r + 44, portaRemota);
                scrivi32(r + 48, (uint32_t)stato_mib((int)st));
                scrivi32(r + 52, (uint32_t)pid);
            } else if (!sei) {
                indirizzo(r, locale, 1);
                porta(r + 4, portaLocale);
                scrivi32(r + 8, (uint32_t)pid);
            } else {
                indirizzo(r, locale, 4);
                porta(r + 20, portaLocale);
                scrivi32(r + 24, (uint32_t)pid);
            }
            n++;
        }
    }
    if (f) fclose(f);
    free(proprietari);
    scrivi32(dati, (uint32_t)n);
    *uscita = dati;
    return 4 + n * riga;
}

static int tabella(int tcp, void *pTable, int *pdwSize, int ulAf)
{
    if (pdwSize == NULL || (ulAf != AF_INET_WIN && ulAf != AF_INET6_WIN)) return ERROR_INVALID_PARAMETER;
    unsigned char *dati;
    size_t necessari = costruisci(tcp, ulAf == AF_INET6_WIN, &dati);
    int esito = 0;
    if (pTable == NULL || (size_t)*pdwSize < necessari) {
        *pdwSize = (int)necessari;
        esito = ERROR_INSUFFICIENT_BUFFER;
    } else {
        memcpy(pTable, dati, necessari);
    }
    free(dati);
    return esito;
}

int GetExtendedTcpTable(void *pTable, int *pdwSize, int bOrder, int ulAf, int tableClass, int reserved)
{
    (void)bOrder; (void)tableClass; (void)reserved;
    return tabella(1, pTable, pdwSize, ulAf);
}

int GetExtendedUdpTable(void *pTable, int *pdwSize, int bOrder, int ulAf, int tableClass, int reserved)
{
    (void)bOrder; (void)tableClass; (void)reserved;
    return tabella(0, pTable, pdwSize, ulAf);
}

/* The handle is the pid itself, for a live process. */
intptr_t OpenProcess(int dwDesiredAccess, int bInheritHandle, int dwProcessId)
{
    (void)dwDesiredAccess; (void)bInheritHandle;
    char percorso[32];
    struct stat st;
    snprintf(percorso, sizeof percorso, "/proc/%d", dwProcessId);
    return (dwProcessId > 0 && stat(percorso, &st) == 0) ? (intptr_t)dwProcessId : 0;
}

int QueryFullProcessImageName(intptr_t hProcess, int dwFlags, uint16_t *lpExeName, int *lpdwSize)
{
    (void)dwFlags;
    char link[32], testo[4096];
    snprintf(link, sizeof link, "/proc/%d/exe", (int)hProcess);
    ssize_t l = readlink(link, testo, sizeof testo - 1);
    if (l <= 0 || lpdwSize == NULL) return 0;
    testo[l] = 0;

    /* UTF-8 -> UTF-16 */
    int n = 0;
    for (ssize_t i = 0; i < l;) {
        unsigned char c = (unsigned char)testo[i];
        uint32_t cp;
        int lunghezza = c < 0x80 ? 1 : (c >> 5) == 6 ? 2 : (c >> 4) == 14 ? 3 : 4;
        cp = lunghezza == 1 ? c : lunghezza == 2 ? (c & 0x1F) : lunghezza == 3 ? (c & 0x0F) : (c & 0x07);
        for (int k = 1; k < lunghezza && i + k < l; k++) cp = (cp << 6) | ((unsigned char)testo[i + k] & 0x3F);
        i += lunghezza;
        int unita = cp > 0xFFFF ? 2 : 1;
        if (n + unita + 1 > *lpdwSize) return 0;
        if (unita == 2) {
            cp -= 0x10000;
            lpExeName[n++] = (uint16_t)(0xD800 | (cp >> 10));
            lpExeName[n++] = (uint16_t)(0xDC00 | (cp & 0x3FF));
        } else {
            lpExeName[n++] = (uint16_t)cp;
        }
    }
    lpExeName[n] = 0;
    *lpdwSize = n;
    return 1;
}

int CloseHandle(intptr_t hObject) { (void)hObject; return 1; }

/* Mono's Bitmap.GetHicon handle needs no freeing. */
int DestroyIcon(intptr_t hIcon) { (void)hIcon; return 1; }
