/*
 * Stand-in for the program's own "Native" library: only the entries that block reading reaches.
 *   MD5Calc  - MD5 of data[offset..offset+length), digest bytes 0-7 and 8-15 as two
 *              little-endian words (BlockPointer's record key). Hands on to libcrypto.
 *   zerofill - zeroes data[offset..offset+length).
 *   dd3      - ZLE decoding (runs of up to 64 literal bytes, runs of zeros), as Decompressor calls it.
 *   dd4      - LZ4 block decoding from source+*sourcePos into dest+*destPos, moving both positions;
 *              returns 0 (ok) or 2 (corrupt), NativeLz4.Lz4Status's values. Hands on to liblz4.
 *   fl4f     - Fletcher-4 of data[0..length): the four sums in acc0..acc3, and acc4/acc5 the
 *              folded words (acc0^acc2, acc1^acc3) that pointers with a MAC store.
 *   AesUsesHardware - 1 when the processor has AES instructions (which libcrypto then uses), else 0
 *              (DiagnosticLogger's start-up line).
 * Build: gcc -shared -fPIC -O2 -o libNative.so native.c -l:liblz4.so.1 -lcrypto  (next to the exe)
 */
#include <stdint.h>
#include <string.h>
#include <openssl/evp.h>

int LZ4_decompress_safe(const char *source, char *dest, int compressedSize, int dstCapacity);

void MD5Calc(const unsigned char *data, int offset, int length, uint64_t *hash0, uint64_t *hash1)
{
    unsigned char digest[16];
    unsigned int size = 0;

    EVP_Digest(data + offset, (size_t)length, digest, &size, EVP_md5(), NULL);
    memcpy(hash0, digest, 8);
    memcpy(hash1, digest + 8, 8);
}

void zerofill(unsigned char *data, int offset, int length)
{
    memset(data + offset, 0, (size_t)length);
}

int dd3(const unsigned char *source, unsigned char *dest, int sourceLength, int destLength)
{
    const unsigned char *src = source, *src_end = source + sourceLength;
    unsigned char *dst = dest, *dst_end = dest + destLength;

    while (src < src_end && dst < dst_end) {
        int len = 1 + *src++;
        if (len <= 64) {
            while (len-- != 0) {
                if (src >= src_end || dst >= dst_end)
                    return -1;
                *dst++ = *src++;
            }
        } else {
            len -= 64;
            while (len-- != 0) {
                if (dst >= dst_end)
                    return -1;
                *dst++ = 0;
            }
        }
    }
    return dst == dst_end ? 0 : -1;
}

int dd4(const char *source, char *dest, int *sourcePos, int *destPos, int sourceLength, int destLength)
{
    int written = LZ4_decompress_safe(source + *sourcePos, dest + *destPos, sourceLength,
                                      destLength - *destPos);
    if (written < 0)
        return 2;
    *sourcePos += sourceLength;
    *destPos += written;
    return 0;
}

void fl4f(const unsigned char *data, int length, uint64_t *acc0, uint64_t *acc1, uint64_t *acc2,
          uint64_t *acc3, uint64_t *acc4, uint64_t *acc5)
{
    uint64_t a = 0, b = 0, c = 0, d = 0;
    uint32_t word;
    int i;

    for (i = 0; i + 4 <= length; i += 4) {
        memcpy(&word, data + i, 4);
        a += word;
        b += a;
        c += b;
        d += c;
    }
    *acc0 = a;
    *acc1 = b;
    *acc2 = c;
    *acc3 = d;
    *acc4 = a ^ c;
    *acc5 = b ^ d;
}

int AesUsesHardware(void)
{
#if defined(__x86_64__) || defined(__i386__)
    return __builtin_cpu_supports("aes") ? 1 : 0;
#else
    return 0;
#endif
}
