/* Stand-in for the SDRplay receiver's mir_sdr_api library: no device, but a native library with
 * the calls SDRPlay makes. ReadPacket delivers, at the sample rate, a complex tone at the RF
 * frequency that MIR_SDR_TONE_MHZ sets (default 28.5 MHz), seen from the tuned frequency, with
 * an amplitude that drops with the gain reduction and a little noise, in the 12-bit range. */
#include <math.h>
#include <stdlib.h>
#include <time.h>

#define SAMPLES_PER_PACKET 252

static double fs = 1e6, rf, tone, phase;
static int gr;
static unsigned int count, seed = 1;
static struct timespec start;

static double now(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec - start.tv_sec + (t.tv_nsec - start.tv_nsec) * 1e-9;
}

int mir_sdr_Init(int gRdB, double fsMHz, double rfMHz, int bwType, int ifType, int *samplesPerPacket)
{
    const char *env = getenv("MIR_SDR_TONE_MHZ");
    gr = gRdB;
    fs = fsMHz * 1e6;
    rf = rfMHz * 1e6;
    tone = (env ? atof(env) : 28.5) * 1e6;
    count = 0;
    phase = 0;
    clock_gettime(CLOCK_MONOTONIC, &start);
    *samplesPerPacket = SAMPLES_PER_PACKET;
    return 0;
}

int mir_sdr_Uninit(void) { return 0; }
int mir_sdr_SetParam(int parameterId, int value) { return 0; }
int mir_sdr_SetDcMode(int dcCal, int speedup) { return 0; }
int mir_sdr_SetDcTrackTime(int trackTime) { return 0; }

int mir_sdr_SetGr(int gRdB, int absolute, int syncUpdate)
{
    gr = absolute ? gRdB : gr + gRdB;
    return 0;
}

int mir_sdr_ReadPacket(short *xi, short *xq, unsigned int *firstSampleNum, int *grChanged, int *rfChanged, int *fsChanged)
{
    double amplitude = 2047 * pow(10, -gr / 20.0), step = 2 * M_PI * (tone - rf) / fs;
    double wait = (count + SAMPLES_PER_PACKET) / fs - now();
    int j;
    if (wait > 0) {
        struct timespec t = { (time_t)wait, (long)((wait - (time_t)wait) * 1e9) };
        nanosleep(&t, NULL);
    }
    for (j = 0; j < SAMPLES_PER_PACKET; j++) {
        xi[j] = (short)lround(amplitude * cos(phase) + rand_r(&seed) % 5 - 2);
        xq[j] = (short)lround(amplitude * sin(phase) + rand_r(&seed) % 5 - 2);
        phase = fmod(phase + step, 2 * M_PI);
    }
    *firstSampleNum = count;
    count += SAMPLES_PER_PACKET;
    *grChanged = *rfChanged = *fsChanged = 0;
    return 0;
}
