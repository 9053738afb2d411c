/*
 * Stand-in for winmm.dll on this machine, built as libwinmm.so: Mono loads it for the
 * "winmm.dll" that ActEngine.PlaySoundById calls when its folder is on LD_LIBRARY_PATH.
 * It drives no sound device. PlaySound reads the memory image's RIFF/WAVE header and fmt
 * chunk, returns FALSE for anything that is not a WAVE, and for a WAVE writes one line to
 * stderr (byte count, sample rate, channels, bits, sync or async) and returns TRUE.
 */
#include <stdio.h>
#include <string.h>

#define SND_ASYNC  0x1
#define SND_MEMORY 0x4

static unsigned int u16(const unsigned char *p) { return p[0] | p[1] << 8; }
static unsigned int u32(const unsigned char *p) { return u16(p) | u16(p + 2) << 16; }

int PlaySound(const unsigned char *sound, void *hmod, unsigned int flags)
{
    (void)hmod;
    if (sound == NULL || !(flags & SND_MEMORY)) return 0;
    if (memcmp(sound, "RIFF", 4) != 0 || memcmp(sound + 8, "WAVE", 4) != 0) return 0;

    unsigned int size = u32(sound + 4) + 8;
    unsigned int pos = 12;
    while (pos + 8 <= size) {
        const unsigned char *chunk = sound + pos;
        unsigned int len = u32(chunk + 4);
        if (memcmp(chunk, "fmt ", 4) == 0 && len >= 16 && pos + 8 + len <= size) {
            fprintf(stderr, "winmm stand-in: PlaySound WAVE %u bytes, %u Hz, %u channel(s), %u bits, %s\n",
                    size, u32(chunk + 12), u16(chunk + 10), u16(chunk + 22),
                    (flags & SND_ASYNC) ? "async" : "sync");
            return 1;
        }
        pos += 8 + len + (len & 1);
    }
    return 0;
}
