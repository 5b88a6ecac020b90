/*
 * Stand-in for the native diffiedll.dll that 005_SolmeVik/src/Diffie.cs imports (the original is a
 * Windows DLL that can't be had here). Built with gcc as libdiffiedll.so, which Mono finds for
 * DllImport("diffiedll.dll").
 *
 * Keys: Diffie-Hellman over the 1024-bit MODP group of RFC 2409 (group 2), generator 2. Every key
 * is 128 bytes, big-endian. The big-number arithmetic is Debian's libcrypto.
 * Cipher: XTEA (64 rounds) on independent 8-byte blocks, ECB, so a buffer can be decrypted 8 bytes
 * at a time. Its 16-byte key is the first 16 bytes of SHA-256 over the tamkey key bytes.
 */
#include <string.h>
#include <stdint.h>
#include <pthread.h>
#include <openssl/bn.h>
#include <openssl/rand.h>
#include <openssl/sha.h>
#include <openssl/crypto.h>

#define KEY_LEN 128

/* The public key computed last by ComputeSendKey, handed back by GetPublicKey. */
static unsigned char last_public[KEY_LEN];
static pthread_mutex_t last_lock = PTHREAD_MUTEX_INITIALIZER;

/* out = base^exp mod p, all 128-byte big-endian. */
static void mod_exp(unsigned char *out, const unsigned char *base, const unsigned char *exp)
{
    BN_CTX *ctx = BN_CTX_new();
    BIGNUM *p = BN_get_rfc2409_prime_1024(NULL);
    BIGNUM *b = BN_bin2bn(base, KEY_LEN, NULL);
    BIGNUM *e = BN_bin2bn(exp, KEY_LEN, NULL);
    BIGNUM *r = BN_new();

    memset(out, 0, KEY_LEN);
    if (ctx && p && b && e && r && BN_mod_exp(r, b, e, p, ctx))
        BN_bn2binpad(r, out, KEY_LEN);
    BN_free(r);
    BN_free(e);
    BN_free(b);
    BN_free(p);
    BN_CTX_free(ctx);
}

void InitializeLib(void)
{
    OPENSSL_init_crypto(0, NULL);
}

/* A random exponent below 2^1023, so below p, and never zero. */
void GetRandomPrivateKey(unsigned char *barr)
{
    do {
        RAND_bytes(barr, KEY_LEN);
        barr[0] &= 0x7f;
    } while (barr[0] == 0 && barr[1] == 0);
}

/* key = 2^privkey mod p: the public key to send to the other side. */
void ComputeSendKey(unsigned char *key, const unsigned char *privkey)
{
    unsigned char g[KEY_LEN];

    memset(g, 0, KEY_LEN);
    g[KEY_LEN - 1] = 2;
    mod_exp(key, g, privkey);
    pthread_mutex_lock(&last_lock);
    memcpy(last_public, key, KEY_LEN);
    pthread_mutex_unlock(&last_lock);
}

void GetPublicKey(unsigned char *barr)
{
    pthread_mutex_lock(&last_lock);
    memcpy(barr, last_public, KEY_LEN);
    pthread_mutex_unlock(&last_lock);
}

/* key = extcomp^privkey mod p: the shared session key. */
void GetSecretKey(unsigned char *key, const unsigned char *extcomp, const unsigned char *privkey)
{
    mod_exp(key, extcomp, privkey);
}

/* Like memcmp over the 128 bytes: 0 when both keys are equal. */
int CompareKeys(const unsigned char *key1, const unsigned char *key2)
{
    int c = memcmp(key1, key2, KEY_LEN);
    return c < 0 ? -1 : (c > 0 ? 1 : 0);
}

static void cipher_key(const unsigned char *key, int tamkey, uint32_t k[4])
{
    unsigned char h[SHA256_DIGEST_LENGTH];
    int i;

    SHA256(key, tamkey > 0 ? (size_t)tamkey : 0, h);
    for (i = 0; i < 4; i++)
        k[i] = ((uint32_t)h[4 * i] << 24) | ((uint32_t)h[4 * i + 1] << 16)
             | ((uint32_t)h[4 * i + 2] << 8) | h[4 * i + 3];
}

static uint32_t get32(const unsigned char *b)
{
    return ((uint32_t)b[0] << 24) | ((uint32_t)b[1] << 16) | ((uint32_t)b[2] << 8) | b[3];
}

static void put32(unsigned char *b, uint32_t v)
{
    b[0] = (unsigned char)(v >> 24);
    b[1] = (unsigned char)(v >> 16);
    b[2] = (unsigned char)(v >> 8);
    b[3] = (unsigned char)v;
}

#define XTEA_DELTA 0x9E3779B9u
#define XTEA_CYCLES 32

static void xtea_block(const unsigned char *in, unsigned char *out, const uint32_t k[4], int decrypt)
{
    uint32_t v0 = get32(in), v1 = get32(in + 4), sum;
    int i;

    if (!decrypt) {
        sum = 0;
        for (i = 0; i < XTEA_CYCLES; i++) {
            v0 += (((v1 << 4) ^ (v1 >> 5)) + v1) ^ (sum + k[sum & 3]);
            sum += XTEA_DELTA;
            v1 += (((v0 << 4) ^ (v0 >> 5)) + v0) ^ (sum + k[(sum >> 11) & 3]);
        }
    } else {
        sum = XTEA_DELTA * XTEA_CYCLES;
        for (i = 0; i < XTEA_CYCLES; i++) {
            v1 -= (((v0 << 4) ^ (v0 >> 5)) + v0) ^ (sum + k[(sum >> 11) & 3]);
            sum -= XTEA_DELTA;
            v0 -= (((v1 << 4) ^ (v1 >> 5)) + v1) ^ (sum + k[sum & 3]);
        }
    }
    put32(out, v0);
    put32(out + 4, v1);
}

/* Whole 8-byte blocks are ciphered one by one; a tail shorter than 8 bytes is copied as it is
 * (the callers always pad to 8). result may be datos itself. */
static void crypt_buffer(const unsigned char *datos, int tam, const unsigned char *key, int tamkey,
                         unsigned char *result, int decrypt)
{
    uint32_t k[4];
    int i;

    if (tam <= 0)
        return;
    cipher_key(key, tamkey, k);
    for (i = 0; i + 8 <= tam; i += 8)
        xtea_block(datos + i, result + i, k, decrypt);
    if (i < tam)
        memmove(result + i, datos + i, (size_t)(tam - i));
}

void IEncrypt(const unsigned char *datos, int tam, const unsigned char *key, int tamkey, unsigned char *result)
{
    crypt_buffer(datos, tam, key, tamkey, result, 0);
}

void IDecrypt(const unsigned char *datos, int tam, const unsigned char *key, int tamkey, unsigned char *result)
{
    crypt_buffer(datos, tam, key, tamkey, result, 1);
}

static int hex_digit(char c)
{
    if (c >= '0' && c <= '9') return c - '0';
    if (c >= 'a' && c <= 'f') return c - 'a' + 10;
    if (c >= 'A' && c <= 'F') return c - 'A' + 10;
    return -1;
}

/* Parses pairs of hex digits into bytes until the string ends or a non-hex character comes;
 * result must hold strlen(lpScr) / 2 bytes. */
void String2Hex(const char *lpScr, unsigned char *result)
{
    int hi, lo;

    if (lpScr == NULL)
        return;
    while ((hi = hex_digit(lpScr[0])) >= 0 && (lo = hex_digit(lpScr[1])) >= 0) {
        *result++ = (unsigned char)(hi * 16 + lo);
        lpScr += 2;
    }
}
