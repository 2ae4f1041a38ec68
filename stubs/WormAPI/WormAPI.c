/* Stand-in for WormAPI.dll, the driver of the TSE (a device that cannot be had here): the worm_*
 * calls of the library, keeping each unit's state in memory by mount point, so that two contexts
 * on "E:" see one unit. Its store holds one entry a transaction step. Mapped by dllmap in the
 * library's App.config. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

enum {
    WORM_ERROR_NOERROR = 0,
    WORM_ERROR_INVALID_PARAMETER = 1,
    WORM_ERROR_EXPORT_FAILED = 10,
    WORM_ERROR_NO_TRANSACTION_IN_PROGRESS = 0x1004,
    WORM_ERROR_MAX_REGISTERED_CLIENTS_REACHED = 0x1010,
    WORM_ERROR_CLIENT_NOT_REGISTERED = 0x1011,
    WORM_ERROR_TSE_ALREADY_INITIALIZED = 0x10FD,
    WORM_ERROR_TSE_DECOMMISSIONED = 0x10FE,
    WORM_ERROR_TSE_NOT_INITIALIZED = 0x10FF,
    WORM_ERROR_AUTHENTICATION_FAILED = 0x1100,
    WORM_ERROR_AUTHENTICATION_USER_NOT_LOGGED_IN = 0x1202
};

enum { USER_ADMIN = 1, USER_TIME_ADMIN = 2 };

#define MAX_CLIENTS 16
#define CLIENT_ID_SIZE 31
#define SERIAL_SIZE 32
#define SECRET_SIZE 32

/* The layout that the library's Client structure mirrors. */
typedef struct {
    int32_t amount;
    char clientIds[MAX_CLIENTS][CLIENT_ID_SIZE];
} WormClients;

typedef struct {
    uint64_t transactionNumber, signatureCounter, logTime;
} WormTransactionResponse;

typedef struct {
    uint64_t transactionNumber, signatureCounter, logTime;
    char step[8], clientId[CLIENT_ID_SIZE], processType[64];
    unsigned char *data;
    uint64_t length;
} Entry;

typedef struct {
    unsigned char bytes[SECRET_SIZE];
    int length, failures;
} Secret;

typedef struct Unit {
    char mountPoint[64];
    unsigned char serial[SERIAL_SIZE];
    int initialized, decommissioned, selfTestPassed, loggedIn[3];
    Secret puk, pin[3];
    WormClients clients;
    int64_t timeOffset;
    uint64_t lastTransaction, signatureCounter;
    Entry *entries;
    size_t entryCount;
    struct Unit *next;
} Unit;

typedef struct {
    Unit *unit;
} Context;

typedef struct {
    Unit *unit;
    int initialized, decommissioned, selfTestPassed;
    unsigned char serial[SERIAL_SIZE];
} Info;

typedef struct {
    Unit *unit;
    size_t index;
} EntryCursor;

typedef int (*ExportCallback)(const unsigned char *chunk, uint32_t length, void *data);

static Unit *units;

static uint32_t fnv(const unsigned char *bytes, size_t length, uint32_t hash)
{
    for (size_t i = 0; i < length; i++) hash = (hash ^ bytes[i]) * 16777619u;
    return hash;
}

static Unit *unit_for(const char *mountPoint)
{
    for (Unit *u = units; u; u = u->next)
        if (strcmp(u->mountPoint, mountPoint) == 0) return u;
    Unit *u = calloc(1, sizeof(Unit));
    snprintf(u->mountPoint, sizeof u->mountPoint, "%s", mountPoint);
    uint32_t hash = fnv((const unsigned char *)mountPoint, strlen(mountPoint), 2166136261u);
    for (int i = 0; i < SERIAL_SIZE; i++) {
        hash = fnv((const unsigned char *)&i, sizeof i, hash);
        u->serial[i] = (unsigned char)hash;
    }
    u->next = units;
    units = u;
    return u;
}

static void reset(Unit *u)
{
    for (size_t i = 0; i < u->entryCount; i++) free(u->entries[i].data);
    free(u->entries);
    Unit fresh = {0};
    memcpy(fresh.mountPoint, u->mountPoint, sizeof fresh.mountPoint);
    memcpy(fresh.serial, u->serial, SERIAL_SIZE);
    fresh.next = u->next;
    *u = fresh;
}

static int set_secret(Secret *s, const unsigned char *bytes, int length)
{
    if (!bytes || length <= 0 || length > SECRET_SIZE) return 0;
    memcpy(s->bytes, bytes, (size_t)length);
    s->length = length;
    s->failures = 0;
    return 1;
}

static int same_secret(const Secret *s, const unsigned char *bytes, int length)
{
    return bytes && length == s->length && memcmp(s->bytes, bytes, (size_t)length) == 0;
}

/* A wrong secret costs one of its three tries, and the tries left are told through remainingRetries;
 * the right one gives them all back. */
static int check_secret(Secret *s, const unsigned char *bytes, int length, int *remainingRetries)
{
    if (same_secret(s, bytes, length)) {
        s->failures = 0;
        return 0;
    }
    if (s->failures < 3) s->failures++;
    if (remainingRetries) *remainingRetries = 3 - s->failures;
    return WORM_ERROR_AUTHENTICATION_FAILED;
}

static uint64_t now(Unit *u) { return (uint64_t)((int64_t)time(NULL) + u->timeOffset); }

/* 0 when the unit is set up and in service, else its error. */
static int in_service(Unit *u)
{
    if (u->decommissioned) return WORM_ERROR_TSE_DECOMMISSIONED;
    return u->initialized ? 0 : WORM_ERROR_TSE_NOT_INITIALIZED;
}

static int registered(Unit *u, const char *clientId)
{
    for (int i = 0; i < u->clients.amount; i++)
        if (strcmp(u->clients.clientIds[i], clientId) == 0) return 1;
    return 0;
}

static int add_client(Unit *u, const char *clientId)
{
    if (!clientId || !*clientId || strlen(clientId) >= CLIENT_ID_SIZE) return WORM_ERROR_INVALID_PARAMETER;
    if (registered(u, clientId)) return 0;
    if (u->clients.amount == MAX_CLIENTS) return WORM_ERROR_MAX_REGISTERED_CLIENTS_REACHED;
    strcpy(u->clients.clientIds[u->clients.amount++], clientId);
    return 0;
}

int worm_init(Context **context, const char *mountPoint)
{
    if (!context) return WORM_ERROR_INVALID_PARAMETER;
    *context = NULL;
    if (!mountPoint || !*mountPoint || strlen(mountPoint) >= 64) return WORM_ERROR_INVALID_PARAMETER;
    *context = calloc(1, sizeof(Context));
    (*context)->unit = unit_for(mountPoint);
    return 0;
}

int worm_cleanup(Context *context)
{
    if (!context) return WORM_ERROR_INVALID_PARAMETER;
    free(context);
    return 0;
}

const char *worm_getVersion(void) { return "WormAPI stand-in 1.0"; }
const char *worm_signatureAlgorithm(void) { return "ecdsa-plain-SHA384"; }
const char *worm_logTimeFormat(void) { return "unixTime"; }

/* The certificate is a text made from the serial number. With no buffer only its length is told. */
int worm_getLogMessageCertificate(Context *context, char *certificate, int32_t *length)
{
    if (!context || !length) return WORM_ERROR_INVALID_PARAMETER;
    char text[160];
    int n = snprintf(text, sizeof text, "-----BEGIN CERTIFICATE-----\n");
    for (int i = 0; i < SERIAL_SIZE; i++) n += snprintf(text + n, sizeof text - n, "%02X", context->unit->serial[i]);
    n += snprintf(text + n, sizeof text - n, "\n-----END CERTIFICATE-----\n");
    if (certificate) {
        if (*length < n) return WORM_ERROR_INVALID_PARAMETER;
        memcpy(certificate, text, (size_t)n);
    }
    *length = n;
    return 0;
}

int worm_tse_setup(Context *context, const unsigned char *seed, int seedLength, const unsigned char *adminPuk,
                   int adminPukLength, const unsigned char *adminPin, int adminPinLength,
                   const unsigned char *timeAdminPin, int timeAdminPinLength, const char *clientId)
{
    if (!context || !seed || seedLength <= 0 || !clientId || !*clientId) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    if (u->decommissioned) return WORM_ERROR_TSE_DECOMMISSIONED;
    if (u->initialized) return WORM_ERROR_TSE_ALREADY_INITIALIZED;
    Secret puk, pin, timePin;
    if (!set_secret(&puk, adminPuk, adminPukLength) || !set_secret(&pin, adminPin, adminPinLength) ||
        !set_secret(&timePin, timeAdminPin, timeAdminPinLength))
        return WORM_ERROR_INVALID_PARAMETER;
    int res = add_client(u, clientId);
    if (res) return res;
    u->puk = puk;
    u->pin[USER_ADMIN] = pin;
    u->pin[USER_TIME_ADMIN] = timePin;
    u->initialized = 1;
    return 0;
}

/* The initial credentials are digits derived from the seed. */
int worm_user_deriveInitialCredentials(Context *context, const unsigned char *seed, int seedLength,
                                       unsigned char *adminPuk, int adminPukLength, unsigned char *adminPin,
                                       int adminPinLength, unsigned char *timeAdminPin, int timeAdminPinLength)
{
    if (!context || !seed || seedLength <= 0 || !adminPuk || !adminPin || !timeAdminPin) return WORM_ERROR_INVALID_PARAMETER;
    unsigned char *out[3] = {adminPuk, adminPin, timeAdminPin};
    int lengths[3] = {adminPukLength, adminPinLength, timeAdminPinLength};
    uint32_t hash = fnv(seed, (size_t)seedLength, 2166136261u);
    for (int k = 0; k < 3; k++)
        for (int i = 0; i < lengths[k]; i++) {
            hash = fnv((const unsigned char *)&i, sizeof i, hash + (uint32_t)k);
            out[k][i] = (unsigned char)('0' + hash % 10);
        }
    return 0;
}

int worm_tse_factoryReset(Context *context)
{
    if (!context) return WORM_ERROR_INVALID_PARAMETER;
    reset(context->unit);
    return 0;
}

int worm_tse_runSelfTest(Context *context, const char *clientId)
{
    if (!context || !clientId || !*clientId) return WORM_ERROR_INVALID_PARAMETER;
    context->unit->selfTestPassed = 1;
    return 0;
}

int worm_tse_decommission(Context *context)
{
    if (!context) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    int res = in_service(u);
    if (res) return res;
    if (!u->loggedIn[USER_ADMIN]) return WORM_ERROR_AUTHENTICATION_USER_NOT_LOGGED_IN;
    u->decommissioned = 1;
    return 0;
}

int worm_user_login(Context *context, int id, const unsigned char *pin, int pinLength, int *remainingRetries)
{
    if (!context || (id != USER_ADMIN && id != USER_TIME_ADMIN)) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    int res = in_service(u);
    if (res) return res;
    res = check_secret(&u->pin[id], pin, pinLength, remainingRetries);
    if (res) return res;
    u->loggedIn[id] = 1;
    return 0;
}

int worm_user_change_pin(Context *context, int id, const unsigned char *pin, int pinLength,
                         const unsigned char *newPin, int newPinLength, int *remainingRetries)
{
    if (!context || (id != USER_ADMIN && id != USER_TIME_ADMIN)) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    int res = in_service(u);
    if (res) return res;
    res = check_secret(&u->pin[id], pin, pinLength, remainingRetries);
    if (res) return res;
    return set_secret(&u->pin[id], newPin, newPinLength) ? 0 : WORM_ERROR_INVALID_PARAMETER;
}

int worm_user_change_puk(Context *context, const unsigned char *puk, int pukLength, const unsigned char *newPuk,
                         int newPukLength, int *remainingRetries)
{
    if (!context) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    int res = in_service(u);
    if (res) return res;
    res = check_secret(&u->puk, puk, pukLength, remainingRetries);
    if (res) return res;
    return set_secret(&u->puk, newPuk, newPukLength) ? 0 : WORM_ERROR_INVALID_PARAMETER;
}

/* The admin PUK unblocks a user and gives it a new PIN. */
int worm_user_unblock(Context *context, int id, const unsigned char *puk, int pukLength,
                      const unsigned char *newPin, int newPinLength, int *remainingRetries)
{
    if (!context || (id != USER_ADMIN && id != USER_TIME_ADMIN)) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    int res = in_service(u);
    if (res) return res;
    res = check_secret(&u->puk, puk, pukLength, remainingRetries);
    if (res) return res;
    return set_secret(&u->pin[id], newPin, newPinLength) ? 0 : WORM_ERROR_INVALID_PARAMETER;
}

int worm_tse_updateTime(Context *context, uint64_t timestamp)
{
    if (!context) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    int res = in_service(u);
    if (res) return res;
    if (!u->loggedIn[USER_TIME_ADMIN]) return WORM_ERROR_AUTHENTICATION_USER_NOT_LOGGED_IN;
    u->timeOffset = (int64_t)timestamp - (int64_t)time(NULL);
    return 0;
}

int worm_tse_registerClient(Context *context, const char *clientId)
{
    if (!context) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    int res = in_service(u);
    if (res) return res;
    if (!u->loggedIn[USER_ADMIN]) return WORM_ERROR_AUTHENTICATION_USER_NOT_LOGGED_IN;
    return add_client(u, clientId);
}

int worm_tse_listRegisteredClients(Context *context, WormClients *clients)
{
    if (!context || !clients) return WORM_ERROR_INVALID_PARAMETER;
    *clients = context->unit->clients;
    return 0;
}

/* The number of the step is kept in the unit's store, and the response tells it. */
static int transaction_step(Context *context, const char *step, const char *clientId, uint64_t number,
                            const unsigned char *data, uint64_t length, const char *processType,
                            WormTransactionResponse *response)
{
    if (!context || !clientId || !*clientId || (length && !data)) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    int res = in_service(u);
    if (res) return res;
    if (!registered(u, clientId)) return WORM_ERROR_CLIENT_NOT_REGISTERED;
    if (strcmp(step, "Start") == 0) {
        number = ++u->lastTransaction;
    } else {
        int open = 0;
        for (size_t i = 0; i < u->entryCount; i++)
            if (u->entries[i].transactionNumber == number) open = strcmp(u->entries[i].step, "Finish") != 0;
        if (!open) return WORM_ERROR_NO_TRANSACTION_IN_PROGRESS;
    }
    u->entries = realloc(u->entries, (u->entryCount + 1) * sizeof(Entry));
    Entry *e = &u->entries[u->entryCount++];
    memset(e, 0, sizeof *e);
    e->transactionNumber = number;
    e->signatureCounter = ++u->signatureCounter;
    e->logTime = now(u);
    snprintf(e->step, sizeof e->step, "%s", step);
    snprintf(e->clientId, sizeof e->clientId, "%s", clientId);
    snprintf(e->processType, sizeof e->processType, "%s", processType ? processType : "");
    e->data = malloc(length ? length : 1);
    if (length) memcpy(e->data, data, length);
    e->length = length;
    if (response) {
        response->transactionNumber = number;
        response->signatureCounter = e->signatureCounter;
        response->logTime = e->logTime;
    }
    return 0;
}

WormTransactionResponse *worm_transaction_response_new(Context *context)
{
    return context ? calloc(1, sizeof(WormTransactionResponse)) : NULL;
}

int worm_transaction_start(Context *context, const char *clientId, const unsigned char *data, uint64_t length,
                           const char *processType, WormTransactionResponse *response)
{
    return transaction_step(context, "Start", clientId, 0, data, length, processType, response);
}

int worm_transaction_update(Context *context, const char *clientId, uint64_t number, const unsigned char *data,
                            uint64_t length, const char *processType, WormTransactionResponse *response)
{
    return transaction_step(context, "Update", clientId, number, data, length, processType, response);
}

int worm_transaction_finish(Context *context, const char *clientId, uint64_t number, const unsigned char *data,
                            uint64_t length, const char *processType, WormTransactionResponse *response)
{
    return transaction_step(context, "Finish", clientId, number, data, length, processType, response);
}

Info *worm_info_new(Context *context)
{
    if (!context) return NULL;
    Info *info = calloc(1, sizeof(Info));
    info->unit = context->unit;
    return info;
}

int worm_info_read(Info *info)
{
    if (!info) return WORM_ERROR_INVALID_PARAMETER;
    info->initialized = info->unit->initialized;
    info->decommissioned = info->unit->decommissioned;
    info->selfTestPassed = info->unit->selfTestPassed;
    memcpy(info->serial, info->unit->serial, SERIAL_SIZE);
    return 0;
}

int worm_info_isInitialized(Info *info) { return info && info->initialized; }
int worm_info_isDecommissioned(Info *info) { return info && info->decommissioned; }
int worm_info_hasPassedSelfTest(Info *info) { return info && info->selfTestPassed; }

int worm_info_tseSerialNumber(Info *info, const unsigned char **serial, int *length)
{
    if (!info || !serial || !length) return WORM_ERROR_INVALID_PARAMETER;
    *serial = info->serial;
    *length = SERIAL_SIZE;
    return 0;
}

EntryCursor *worm_entry_new(Context *context)
{
    if (!context) return NULL;
    EntryCursor *entry = calloc(1, sizeof(EntryCursor));
    entry->unit = context->unit;
    return entry;
}

int worm_entry_iterate_first(EntryCursor *entry)
{
    if (!entry) return WORM_ERROR_INVALID_PARAMETER;
    entry->index = 0;
    return 0;
}

int worm_entry_iterate_next(EntryCursor *entry)
{
    if (!entry) return WORM_ERROR_INVALID_PARAMETER;
    if (entry->index < entry->unit->entryCount) entry->index++;
    return 0;
}

int worm_entry_isValid(EntryCursor *entry) { return entry && entry->index < entry->unit->entryCount; }

/* A ustar archive with one file an entry, handed to the callback in chunks of 4096 bytes. */
static int export(Context *context, const char *clientId, uint64_t start, uint64_t end, ExportCallback callback,
                  void *callbackData)
{
    if (!context || !callback) return WORM_ERROR_INVALID_PARAMETER;
    Unit *u = context->unit;
    size_t size = 1024, used = 0;
    for (size_t i = 0; i < u->entryCount; i++) size += 512 + (u->entries[i].length + 511) / 512 * 512;
    unsigned char *tar = calloc(1, size);
    for (size_t i = 0; i < u->entryCount; i++) {
        Entry *e = &u->entries[i];
        if (clientId && (strcmp(e->clientId, clientId) != 0 || e->logTime < start || e->logTime > end)) continue;
        unsigned char *h = tar + used;
        snprintf((char *)h, 100, "Unixt_%llu_Sig-%llu_Log-Tra_No-%llu_%s_Client-%s.log", (unsigned long long)e->logTime,
                 (unsigned long long)e->signatureCounter, (unsigned long long)e->transactionNumber, e->step, e->clientId);
        memcpy(h + 100, "0000644", 8);
        memcpy(h + 108, "0000000", 8);
        memcpy(h + 116, "0000000", 8);
        snprintf((char *)h + 124, 12, "%011llo", (unsigned long long)e->length);
        snprintf((char *)h + 136, 12, "%011llo", (unsigned long long)e->logTime);
        memset(h + 148, ' ', 8);
        h[156] = '0';
        memcpy(h + 257, "ustar", 6);
        memcpy(h + 263, "00", 2);
        unsigned sum = 0;
        for (int k = 0; k < 512; k++) sum += h[k];
        snprintf((char *)h + 148, 8, "%06o", sum);
        memcpy(h + 512, e->data, e->length);
        used += 512 + (e->length + 511) / 512 * 512;
    }
    used += 1024;
    int res = 0;
    for (size_t offset = 0; offset < used && !res; offset += 4096) {
        size_t n = used - offset < 4096 ? used - offset : 4096;
        if (callback(tar + offset, (uint32_t)n, callbackData) != 0) res = WORM_ERROR_EXPORT_FAILED;
    }
    free(tar);
    return res;
}

int worm_export_tar(Context *context, ExportCallback callback, void *callbackData)
{
    return export(context, NULL, 0, 0, callback, callbackData);
}

int worm_export_tar_filtered_time(Context *context, uint64_t startDate, uint64_t endDate, const char *clientId,
                                  ExportCallback callback, void *callbackData)
{
    if (!clientId || !*clientId) return WORM_ERROR_INVALID_PARAMETER;
    return export(context, clientId, startDate, endDate, callback, callbackData);
}
