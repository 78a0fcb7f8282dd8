/* Stand-in for the dongle API library mxnet1_api.dll, the dongles attached to it and the network licence server (which always refuses). */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define MAX_DONGLES 16
#define MEM_VARS 64 /* user memory: 64 int32 = 256 bytes a dongle */
#define ERR_DONGLE -1
#define ERR_RANGE -2

static int dongles;
static int32_t memory[MAX_DONGLES][MEM_VARS];
static uint32_t keys[MAX_DONGLES][4];
static int keys_made;

static int valid(int16_t nr) { return nr >= 1 && nr <= dongles; }

int16_t rInit_MatrixAPI(void)
{
    const char *n = getenv("MX_STUB_DONGLES");
    dongles = n ? atoi(n) : 2;
    if (dongles < 0) dongles = 0;
    if (dongles > MAX_DONGLES) dongles = MAX_DONGLES;
    for (; keys_made < MAX_DONGLES * 4; keys_made++) /* once while loaded: each dongle its own start key */
        keys[keys_made / 4][keys_made % 4] = 0x9E3779B9u * (uint32_t)(keys_made + 5);
    return 0;
}

int16_t rRelease_MatrixAPI(void) { return 0; }

int32_t rGetVersionAPI(void) { return (1 << 16) | 0; }

int16_t rDongle_Count(int16_t port) { return (int16_t)dongles; }

int32_t rDongle_Version(int16_t nr, int16_t port)
{
    return valid(nr) ? (3 << 16) | nr : ERR_DONGLE;
}

int16_t rDongle_MemSize(int16_t nr, int16_t port)
{
    return valid(nr) ? MEM_VARS * 4 : ERR_DONGLE;
}

int32_t rDongle_ReadSerNr(int32_t user_code, int16_t nr, int16_t port)
{
    return valid(nr) ? 20260000 + 17 * nr : ERR_DONGLE;
}

int16_t rDongle_ReadData(int32_t user_code, int32_t *data, int16_t max_var, int16_t nr, int16_t port)
{
    if (!valid(nr)) return ERR_DONGLE;
    if (max_var < 0 || max_var > MEM_VARS) return ERR_RANGE;
    memcpy(data, memory[nr - 1], max_var * sizeof(int32_t));
    return 0;
}

int16_t rDongle_WriteData(int32_t user_code, int32_t *data, int16_t max_var, int16_t nr, int16_t port)
{
    if (!valid(nr)) return ERR_DONGLE;
    if (max_var < 0 || max_var > MEM_VARS) return ERR_RANGE;
    memcpy(memory[nr - 1], data, max_var * sizeof(int32_t));
    return 0;
}

int16_t rDongle_WriteKey(int32_t user_code, int32_t *key_data, int16_t nr, int16_t port)
{
    if (!valid(nr)) return ERR_DONGLE;
    memcpy(keys[nr - 1], key_data, 4 * sizeof(int32_t));
    return 0;
}

/* XTEA, 32 cycles: a 64-bit block under the dongle's 128-bit key. */
static int16_t xtea(int32_t *block, int16_t nr, int decrypt)
{
    if (!valid(nr)) return ERR_DONGLE;
    const uint32_t *k = keys[nr - 1], delta = 0x9E3779B9u;
    uint32_t v0 = (uint32_t)block[0], v1 = (uint32_t)block[1], sum = decrypt ? delta * 32 : 0;
    for (int i = 0; i < 32; i++) {
        if (decrypt) {
            v1 -= (((v0 << 4) ^ (v0 >> 5)) + v0) ^ (sum + k[(sum >> 11) & 3]);
            sum -= delta;
            v0 -= (((v1 << 4) ^ (v1 >> 5)) + v1) ^ (sum + k[sum & 3]);
        } else {
            v0 += (((v1 << 4) ^ (v1 >> 5)) + v1) ^ (sum + k[sum & 3]);
            sum += delta;
            v1 += (((v0 << 4) ^ (v0 >> 5)) + v0) ^ (sum + k[(sum >> 11) & 3]);
        }
    }
    block[0] = (int32_t)v0;
    block[1] = (int32_t)v1;
    return 0;
}

int16_t rDongle_EncryptData(int32_t user_code, int32_t *block, int16_t nr, int16_t port) { return xtea(block, nr, 0); }

int16_t rDongle_DecryptData(int32_t user_code, int32_t *block, int16_t nr, int16_t port) { return xtea(block, nr, 1); }

int16_t rLogIn_MatrixNet(int32_t user_code, int16_t app_slot, int16_t nr) { return -31; /* no free application slot */ }

int16_t rLogOut_MatrixNet(int32_t user_code, int16_t app_slot, int16_t nr) { return -1; /* nothing logged in */ }
