/* WindRose2.dll: the routines of it that the VB code calls. Arguments arrive by reference. */
#include <stdint.h>

/* Days since 1970-01-01 of y-m-d, proleptic Gregorian (era-based civil-day arithmetic). */
static int64_t days(int64_t y, int m, int d)
{
    int64_t era, yoe, doy;
    y -= m <= 2;
    era = (y >= 0 ? y : y - 399) / 400;
    yoe = y - era * 400;
    doy = (153 * (m + (m > 2 ? -3 : 9)) + 2) / 5 + d - 1;
    return era * 146097 + yoe * 365 + yoe / 4 - yoe / 100 + doy - 719468;
}

/* Seconds since 1970-01-01 00:00:00 (no time zone). ier: 0, or the erreur() code of the bad
   field: 15 year (1970..2038 and within Int32), 6 month, 16 day, 7 hour, 17 minute, 18 second. */
void timepack(int32_t *t, const int16_t *y, const int16_t *m, const int16_t *d, const int16_t *h,
              const int16_t *n, const int16_t *s, int32_t *ier)
{
    static const int md[12] = {31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31};
    int leap = (*y % 4 == 0 && *y % 100 != 0) || *y % 400 == 0;
    int64_t v;
    *t = 0;
    *ier = *m < 1 || *m > 12 ? 6 : *d < 1 || *d > md[*m - 1] + (*m == 2 && leap) ? 16
         : *h < 0 || *h > 23 ? 7 : *n < 0 || *n > 59 ? 17 : *s < 0 || *s > 59 ? 18 : 0;
    if (*ier) return;
    v = days(*y, *m, *d) * 86400 + *h * 3600 + *n * 60 + *s;
    if (*y < 1970 || v > INT32_MAX) *ier = 15; else *t = (int32_t)v;
}

/* Inverse of timepack. */
void timeunpack(const int32_t *t, int16_t *y, int16_t *m, int16_t *d, int16_t *h, int16_t *n, int16_t *s)
{
    int64_t T = *t, z = (T >= 0 ? T : T - 86399) / 86400, r = T - z * 86400, era, doe, yoe, doy, mp;
    z += 719468;
    era = (z >= 0 ? z : z - 146096) / 146097;
    doe = z - era * 146097;
    yoe = (doe - doe / 1460 + doe / 36524 - doe / 146096) / 365;
    doy = doe - (365 * yoe + yoe / 4 - yoe / 100);
    mp = (5 * doy + 2) / 153;
    *d = (int16_t)(doy - (153 * mp + 2) / 5 + 1);
    *m = (int16_t)(mp < 10 ? mp + 3 : mp - 9);
    *y = (int16_t)(yoe + era * 400 + (*m <= 2));
    *h = (int16_t)(r / 3600); *n = (int16_t)(r / 60 % 60); *s = (int16_t)(r % 60);
}

/* In: c[1..L] character codes, c[L+1] = 0. Out: c[1..n] single digits 0-9, four blocks of 10,
   each from a hash (FNV-1a) of the text and the block number stepped by an LCG. */
void kodikos(float *c, const int32_t *n)
{
    uint32_t h0 = 2166136261u, h = 0;
    int L = 0, i;
    while (L < *n && c[L + 1] != 0) h0 = (h0 ^ (uint32_t)(int32_t)c[++L]) * 16777619u;
    for (i = 0; i < *n; i++) {
        if (i % 10 == 0) h = (h0 ^ (uint32_t)(i / 10 + 1)) * 16777619u;
        h = h * 1664525u + 1013904223u;
        c[i + 1] = (float)((h >> 16) % 10);
    }
}
