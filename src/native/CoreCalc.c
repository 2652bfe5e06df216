/* CoreCalc.dll: the binning statistics that IEA_Module1 declares. Every argument arrives by
   reference; a statistics array a(10, nbin) is row-major, so a(k, i) is st[k*nbin + i]. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <math.h>

#define NQ 10 /* mean, SDV, min, max, sum, median, P5, P25, P75, P95 */
#define DIR_UMIN 2 /* std_DIR_bin keeps speed bins >= this (2: U >= 3.75 m/s) */
#define OK(v) (isfinite(v) && (v) < 999) /* 999.999 marks an invalid record (IEA_Module1.RelShExperrorVsDir) */

static int cmpf(const void *a, const void *b)
{
    float x = *(const float *)a, y = *(const float *)b;
    return (x > y) - (x < y);
}

/* Percentile by linear interpolation between closest ranks (as Excel PERCENTILE.INC). */
static float pct(const float *v, int n, double p)
{
    double r = p * (n - 1);
    int i = (int)r;
    return i + 1 < n ? (float)(v[i] + (r - i) * (v[i + 1] - v[i])) : v[n - 1];
}

/* The NQ statistics of v[0..n-1] (sorted in place) into s[k*stride]; sample SDV (n-1), 0 for n<2. */
static void stats(float *v, int n, float *s, int stride)
{
    static const double p[5] = {.5, .05, .25, .75, .95};
    double sum = 0, sq = 0, m;
    int i;
    if (n < 1) return;
    qsort(v, n, sizeof *v, cmpf);
    for (i = 0; i < n; i++) sum += v[i];
    m = sum / n;
    for (i = 0; i < n; i++) sq += (v[i] - m) * (v[i] - m);
    s[0] = (float)m;
    s[stride] = n > 1 ? (float)sqrt(sq / (n - 1)) : 0;
    s[2 * stride] = v[0];
    s[3 * stride] = v[n - 1];
    s[4 * stride] = (float)sum;
    for (i = 0; i < 5; i++) s[(5 + i) * stride] = pct(v, n, p[i]);
}

/* Statistics of x per 0-based bin bi[j] (-1: skipped); empty bins stay 0. Frees bi. */
static void binstats(const float *x, int *bi, int np, int nbin, float *st, int32_t *cnt)
{
    float *v = malloc((np > 0 ? np : 1) * sizeof *v);
    int *pos = calloc(nbin + 1, sizeof *pos), j, b;
    memset(st, 0, NQ * nbin * sizeof *st);
    memset(cnt, 0, nbin * sizeof *cnt);
    for (j = 0; j < np; j++)
        if (bi[j] >= 0 && OK(x[j])) cnt[bi[j]]++; else bi[j] = -1;
    for (b = 0; b < nbin; b++) pos[b + 1] = pos[b] + cnt[b];
    for (j = 0; j < np; j++)
        if (bi[j] >= 0) v[pos[bi[j]]++] = x[j];
    for (b = 0; b < nbin; b++) stats(v + pos[b] - cnt[b], cnt[b], st + b, nbin);
    free(v); free(pos); free(bi);
}

/* 1-based bin numbers b to 0-based; opt 6 also drops records whose mask w is 0. */
static int *tobins(const int8_t *b, int np, int nbin, int opt, const float *w)
{
    int *bi = malloc((np > 0 ? np : 1) * sizeof *bi), j;
    for (j = 0; j < np; j++)
        bi[j] = b[j] >= 1 && b[j] <= nbin && (opt != 6 || w[j] != 0) ? b[j] - 1 : -1;
    return bi;
}

/* s2..s6 = mean, SDV, min, max, sum of the valid x[0..n-1] (s4..s6 may share one address). */
void basicstats(const float *x, const int32_t *n, float *s2, float *s3, float *s4, float *s5, float *s6)
{
    float s[NQ] = {0}, *v = malloc((*n > 0 ? *n : 1) * sizeof *v);
    int j, k = 0;
    for (j = 0; j < *n; j++)
        if (OK(x[j])) v[k++] = x[j];
    stats(v, k, s, 1);
    *s2 = s[0]; *s3 = s[1]; *s4 = s[2]; *s5 = s[3]; *s6 = s[4];
    free(v);
}

void std_U_bin(const float *x, const int32_t *np, const int32_t *nbin, const int8_t *b, float *st,
               int32_t *cnt, const int32_t *opt, const float *w)
{
    binstats(x, tobins(b, *np, *nbin, *opt, w), *np, *nbin, st, cnt);
}

/* As std_U_bin by direction bin b; ub (1-based speed bins) drops records below DIR_UMIN. */
void std_DIR_bin(const float *x, const int32_t *np, const int32_t *nbin, const int8_t *b, float *st,
                 int32_t *cnt, const int32_t *opt, const float *w, const int8_t *ub)
{
    int *bi = tobins(b, *np, *nbin, *opt, w), j;
    for (j = 0; j < *np; j++)
        if (ub[j] < DIR_UMIN) bi[j] = -1;
    binstats(x, bi, *np, *nbin, st, cnt);
}

/* x binned by u against edges e[0..nbin]: e[i] <= u < e[i+1], u >= e[nbin] in the last bin,
   u < e[0] dropped. iCase is unused (always 0). */
void bin_xy(const float *x, const float *u, const int32_t *np, const int32_t *iCase, const float *e,
            const int32_t *nbin, float *st, int32_t *cnt)
{
    int *bi = malloc((*np > 0 ? *np : 1) * sizeof *bi), j, i;
    (void)iCase;
    for (j = 0; j < *np; j++) {
        for (i = *nbin - 1; i >= 0 && !(u[j] >= e[i]); i--);
        bi[j] = i;
    }
    binstats(x, bi, *np, *nbin, st, cnt);
}

/* x per hour h (0..23) for records with lo < f < hi; opt is unused (always 1). */
void HourBin(const int8_t *h, const int32_t *np, const float *lo, const float *hi, const int32_t *opt,
             const float *x, const float *f, float *st, int32_t *cnt)
{
    int *bi = malloc((*np > 0 ? *np : 1) * sizeof *bi), j;
    (void)opt;
    for (j = 0; j < *np; j++)
        bi[j] = h[j] >= 0 && h[j] < 24 && f[j] > *lo && f[j] < *hi ? h[j] : -1;
    binstats(x, bi, *np, 24, st, cnt);
}
