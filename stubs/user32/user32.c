/*
 * Stand-in for user32.dll's DDEML client calls that DDE_Control makes, and for the provider's DDE
 * server behind them, so that the program runs under Mono off Windows. It is not DDEML and not a
 * provider program: built as libuser32.so, which Mono binds to DllImport("user32.dll").
 *
 * The provider: a conversation with service S and topic T opens only while the file "S.T.dde"
 * exists in the folder named by DDE_STUB_DIR (the current folder when unset). Its lines are
 * item=value. XTYP_REQUEST answers the item's value as the file holds it then (plain bytes, no
 * NUL); XTYP_ADVSTART links an item the file holds and XTYP_ADVSTOP ends the link. While a
 * conversation is open a thread re-reads the files every 200 ms and sends XTYP_ADVDATA for each
 * linked item whose value changed, unless DdeEnableCallback has disabled that conversation. The
 * thread ends when the last conversation closes.
 */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

#define XTYP_ADVDATA 0x4010
#define XTYP_ADVSTART 0x1030
#define XTYP_ADVSTOP 0x8040
#define XTYP_REQUEST 0x20B0
#define CF_TEXT 1
#define EC_DISABLE 0x8
#define DMLERR_INVALIDPARAMETER 0x4006
#define DMLERR_NOTPROCESSED 0x4009
#define DMLERR_NO_CONV_ESTABLISHED 0x400A
#define DMLERR_SYS_ERROR 0x400F
#define MAX_INST 64
#define MAX_CONV 64

typedef intptr_t (*DdeCallback)(int uType, int uFmt, intptr_t hConv, intptr_t hsz1, intptr_t hsz2,
                                intptr_t hData, intptr_t dwData1, intptr_t dwData2);
typedef struct { int used; DdeCallback callback; int last_error; } Instance;
typedef struct { intptr_t item; char *last; } Link;
typedef struct { int used, disabled, nlinks; int inst; intptr_t service, topic; unsigned gen; Link *links; } Conversation;
typedef struct { int size; unsigned char bytes[]; } Data;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Instance instances[MAX_INST];      /* an instance id is its index + 1 */
static Conversation convs[MAX_CONV];      /* a conversation handle is its index + 1 */
static int open_convs, polling;
static unsigned generation;
static char **strings;                    /* a string handle is its index + 1 */
static int *string_refs, nstrings;

static Instance *instance_of(int id) {
    return id > 0 && id <= MAX_INST && instances[id - 1].used ? &instances[id - 1] : NULL;
}
static Conversation *conv_of(intptr_t h) {
    return h > 0 && h <= MAX_CONV && convs[h - 1].used ? &convs[h - 1] : NULL;
}
static const char *string_of(intptr_t h) {
    return h > 0 && h <= nstrings ? strings[h - 1] : NULL;
}
static void set_error(int id, int error) {
    Instance *in = instance_of(id);
    if (in) in->last_error = error;
}

/* The provider file of a conversation, whole, or NULL when it does not exist. */
static char *read_provider(const Conversation *c) {
    const char *dir = getenv("DDE_STUB_DIR");
    char path[4096];
    snprintf(path, sizeof path, "%s/%s.%s.dde", dir && *dir ? dir : ".", string_of(c->service),
             string_of(c->topic));
    FILE *f = fopen(path, "rb");
    if (!f) return NULL;
    size_t size = 0, got;
    char *text = malloc(1);
    char chunk[4096];
    while ((got = fread(chunk, 1, sizeof chunk, f)) > 0) {
        text = realloc(text, size + got + 1);
        memcpy(text + size, chunk, got);
        size += got;
    }
    fclose(f);
    text[size] = 0;
    return text;
}

/* The value of item in the provider's text, or NULL when the text does not hold the item. */
static char *find_value(const char *text, const char *item) {
    size_t len = strlen(item);
    for (const char *line = text; line && *line; line = strchr(line, '\n') ? strchr(line, '\n') + 1 : NULL) {
        if (strncasecmp(line, item, len) != 0 || line[len] != '=') continue;
        const char *value = line + len + 1;
        size_t n = strcspn(value, "\r\n");
        char *copy = malloc(n + 1);
        memcpy(copy, value, n);
        copy[n] = 0;
        return copy;
    }
    return NULL;
}

static char *lookup(const Conversation *c, intptr_t item) {
    char *text = read_provider(c);
    char *value = text && string_of(item) ? find_value(text, string_of(item)) : NULL;
    free(text);
    return value;
}

static Data *make_data(const char *value) {
    int size = (int)strlen(value);
    Data *d = malloc(sizeof(Data) + size);
    d->size = size;
    memcpy(d->bytes, value, size);
    return d;
}

static void keep_string(intptr_t h) { string_refs[h - 1]++; }
static void release_string(intptr_t h) {
    if (--string_refs[h - 1] > 0) return;
    free(strings[h - 1]);
    strings[h - 1] = NULL;
}

static void close_conv(Conversation *c) {
    for (int l = 0; l < c->nlinks; l++) {
        release_string(c->links[l].item);
        free(c->links[l].last);
    }
    free(c->links);
    release_string(c->service);
    release_string(c->topic);
    memset(c, 0, sizeof *c);
    open_convs--;
}

static void *poll_provider(void *unused) {
    pthread_mutex_lock(&lock);
    while (open_convs > 0) {
        pthread_mutex_unlock(&lock);
        usleep(200000);
        pthread_mutex_lock(&lock);
        for (int i = 0; i < MAX_CONV; i++) {
            Conversation *c = &convs[i];
            if (!c->used || c->disabled || c->nlinks == 0) continue;
            char *text = read_provider(c);
            unsigned gen = c->gen;
            for (int l = 0; text && l < c->nlinks; l++) {
                intptr_t item = c->links[l].item;
                char *value = find_value(text, string_of(item));
                if (!value || strcmp(value, c->links[l].last) == 0) {
                    free(value);
                    continue;
                }
                free(c->links[l].last);
                c->links[l].last = value;
                DdeCallback callback = instances[c->inst - 1].callback;
                intptr_t topic = c->topic;
                Data *data = make_data(value);
                /* The callback may call back into this library, so the lock is not held. */
                pthread_mutex_unlock(&lock);
                callback(XTYP_ADVDATA, CF_TEXT, i + 1, topic, item, (intptr_t)data, 0, 0);
                pthread_mutex_lock(&lock);
                free(data);
                if (!c->used || c->gen != gen || c->disabled) break;
            }
            free(text);
        }
    }
    polling = 0;
    pthread_mutex_unlock(&lock);
    return unused;
}

int DdeInitialize(int *pidInst, DdeCallback pfnCallback, int afCmd, int ulRes) {
    int result = DMLERR_SYS_ERROR;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_INST; i++) {
        if (instances[i].used) continue;
        instances[i].used = 1;
        instances[i].callback = pfnCallback;
        instances[i].last_error = 0;
        *pidInst = i + 1;
        result = 0;
        break;
    }
    pthread_mutex_unlock(&lock);
    return result;
}

int DdeUninitialize(int idInst) {
    pthread_mutex_lock(&lock);
    Instance *in = instance_of(idInst);
    if (in) {
        for (int i = 0; i < MAX_CONV; i++)
            if (convs[i].used && convs[i].inst == idInst) close_conv(&convs[i]);
        in->used = 0;
    }
    pthread_mutex_unlock(&lock);
    return in != NULL;
}

intptr_t DdeCreateStringHandle(int idInst, const char *psz, int iCodePage) {
    intptr_t h = 0;
    pthread_mutex_lock(&lock);
    if (instance_of(idInst) && psz) {
        int free_slot = -1;
        for (int i = 0; i < nstrings && !h; i++) {
            if (strings[i] && strcmp(strings[i], psz) == 0) h = i + 1;
            else if (!strings[i] && free_slot < 0) free_slot = i;
        }
        if (!h) {
            if (free_slot < 0) {
                free_slot = nstrings++;
                strings = realloc(strings, nstrings * sizeof *strings);
                string_refs = realloc(string_refs, nstrings * sizeof *string_refs);
            }
            strings[free_slot] = strdup(psz);
            string_refs[free_slot] = 0;
            h = free_slot + 1;
        }
        keep_string(h);
    }
    pthread_mutex_unlock(&lock);
    return h;
}

int DdeFreeStringHandle(int idInst, intptr_t hsz) {
    pthread_mutex_lock(&lock);
    int ok = instance_of(idInst) && string_of(hsz);
    if (ok) release_string(hsz);
    pthread_mutex_unlock(&lock);
    return ok;
}

int DdeQueryString(int idInst, intptr_t hsz, char *psz, int cchMax, int iCodePage) {
    pthread_mutex_lock(&lock);
    const char *s = instance_of(idInst) ? string_of(hsz) : NULL;
    int len = s ? (int)strlen(s) : 0;
    if (s && psz && cchMax > 0) {
        if (len > cchMax - 1) len = cchMax - 1;
        memcpy(psz, s, len);
        psz[len] = 0;
    }
    pthread_mutex_unlock(&lock);
    return len;
}

intptr_t DdeConnect(int idInst, intptr_t hszService, intptr_t hszTopic, void *pCC) {
    intptr_t h = 0;
    pthread_mutex_lock(&lock);
    if (!instance_of(idInst) || !string_of(hszService) || !string_of(hszTopic)) {
        set_error(idInst, DMLERR_INVALIDPARAMETER);
        pthread_mutex_unlock(&lock);
        return 0;
    }
    Conversation probe = {.service = hszService, .topic = hszTopic};
    char *text = read_provider(&probe);
    for (int i = 0; text && i < MAX_CONV && !h; i++) {
        if (convs[i].used) continue;
        convs[i] = probe;
        convs[i].used = 1;
        convs[i].inst = idInst;
        convs[i].gen = ++generation;
        keep_string(hszService);
        keep_string(hszTopic);
        open_convs++;
        h = i + 1;
    }
    free(text);
    if (!h) set_error(idInst, DMLERR_NO_CONV_ESTABLISHED);
    if (h && !polling) {
        pthread_t thread;
        polling = pthread_create(&thread, NULL, poll_provider, NULL) == 0;
        if (polling) pthread_detach(thread);
    }
    pthread_mutex_unlock(&lock);
    return h;
}

int DdeDisconnect(intptr_t hConv) {
    pthread_mutex_lock(&lock);
    Conversation *c = conv_of(hConv);
    if (c) close_conv(c);
    pthread_mutex_unlock(&lock);
    return c != NULL;
}

int DdeEnableCallback(int idInst, intptr_t hConv, int wCmd) {
    int ok = 0;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_CONV; i++) {
        if (!convs[i].used || convs[i].inst != idInst || (hConv && hConv != i + 1)) continue;
        convs[i].disabled = wCmd == EC_DISABLE;
        ok = 1;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

intptr_t DdeClientTransaction(void *pData, int cbData, intptr_t hConv, intptr_t hszItem, int wFmt,
                              int wType, int dwTimeout, int *pdwResult) {
    intptr_t result = 0;
    pthread_mutex_lock(&lock);
    Conversation *c = conv_of(hConv);
    if (pdwResult) *pdwResult = 0;
    if (!c || !string_of(hszItem)) {
        pthread_mutex_unlock(&lock);
        return 0;
    }
    int l = 0;
    while (l < c->nlinks && strcasecmp(string_of(c->links[l].item), string_of(hszItem)) != 0) l++;
    if (wType == XTYP_REQUEST || (wType == XTYP_ADVSTART && l == c->nlinks)) {
        char *value = lookup(c, hszItem);
        if (value && wType == XTYP_REQUEST) {
            result = (intptr_t)make_data(value);
            free(value);
        } else if (value) {
            c->links = realloc(c->links, (c->nlinks + 1) * sizeof *c->links);
            c->links[c->nlinks++] = (Link){hszItem, value};
            keep_string(hszItem);
            result = 1;
        }
    } else if (wType == XTYP_ADVSTART) {
        result = 1;
    } else if (wType == XTYP_ADVSTOP && l < c->nlinks) {
        release_string(c->links[l].item);
        free(c->links[l].last);
        c->links[l] = c->links[--c->nlinks];
        result = 1;
    }
    if (!result) set_error(c->inst, DMLERR_NOTPROCESSED);
    pthread_mutex_unlock(&lock);
    return result;
}

int DdeGetData(intptr_t hData, unsigned char *pDst, int cbMax, int cbOff) {
    Data *d = (Data *)hData;
    if (!d || cbOff < 0 || cbOff > d->size) return 0;
    if (!pDst) return d->size;
    int n = d->size - cbOff < cbMax ? d->size - cbOff : cbMax;
    memcpy(pDst, d->bytes + cbOff, n);
    return n;
}

int DdeFreeDataHandle(intptr_t hData) {
    free((Data *)hData);
    return hData != 0;
}

int DdeGetLastError(int idInst) {
    pthread_mutex_lock(&lock);
    Instance *in = instance_of(idInst);
    int error = in ? in->last_error : 0;
    if (in) in->last_error = 0;
    pthread_mutex_unlock(&lock);
    return error;
}
